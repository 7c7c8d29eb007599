-- Stand-in for the Evlavel SQL Server database that the print client, the print server, KHData
-- and LogonHandler call: only the tables and procedures that their code names, with the
-- parameters and result columns that the calls use. OLE DB binds parameters by position, so each
-- procedure's parameters stand in the order of its caller. The tables start empty.
-- Run it with sqlcmd -i Evlavel.sql on the SQL Server named in sam.ini and the programs' configs.

CREATE DATABASE Evlavel
GO
-- SqlDependency (the print client's HomePage) needs Service Broker.
ALTER DATABASE Evlavel SET ENABLE_BROKER
GO
USE Evlavel
GO
SET ANSI_NULLS ON
SET QUOTED_IDENTIFIER ON
GO

-- Print jobs: inserted by the print server, recorded by the print client.
CREATE TABLE dbo.PrintJobs (
    PrintJobId   INT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    JobId        NVARCHAR(50)  NOT NULL DEFAULT N'',
    FileName     NVARCHAR(500) NOT NULL DEFAULT N'',
    DeviceName   NVARCHAR(255) NOT NULL DEFAULT N'',
    NoOfPages    NVARCHAR(20)  NOT NULL DEFAULT N'',
    LoggedInUser NVARCHAR(255) NOT NULL DEFAULT N'',
    MachineName  NVARCHAR(255) NOT NULL DEFAULT N'',
    SystemIP     NVARCHAR(50)  NOT NULL DEFAULT N'',
    Status       NVARCHAR(20)  NOT NULL DEFAULT N'',
    MatterCode   NVARCHAR(50)  NOT NULL DEFAULT N'',
    Handler      NVARCHAR(50)  NOT NULL DEFAULT N''
)
GO

CREATE TABLE dbo.Matters (
    CODE        NVARCHAR(50)  NOT NULL PRIMARY KEY,
    Name        NVARCHAR(255) NOT NULL DEFAULT N'',
    DESCRIPTION NVARCHAR(500) NOT NULL DEFAULT N''
)
GO

CREATE TABLE dbo.SystemSettings (
    CK NVARCHAR(255) NOT NULL
)
GO

CREATE TABLE dbo.HandlerLogons (
    Handler    NVARCHAR(50)  NOT NULL PRIMARY KEY,
    Password   NVARCHAR(255) NOT NULL,
    Active     NVARCHAR(255) NOT NULL,
    Supervisor NVARCHAR(255) NOT NULL,
    BitWiseID  BIGINT        NOT NULL
)
GO

CREATE TABLE dbo.ErrorLog (
    ErrorLogId       INT IDENTITY(1, 1) NOT NULL PRIMARY KEY,
    LoggedAt         DATETIME       NOT NULL DEFAULT GETDATE(),
    CurrentLogOn     NVARCHAR(50)   NULL,
    ExceptionMessage NVARCHAR(500)  NULL,
    Source           NVARCHAR(255)  NULL,
    MethodName       NVARCHAR(500)  NULL,
    StackTrace       NVARCHAR(MAX)  NULL
)
GO

-- RemoteForm.AddPrintJobDetails: @FUNCTION 'Insert' adds a job that no client has recorded yet.
CREATE PROCEDURE dbo.ky_NETCONInsertPrintJobDetails
    @CASECODE NVARCHAR(50), @HANDLER NVARCHAR(50), @JOBID NVARCHAR(50), @FILENAME NVARCHAR(500),
    @DEVICENAME NVARCHAR(255), @NOOFPAGES INT, @LOGGEDINUSER NVARCHAR(255), @FUNCTION NVARCHAR(20),
    @STATUS NVARCHAR(20), @SYSTEMIP NVARCHAR(50), @MACHINENAME NVARCHAR(255)
AS
IF @FUNCTION = N'Insert'
    INSERT INTO dbo.PrintJobs (JobId, FileName, DeviceName, NoOfPages, LoggedInUser, MachineName, SystemIP, Status, MatterCode, Handler)
    VALUES (@JOBID, @FILENAME, @DEVICENAME, CONVERT(NVARCHAR(20), @NOOFPAGES), @LOGGEDINUSER, @MACHINENAME, @SYSTEMIP, @STATUS, @CASECODE, @HANDLER)
GO

-- HomePage.GetPrinterJob, with a SqlDependency: a query that query notifications accept
-- (two-part name, listed columns, no NOCOUNT). Columns 1 to 7 in MainWindow's order.
CREATE PROCEDURE dbo.FetchJobCollection
AS
SELECT PrintJobId, JobId, FileName, DeviceName, NoOfPages, LoggedInUser, MachineName, Status
FROM dbo.PrintJobs
WHERE Status = N''
GO

-- MainWindow.AddPrintJobDetails: Printed or Cancelled, which takes the job out of FetchJobCollection.
CREATE PROCEDURE dbo.ky_UpdateMatterDetailsForPrintJob
    @JobId NVARCHAR(50), @MatterCode NVARCHAR(50), @FileName NVARCHAR(500), @SystemIP NVARCHAR(50),
    @Status NVARCHAR(20), @JobUniqueId INT, @Handler NVARCHAR(50)
AS
UPDATE dbo.PrintJobs
SET MatterCode = @MatterCode, Status = @Status, SystemIP = @SystemIP, Handler = @Handler
WHERE PrintJobId = @JobUniqueId
GO

-- MainWindow.GetCurrentCase: the matter of the handler's most recently recorded print job.
CREATE PROCEDURE dbo.ky_NETPGetMostRecentMatterHeader
    @JOBNAME NVARCHAR(50)
AS
SELECT TOP 1 m.CODE, m.Name, m.DESCRIPTION
FROM dbo.PrintJobs p
JOIN dbo.Matters m ON m.CODE = p.MatterCode
WHERE p.Handler = @JOBNAME
ORDER BY p.PrintJobId DESC
GO

-- The matter-search dialog (stubs/KHWPFMatSearch): matters whose code, name or description
-- holds the search text.
CREATE PROCEDURE dbo.ky_NETPSearchMatters
    @SearchText NVARCHAR(255)
AS
SELECT CODE, Name, DESCRIPTION
FROM dbo.Matters
WHERE CODE LIKE N'%' + @SearchText + N'%' OR Name LIKE N'%' + @SearchText + N'%' OR DESCRIPTION LIKE N'%' + @SearchText + N'%'
ORDER BY CODE
GO

-- KHData.EvlavelConnection runs this on every new connection; this stand-in has no blockers.
CREATE PROCEDURE dbo.ky_NETSPRemoveBlockers
AS
RETURN 0
GO

-- KHData.LogError.
CREATE PROCEDURE dbo.spInsertErrorLog
    @CurrentLogOn NVARCHAR(50), @ExceptionMessage NVARCHAR(500), @Source NVARCHAR(255),
    @MethodName NVARCHAR(500), @StackTrace NVARCHAR(MAX)
AS
INSERT INTO dbo.ErrorLog (CurrentLogOn, ExceptionMessage, Source, MethodName, StackTrace)
VALUES (@CurrentLogOn, @ExceptionMessage, @Source, @MethodName, @StackTrace)
GO

-- LogonHandler.LogonToEvlavel.
CREATE PROCEDURE dbo.ky_NETGetCK
AS
SELECT TOP 1 CK FROM dbo.SystemSettings
GO

CREATE PROCEDURE dbo.ky_NETGetHandlerLogon
    @Handler NVARCHAR(50)
AS
SELECT Password, Active, Supervisor, BitWiseID
FROM dbo.HandlerLogons
WHERE Handler = @Handler
GO
