-- The person.db template of the person split data (one copy per day and slice under data\).
CREATE TABLE person(id INTEGER, time INTEGER, deviceid INTEGER, objectid INTEGER, data BLOB);
CREATE INDEX person_time ON person(time, deviceid);
