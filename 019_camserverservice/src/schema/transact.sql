-- The transact.db template of the transaction split data (one copy per day and slice under data\).
CREATE TABLE transact(id INTEGER, time INTEGER, deviceid INTEGER);
CREATE TABLE transactline(id INTEGER, offset INTEGER, deviceid INTEGER, time INTEGER, text TEXT);
CREATE INDEX transact_id ON transact(id);
