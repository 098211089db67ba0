-- A site database of SCCM as the front end reads it (SCCM2012Repository: the view v_ApplicationAssignment),
-- here a table with a few application assignments. Run it, batch by batch, in a new database (e.g. SMS_PS1)
-- on the SQL Server stand-in, then enter that server and database for the site on Admin/SCCMSite.
CREATE TABLE [dbo].[v_ApplicationAssignment] (
    [AssignmentID] [int] NOT NULL PRIMARY KEY,
    [Assignmentname] [nvarchar](255) NULL,
    [Description] [nvarchar](255) NULL,
    [CollectionID] [nvarchar](8) NULL,
    [CollectionName] [nvarchar](255) NULL,
    [ApplicationName] [nvarchar](255) NULL,
    [AppModellID] [int] NOT NULL
)
GO
INSERT INTO [dbo].[v_ApplicationAssignment] VALUES (16777217, N'Office 2010_Install', N'Office for every workstation', N'PS100010', N'All Workstations', N'Microsoft Office 2010', 16777230)
INSERT INTO [dbo].[v_ApplicationAssignment] VALUES (16777218, N'Reader_Install', N'PDF reader', N'PS100010', N'All Workstations', N'Adobe Reader X', 16777231)
INSERT INTO [dbo].[v_ApplicationAssignment] VALUES (16777219, N'Visio_Install', N'Drawing for the office', N'PS100011', N'Office Staff', N'Microsoft Visio 2010', 16777232)
GO
