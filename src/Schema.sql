-- The tables that Handler's SQL names. The SQL Server stand-in (stubs/SqlServer) creates a new
-- database file from this schema.
CREATE TABLE ErrorLog (ID INTEGER PRIMARY KEY, UserID INT, LogWhen DATETIME, Error NTEXT, Source NVARCHAR(250));
CREATE TABLE SysMessage (ID INTEGER PRIMARY KEY, Name NVARCHAR(100), Description NVARCHAR(4000));
CREATE TABLE SysMessage_ML (ID INTEGER PRIMARY KEY, SysMessageID INT, LanguageID INT, Description NVARCHAR(4000));
CREATE TABLE Param (Param NVARCHAR(50), Code NVARCHAR(50), FlagField1 INT);
CREATE TABLE SystemInfo (IsReleaseDatabase INT);
