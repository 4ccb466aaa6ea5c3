-- Sample rows for the example: one program, one start job with its FilePath start parameter
-- (StartParameterTypId 4) and one mail notification.
INSERT INTO Programm (ProgrammId, ProgrammName) VALUES (1, 'Nightly export');
INSERT INTO Job (JobId, ProgrammId, JobName, JobTypId, JobStartTypId, Intervall, NextStartDate)
  VALUES (1, 1, 'Export', 2, 1, 60, NOW());
INSERT INTO StartParameter (JobId, StartParameterTypId, ParameterValue) VALUES (1, 4, '/usr/local/bin/export.sh');
INSERT INTO Benachrichtigung (ProgrammId, BenachrichtigungTypId, Titel, Meldung, IsMitFehlerText, eMail)
  VALUES (1, 1, '##PROG_NAME## failed', 'The export of ##PROG_NAME## failed.', TRUE, 'ops@localhost');
