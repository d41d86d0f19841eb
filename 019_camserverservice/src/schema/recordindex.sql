-- A record-index database (recordindex0.db ... recordindex4.db, one per recorder): recorded spans per camera.
CREATE TABLE recordindex(deviceid INTEGER, storeid INTEGER, firststamp INTEGER, laststamp INTEGER);
CREATE INDEX recordindex_device ON recordindex(deviceid, firststamp);
CREATE TABLE events(deviceid INTEGER, timestamp INTEGER, eventid INTEGER, type INTEGER, data TEXT);
CREATE INDEX events_device ON events(deviceid, timestamp);
