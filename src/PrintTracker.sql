-- PrintTracker: the database that App.config names, with the tables and the three stored procedures
-- that the client runs. Run it once on the SQL Server: sqlcmd -S localhost -E -i src/PrintTracker.sql
CREATE DATABASE PrintTracker;
GO
-- SqlDependency in the Print Tracker window needs Service Broker.
ALTER DATABASE PrintTracker SET ENABLE_BROKER;
GO
USE PrintTracker;
GO
-- Query notifications need both settings on when the table and the procedure are created.
SET ANSI_NULLS ON;
SET QUOTED_IDENTIFIER ON;
GO
-- The print server adds the rows; the client reads the pending ones and records their outcome.
CREATE TABLE dbo.PrintJob (
    JobUniqueId INT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    JobId NVARCHAR(50) NOT NULL,
    FileName NVARCHAR(260) NOT NULL,
    DeviceName NVARCHAR(260) NOT NULL,
    NoOfPages NVARCHAR(20) NOT NULL,
    LoggedInUser NVARCHAR(128) NOT NULL,
    MachineName NVARCHAR(128) NOT NULL,
    Status NVARCHAR(20) NOT NULL DEFAULT N'Pending',
    MatterCode NVARCHAR(50) NULL,
    SystemIP NVARCHAR(50) NULL,
    Handler NVARCHAR(50) NULL,
    ApplicationType NVARCHAR(100) NULL
);
GO
CREATE TABLE dbo.Matter (
    CODE NVARCHAR(50) NOT NULL PRIMARY KEY,
    Name NVARCHAR(200) NOT NULL,
    DESCRIPTION NVARCHAR(400) NOT NULL,
    Handler NVARCHAR(50) NOT NULL,
    LastUsed DATETIME NOT NULL DEFAULT GETDATE()
);
GO
-- The columns come in the order FillPrintJobList reads them. An explicit column list, the two-part
-- table name and no TOP keep the query one that SqlDependency can watch.
CREATE PROCEDURE dbo.FetchJobCollection
    @MachineName NVARCHAR(128)
AS
    SELECT JobUniqueId, JobId, FileName, DeviceName, NoOfPages, LoggedInUser, MachineName, Status
    FROM dbo.PrintJob
    WHERE MachineName = @MachineName AND Status = N'Pending';
GO
CREATE PROCEDURE dbo.ky_NETPGetMostRecentMatterHeader
    @JOBNAME NVARCHAR(50)
AS
    SELECT CODE, Name, DESCRIPTION
    FROM dbo.Matter
    WHERE Handler = @JOBNAME
    ORDER BY LastUsed DESC;
GO
-- OleDb binds parameters by position, so they stand in the order AddPrintJobDetails builds them.
CREATE PROCEDURE dbo.ky_UpdateMatterDetailsForPrintJob
    @JobId NVARCHAR(50),
    @MatterCode NVARCHAR(50),
    @FileName NVARCHAR(260),
    @SystemIP NVARCHAR(50),
    @Status NVARCHAR(20),
    @JobUniqueId INT,
    @Handler NVARCHAR(50),
    @ApplicationType NVARCHAR(100)
AS
    UPDATE dbo.PrintJob
    SET MatterCode = @MatterCode, FileName = @FileName, SystemIP = @SystemIP, Status = @Status,
        Handler = @Handler, ApplicationType = @ApplicationType
    WHERE JobUniqueId = @JobUniqueId;
GO
