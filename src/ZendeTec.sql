-- ZendeTec database: the queue of leads whose e-mail address waits for the bounce check.
-- Status: 3 = queued, waiting for the e-mail check; 4 = bad e-mail (bounced); 5 = good e-mail.
CREATE TABLE Leads (
    MW_TransID VARCHAR(50) NOT NULL PRIMARY KEY,
    QueuedTime DATETIME NOT NULL,
    EmailAddress VARCHAR(255) NULL,
    DealerCode VARCHAR(50) NULL,
    Status INT NOT NULL
)
GO
-- The leads with that status, in the column order the service reads them.
CREATE PROCEDURE stp_echk_FindRecsForBadEmail @Status INT
AS
SELECT MW_TransID, QueuedTime, COALESCE(EmailAddress, '') AS EmailAddress, COALESCE(DealerCode, '') AS DealerCode
FROM Leads WHERE Status = @Status ORDER BY QueuedTime
GO
-- A queued lead whose e-mail bounced: status 4, bad e-mail.
CREATE PROCEDURE stp_echk_UpdateRecsForBadEmail @MW_TransID VARCHAR(50)
AS
UPDATE Leads SET Status = 4 WHERE MW_TransID = @MW_TransID AND Status = 3
GO
-- A lead queued for TimeInQueue minutes without a bounce: status 5, good e-mail.
CREATE PROCEDURE stp_echk_UpdateRecsForGoodEmail @MW_TransID VARCHAR(50)
AS
UPDATE Leads SET Status = 5 WHERE MW_TransID = @MW_TransID AND Status = 3
GO
