-- Users (classusers): one row per member, key i. Members 0-4 are fixed: 0 nobody, 1 engineer,
-- 2 administrator, 3 calibration, 4 operator. rights holds classusers.enumrights bits
-- (changeprod 1, zero 2, cal 4, setup 16, data 32, power 64, users 128, method 256).
-- An administrator PIN of zeros (users.disablingpin) turns login off.
CREATE TABLE users (i int PRIMARY KEY, name nvarchar(14), actualname nvarchar(24), pin nvarchar(8), prevpins nvarchar(100), rights int, tagid nvarchar(40), failedlogin int, pindate nvarchar(20));
INSERT INTO users (i, name, actualname, pin, prevpins, rights, tagid, failedlogin, pindate) VALUES (0, 'none', '-', '', ',,,,,,,,,', 0, '', 0, '');
INSERT INTO users (i, name, actualname, pin, prevpins, rights, tagid, failedlogin, pindate) VALUES (1, 'engineer', 'Engineer', '951', ',,,,,,,,,', 503, '', 0, '');
INSERT INTO users (i, name, actualname, pin, prevpins, rights, tagid, failedlogin, pindate) VALUES (2, 'administrator', 'Administrator', '000', ',,,,,,,,,', 503, '', 0, '');
INSERT INTO users (i, name, actualname, pin, prevpins, rights, tagid, failedlogin, pindate) VALUES (3, 'calibration', 'Calibration', '355', ',,,,,,,,,', 359, '', 0, '');
INSERT INTO users (i, name, actualname, pin, prevpins, rights, tagid, failedlogin, pindate) VALUES (4, 'operator', 'Operator', '123', ',,,,,,,,,', 99, '', 0, '');
-- Security settings (classusers fields of the same names), the values of protection level low (0).
CREATE TABLE usersettings (lookup nvarchar(40) PRIMARY KEY, value nvarchar(20));
INSERT INTO usersettings (lookup, value) VALUES ('selectiontype', '0');
INSERT INTO usersettings (lookup, value) VALUES ('pinlength', '3');
INSERT INTO usersettings (lookup, value) VALUES ('keeploggedin', '300');
INSERT INTO usersettings (lookup, value) VALUES ('maxage', '0');
INSERT INTO usersettings (lookup, value) VALUES ('rememberlastuser', '0');
INSERT INTO usersettings (lookup, value) VALUES ('pinresetonly', '0');
INSERT INTO usersettings (lookup, value) VALUES ('prohibitrecycling', '0');
INSERT INTO usersettings (lookup, value) VALUES ('userlockout', '0');
INSERT INTO usersettings (lookup, value) VALUES ('fastchange', '1');
INSERT INTO usersettings (lookup, value) VALUES ('protectionlevel', '0');
