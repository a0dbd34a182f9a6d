-- sensor.sdf: sensor settings (lookup/value rows are added with their defaults on first load) and
-- the filters fitted. multiwavelinearisation is created, and filled, by the program itself.
CREATE TABLE config (lookup nvarchar(64) PRIMARY KEY, value nvarchar(255));
CREATE TABLE filters (wavelength int, title nvarchar(32), position int, steps smallint);
INSERT INTO filters VALUES (589, 'sodium', 0, 400);
INSERT INTO filters VALUES (546, 'mercury e (green)', -25, 500);
