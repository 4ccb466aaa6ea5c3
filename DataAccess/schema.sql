-- The database that Common and DataAccess.Job call, in MariaDB's dialect: the tables and one
-- stored procedure for each name the code calls. Inside a procedure a parameter hides a column
-- of the same name, so columns are always named through their table's alias.

CREATE TABLE Programm (
  ProgrammId INT AUTO_INCREMENT PRIMARY KEY,
  ProgrammName VARCHAR(255) NOT NULL,
  IsRunning BOOLEAN NOT NULL DEFAULT FALSE
);

-- JobTypId: 1 watch job, 2 start job (Common.JobType); JobStartTypId as Common.JobStartType.
-- Intervall is in minutes. LastStart and LastEnd are the job's last start and end.
CREATE TABLE Job (
  JobId INT AUTO_INCREMENT PRIMARY KEY,
  ProgrammId INT NOT NULL REFERENCES Programm (ProgrammId),
  JobName VARCHAR(255) NOT NULL,
  JobTypId INT NOT NULL,
  JobStartTypId INT NULL,
  Intervall INT NOT NULL,
  NextStartDate DATETIME NULL,
  IsNextStartDateCalculated BOOLEAN NOT NULL DEFAULT FALSE,
  LastStart DATETIME NULL,
  LastEnd DATETIME NULL,
  WatcherNotificationCount INT NOT NULL DEFAULT 0,
  StarterNotificationCount INT NOT NULL DEFAULT 0
);

-- StartParameterTypId as Common.StartParameterType.
CREATE TABLE StartParameter (
  JobId INT NOT NULL REFERENCES Job (JobId),
  StartParameterTypId INT NOT NULL,
  ParameterValue VARCHAR(1000) NOT NULL,
  PRIMARY KEY (JobId, StartParameterTypId)
);

-- BenachrichtigungTypId: 1 mail to eMail, 2 file, whose path is NotiParamValue
-- (Common.NotificationType). ##PROG_NAME## in Titel and Meldung stands for the program's name.
CREATE TABLE Benachrichtigung (
  BenachrichtigungId INT AUTO_INCREMENT PRIMARY KEY,
  ProgrammId INT NOT NULL REFERENCES Programm (ProgrammId),
  BenachrichtigungTypId INT NOT NULL,
  Titel VARCHAR(255) NOT NULL,
  Meldung TEXT NOT NULL,
  IsMitFehlerText BOOLEAN NOT NULL DEFAULT FALSE,
  eMail VARCHAR(255) NOT NULL DEFAULT '',
  NotiParamValue VARCHAR(1000) NULL
);

-- TypeId as EventLogEntryType: 1 error, 2 warning, 4 information.
CREATE TABLE EventLogEntry (
  EventLogEntryId INT AUTO_INCREMENT PRIMARY KEY,
  TypeId INT NOT NULL,
  Source VARCHAR(255) NULL,
  Computer VARCHAR(255) NULL,
  EventDesc TEXT NULL,
  CreatedAt DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

DELIMITER //

CREATE PROCEDURE CreateEventLogEntry(IN TypeId INT, IN Source VARCHAR(255), IN Computer VARCHAR(255), IN EventDesc TEXT)
BEGIN
  INSERT INTO EventLogEntry (TypeId, Source, Computer, EventDesc) VALUES (TypeId, Source, Computer, EventDesc);
END //

-- The next start date moves on by whole intervals to the first such time after now; a job
-- that has none yet counts from now.
CREATE PROCEDURE SetNextStartDate(IN JobId INT)
BEGIN
  UPDATE Job j
  SET j.NextStartDate = DATE_ADD(COALESCE(j.NextStartDate, NOW()), INTERVAL
    (FLOOR(GREATEST(TIMESTAMPDIFF(SECOND, COALESCE(j.NextStartDate, NOW()), NOW()), 0) / (j.Intervall * 60)) + 1) * j.Intervall MINUTE)
  WHERE j.JobId = JobId;
END //

CREATE PROCEDURE SetNextStartDateCalculated(IN JobId INT, IN ResetFlag BOOLEAN)
BEGIN
  UPDATE Job j SET j.IsNextStartDateCalculated = NOT ResetFlag WHERE j.JobId = JobId;
END //

-- JobTypId 1 counts the watcher's notifications, 2 the starter's.
CREATE PROCEDURE SetNotificationCounter(IN JobId INT, IN JobTypId INT, IN Reset BOOLEAN)
BEGIN
  UPDATE Job j
  SET j.WatcherNotificationCount = IF(JobTypId = 1, IF(Reset, 0, j.WatcherNotificationCount + 1), j.WatcherNotificationCount),
      j.StarterNotificationCount = IF(JobTypId = 2, IF(Reset, 0, j.StarterNotificationCount + 1), j.StarterNotificationCount)
  WHERE j.JobId = JobId;
END //

CREATE PROCEDURE GetNotifications(IN ProgrammId INT)
BEGIN
  SELECT n.Titel, p.ProgrammName, n.Meldung, n.IsMitFehlerText, n.eMail, n.BenachrichtigungTypId, n.NotiParamValue
  FROM Benachrichtigung n JOIN Programm p ON p.ProgrammId = n.ProgrammId
  WHERE n.ProgrammId = ProgrammId;
END //

-- A run has not ended while LastEnd is missing or older than LastStart.
CREATE PROCEDURE GetFailedExecutionJobs(IN ProgrammId INT)
BEGIN
  SELECT j.* FROM Job j JOIN Programm p ON p.ProgrammId = j.ProgrammId
  WHERE j.ProgrammId = ProgrammId AND NOT p.IsRunning
    AND j.LastStart IS NOT NULL AND (j.LastEnd IS NULL OR j.LastEnd < j.LastStart);
END //

-- MaxStartDuration is in minutes.
CREATE PROCEDURE GetFailedStartJobs(IN ProgrammId INT, IN MaxStartDuration INT)
BEGIN
  SELECT j.* FROM Job j
  WHERE j.ProgrammId = ProgrammId AND j.JobTypId = 2
    AND j.NextStartDate < NOW() - INTERVAL MaxStartDuration MINUTE
    AND (j.LastStart IS NULL OR j.LastStart < j.NextStartDate);
END //

-- LastRunType as Common.LastRun: 1 start, 2 end.
CREATE PROCEDURE SetJobLastRun(IN JobId INT, IN LastRunType INT)
BEGIN
  UPDATE Job j
  SET j.LastStart = IF(LastRunType = 1, NOW(), j.LastStart),
      j.LastEnd = IF(LastRunType = 2, NOW(), j.LastEnd)
  WHERE j.JobId = JobId;
END //

CREATE PROCEDURE SetJobIsRunning(IN ProgrammId INT, IN IsRunning BOOLEAN)
BEGIN
  UPDATE Programm p SET p.IsRunning = IsRunning WHERE p.ProgrammId = ProgrammId;
END //

-- An unknown program leaves IsRunning NULL.
CREATE PROCEDURE CheckIsRunning(IN ProgrammId INT, OUT IsRunning BOOLEAN)
BEGIN
  SET IsRunning = (SELECT p.IsRunning FROM Programm p WHERE p.ProgrammId = ProgrammId);
END //

CREATE PROCEDURE GetStartParameter(IN JobId INT, IN StartParameterTypId INT)
BEGIN
  SELECT s.ParameterValue FROM StartParameter s
  WHERE s.JobId = JobId AND s.StartParameterTypId = StartParameterTypId;
END //

CREATE PROCEDURE GetJobs(IN JobTypId INT)
BEGIN
  SELECT j.* FROM Job j WHERE j.JobTypId = JobTypId;
END //

DELIMITER ;
