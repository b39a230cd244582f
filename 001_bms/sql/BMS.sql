-- BMS database: the job of each scheduled program, the journals of its runs and the mail
-- recipients of its errors, as the SQL Server stand-in runs it (SQLite statements).
USE BMS
GO
CREATE TABLE Job (
    JobId INTEGER PRIMARY KEY AUTOINCREMENT,
    ProgrammId INT NOT NULL,
    NachLetzterAusfuerung BIT NOT NULL DEFAULT 0,
    RunJob BIT NOT NULL DEFAULT 1,
    IsRunning BIT NOT NULL DEFAULT 0,
    LastRunStart DATETIME,
    LastRunEnde DATETIME,
    Intervall INT NOT NULL DEFAULT 1440, -- minutes
    NextExecDateTime DATETIME
);
CREATE TABLE Journal (
    JournalId INTEGER PRIMARY KEY AUTOINCREMENT,
    JobId INT NOT NULL,
    JobTypId INT NOT NULL,
    Erstellt DATETIME NOT NULL
);
CREATE TABLE JournalEintrag (
    JournalEintragId INTEGER PRIMARY KEY AUTOINCREMENT,
    JournalId INT NOT NULL,
    EintragDesc NVARCHAR(4000),
    JournalEintragTypId INT NOT NULL,
    Zeitpunkt DATETIME NOT NULL
);
CREATE TABLE Notification (
    ProgrammId INT NOT NULL,
    Email NVARCHAR(255) NOT NULL
)
GO
-- No row comes back where the program has no job.
CREATE PROCEDURE CreateJournal @ProgrammId int, @JobTypId int AS
INSERT INTO Journal (JobId, JobTypId, Erstellt)
    SELECT JobId, @JobTypId, datetime('now', 'localtime') FROM Job WHERE ProgrammId = @ProgrammId LIMIT 1;
SELECT j.JournalId, j.JobId, Job.NachLetzterAusfuerung, Job.RunJob
    FROM Journal j JOIN Job ON Job.JobId = j.JobId
    WHERE j.JournalId = last_insert_rowid() AND changes() > 0
GO
CREATE PROCEDURE CreateJournalEntry @JournalId int, @EintragDesc nvarchar(4000), @JournalEintragTypId int AS
INSERT INTO JournalEintrag (JournalId, EintragDesc, JournalEintragTypId, Zeitpunkt)
    VALUES (@JournalId, @EintragDesc, @JournalEintragTypId, datetime('now', 'localtime'))
GO
