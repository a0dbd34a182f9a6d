-- instrument.sdf: the instrument's identity (lookup/value) and its service inspections.
CREATE TABLE instrument (lookup nvarchar(32) PRIMARY KEY, value nvarchar(255));
INSERT INTO instrument VALUES ('model', 'ADP620');
INSERT INTO instrument VALUES ('serialno', 'PY00001');
INSERT INTO instrument VALUES ('chassis', 'C00001');
INSERT INTO instrument VALUES ('modlist', 'none');
INSERT INTO instrument VALUES ('maxresol', '2');
INSERT INTO instrument VALUES ('cfrenabled', '1');
INSERT INTO instrument VALUES ('useunscaledrange', '0');
-- Months between service inspections.
INSERT INTO instrument VALUES ('servicefrequency', '12');
-- timedate is "yyyy-MM-dd HH:mm:ss"; engineerauthorisation 0 none, 1 authorised, 2 official.
CREATE TABLE service (i int PRIMARY KEY, timedate nvarchar(19), reportno nvarchar(32), engineer nvarchar(32),
 engineercompany nvarchar(64), engineercontact nvarchar(64), engineerauthorisation int);
INSERT INTO service VALUES (0, strftime('%Y-%m-%d %H:%M:%S', 'now', 'localtime'), 'factory', 'factory', 'factory', '-', 2);
-- Driver versions shown on the information screen, as code.version.revision.
INSERT INTO instrument VALUES ('hardware', 'FTD2XX.2.12.28');
INSERT INTO instrument VALUES ('keypad', 'KEYPAD.1.0');
INSERT INTO instrument VALUES ('detector', 'FTD2XX.2.12.28');
