-- syslog.sdf: the system log and its data (lastbackup).
CREATE TABLE syslog (i int PRIMARY KEY, type int, datestr nvarchar(8), timestr nvarchar(8), datetime nvarchar(32),
 username nvarchar(32), text nvarchar(255));
CREATE TABLE data (lookup nvarchar(32), value nvarchar(32));
INSERT INTO data VALUES ('lastbackup', '--/--/-- --:--:--');
