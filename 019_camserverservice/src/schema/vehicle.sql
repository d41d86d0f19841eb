-- The vehicle.db template of the vehicle split data (one copy per day and slice under data\).
CREATE TABLE vehicle(id INTEGER, time INTEGER, deviceid INTEGER, objectid INTEGER, data BLOB);
CREATE INDEX vehicle_time ON vehicle(time, deviceid);
