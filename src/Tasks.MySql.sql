-- The Tasks table for Connection Type="MySql".
CREATE TABLE IF NOT EXISTS Tasks (
  TaskID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ApplicationID VARCHAR(20),
  TaskName VARCHAR(50),
  CustomColumn1 TEXT,
  CustomColumn2 TEXT,
  RunAs VARCHAR(50),
  IsDisabled CHAR(1) NOT NULL DEFAULT '0',
  ScheduleXml TEXT,
  ProcessXml TEXT,
  TimeCreated DATETIME,
  TimeModified DATETIME,
  TimeLastRun DATETIME,
  TimeNextRun DATETIME,
  WasSuccessfulLastRun CHAR(1),
  TaskResults VARCHAR(1000),
  IsRunning CHAR(1),
  TimeRunning DATETIME
);
