-- The face.db template of the face split data (one copy per day and slice under data\).
CREATE TABLE face(id INTEGER, time INTEGER, deviceid INTEGER, objectid INTEGER, data BLOB);
CREATE INDEX face_time ON face(time, deviceid);
