-- The event database: a table for each event type of the system database, with EID as its key.
-- Make it with: sqlite3 Events.sdf < Events.sql
CREATE TABLE SyslogEvent (EID integer PRIMARY KEY, Message ntext, Host nvarchar(100), Level integer);
