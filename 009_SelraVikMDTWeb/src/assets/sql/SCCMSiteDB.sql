-- A site database of SCCM as the front end reads it (SCCM2012Repository: the view v_ApplicationAssignment;
-- SCCM2007Repository: the views v_Package and v_Program), here tables with a few application assignments,
-- packages and their programs. Run it, batch by batch, in a new database (e.g. SMS_PS1) on the SQL Server
-- stand-in, then enter that server and database for the site on Admin/SCCMSite.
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
CREATE TABLE [dbo].[v_Package] (
    [PackageID] [nvarchar](8) NOT NULL PRIMARY KEY,
    [Name] [nvarchar](255) NULL,
    [Version] [nvarchar](64) NULL,
    [Language] [nvarchar](64) NULL,
    [Manufacturer] [nvarchar](64) NULL,
    [Description] [nvarchar](255) NULL,
    [PkgSourceFlag] [int] NULL,
    [SourceVersion] [int] NULL,
    [Priority] [int] NULL,
    [PkgFlags] [int] NULL,
    [ActionInProgress] [int] NULL,
    [ImageFlags] [int] NULL,
    [PackageType] [int] NULL
)
GO
CREATE TABLE [dbo].[v_Program] (
    [PackageID] [nvarchar](8) NOT NULL,
    [ProgramName] [nvarchar](100) NOT NULL,
    [CommandLine] [nvarchar](255) NULL,
    [Comment] [nvarchar](255) NULL,
    [Description] [nvarchar](255) NULL,
    [Requirements] [nvarchar](255) NULL,
    [ProgramFlags] [int] NULL,
    [ActionInProgress] [int] NULL,
    PRIMARY KEY ([PackageID], [ProgramName])
)
GO
INSERT INTO [dbo].[v_Package] VALUES (N'PS100001', N'Office 2007', N'12.0', N'English', N'Microsoft', N'Office suite', 2, 1, 2, 0, 0, 0, 0)
INSERT INTO [dbo].[v_Package] VALUES (N'PS100002', N'Adobe Reader', N'9.3', N'English', N'Adobe', N'PDF reader', 2, 1, 2, 0, 0, 0, 0)
INSERT INTO [dbo].[v_Package] VALUES (N'PS100003', N'7-Zip', N'9.20', N'English', N'Igor Pavlov', N'File archiver', 2, 1, 2, 0, 0, 0, 0)
-- ProgramFlags bit 1: the program may be installed by a task sequence without being advertised
INSERT INTO [dbo].[v_Program] VALUES (N'PS100001', N'Office Install', N'setup.exe /adminfile office.msp', N'', N'Office for every workstation', N'', 1, 0)
INSERT INTO [dbo].[v_Program] VALUES (N'PS100001', N'Office Uninstall', N'setup.exe /uninstall', N'', N'Removes Office', N'', 0, 0)
INSERT INTO [dbo].[v_Program] VALUES (N'PS100002', N'Reader Install', N'msiexec /i AcroRead.msi /qn', N'', N'PDF reader', N'', 1, 0)
INSERT INTO [dbo].[v_Program] VALUES (N'PS100003', N'7-Zip Install', N'msiexec /i 7z920.msi /qn', N'', N'File archiver', N'', 1, 0)
GO
