-- The metadata database (metadata.db): metadata items of the cameras' event sources.
CREATE TABLE metadata(id INTEGER PRIMARY KEY, deviceid INTEGER, devicesourceid INTEGER, timestamp INTEGER, data TEXT);
CREATE INDEX metadata_time ON metadata(timestamp);
