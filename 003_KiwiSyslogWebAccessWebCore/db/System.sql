-- The system database (System.sdf): users, filters, highlights and the event types and fields
-- that the event database holds. Make it with: sqlite3 System.sdf < System.sql
CREATE TABLE [User] (UID integer PRIMARY KEY, UGID integer, Name nvarchar(100), Password nvarchar(40),
  LastFID nvarchar(20), RefreshRate integer, RowsPerPage integer, URLSense bit, DefaultFont nvarchar(50),
  DefaultSize nvarchar(10));
CREATE TABLE Filter (UID integer, FID integer, Name nvarchar(100), PublicShared bit, Custom bit, CustomSQL ntext,
  EventGridSettings ntext, DefaultETID integer, PRIMARY KEY (UID, FID));
CREATE TABLE FilterItem (UID integer, FID integer, FIID integer, ETID integer, EFID integer, ValuePredicate integer,
  ValueOperator integer, LogicalOperator integer, Value ntext, ValueEx ntext, PFIID integer, PRIMARY KEY (UID, FID, FIID));
CREATE TABLE Highlight (UID integer, HID integer, PublicShared bit, PRIMARY KEY (UID, HID));
CREATE TABLE HighlightItem (UID integer, HID integer, HIID integer, ETID integer, EFID integer, StringMatch ntext,
  RegEx bit, IgnoreCase bit, fxFont nvarchar(50), fxSize nvarchar(10), fxBold bit, fxItalic bit, fxUnderline bit,
  fxForecolor nvarchar(10), fxBackcolor nvarchar(10), WholeRow bit, Enabled bit, PRIMARY KEY (UID, HID, HIID));
-- SQLName is the event type's table in the event database.
CREATE TABLE EventType (ETID integer PRIMARY KEY, EventName nvarchar(100), SQLName nvarchar(100));
-- SQLName is the field's column in that table; EFDTID is an event_field.enumFieldType; EFEnum marks a
-- field whose values are listed in EventFieldEnum.
CREATE TABLE EventField (ETID integer, EFID integer, Name nvarchar(100), FieldName nvarchar(100),
  SQLName nvarchar(100), EFDTID integer, EFEnum bit, PRIMARY KEY (ETID, EFID));
CREATE TABLE EventFieldEnum (ETID integer, EFID integer, EnumValue integer, EnumText nvarchar(100));

-- The administrator; setup writes the name and password.
INSERT INTO [User] VALUES (1, 1, 'admin', '', NULL, 30, 50, 0, 'Arial', '11');
INSERT INTO EventType VALUES (1, 'Syslog Message', 'SyslogEvent');
INSERT INTO EventField VALUES (1, 1, 'Message', 'Message', 'Message', 1, 0);
INSERT INTO EventField VALUES (1, 2, 'Host', 'Host', 'Host', 1, 0);
INSERT INTO EventField VALUES (1, 3, 'Level', 'Level', 'Level', 2, 1);
INSERT INTO EventFieldEnum VALUES (1, 3, 0, 'Emergency'), (1, 3, 1, 'Alert'), (1, 3, 2, 'Critical'),
  (1, 3, 3, 'Error'), (1, 3, 4, 'Warning'), (1, 3, 5, 'Notice'), (1, 3, 6, 'Info'), (1, 3, 7, 'Debug');
