-- Stand-in for the SendMailMessage procedure of the mail server's database: no mail server can
-- be had here. Each mail goes into the table Outbox and no rows come back; with no recipient
-- nothing is stored and one row (error number, source, description) reports the failure.
CREATE TABLE Outbox (
  MailId INT AUTO_INCREMENT PRIMARY KEY,
  MailServer VARCHAR(255) NULL,
  Sender VARCHAR(255) NULL,
  Recipient VARCHAR(255) NOT NULL,
  Subject VARCHAR(255) NULL,
  Body TEXT NULL,
  CreatedAt DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

DELIMITER //

CREATE PROCEDURE SendMailMessage(IN MailServer VARCHAR(255), IN `From` VARCHAR(255), IN AuthMethod VARCHAR(50),
  IN Username VARCHAR(255), IN Password VARCHAR(255), IN `To` VARCHAR(255), IN Subject VARCHAR(255), IN Body TEXT)
BEGIN
  IF COALESCE(`To`, '') = '' THEN
    SELECT 1 AS ErrorNumber, 'SendMailMessage' AS Source, 'Kein Empfaenger angegeben' AS Description;
  ELSE
    INSERT INTO Outbox (MailServer, Sender, Recipient, Subject, Body) VALUES (MailServer, `From`, `To`, Subject, Body);
  END IF;
END //

DELIMITER ;
