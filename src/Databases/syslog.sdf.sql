-- syslog.sdf: the system log (classsyslog). Empty.
-- Laid with: sqlite3 syslog.sdf < syslog.sdf.sql
CREATE TABLE syslog (i int, type tinyint, datetime nvarchar(30), username nvarchar(100), text nvarchar(255), exported tinyint,
  comment nvarchar(255));
