-- The Tasks table for Connection Type="VistaDb", here an SQLite file on the stand-in in stubs/VistaDB.
CREATE TABLE IF NOT EXISTS Tasks (
  TaskID INTEGER PRIMARY KEY AUTOINCREMENT,
  ApplicationID NVARCHAR(20),
  TaskName NVARCHAR(50),
  CustomColumn1 NTEXT,
  CustomColumn2 NTEXT,
  RunAs NVARCHAR(50),
  IsDisabled BIT NOT NULL DEFAULT 0,
  ScheduleXml NTEXT,
  ProcessXml NTEXT,
  TimeCreated DATETIME,
  TimeModified DATETIME,
  TimeLastRun DATETIME,
  TimeNextRun DATETIME,
  WasSuccessfulLastRun BIT,
  TaskResults NVARCHAR(1000),
  IsRunning CHAR(1),
  TimeRunning DATETIME
);
