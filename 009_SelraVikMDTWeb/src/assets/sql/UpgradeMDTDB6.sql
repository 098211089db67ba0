-- Adds the front end's own tables to an MDT database. Safe to run again: existing tables stay.

IF OBJECT_ID(N'[dbo].[Groups]') IS NULL
CREATE TABLE [dbo].[Groups] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] [nvarchar](255) NULL,
    [Description] [nvarchar](255) NULL
)
GO

IF NOT EXISTS (SELECT * FROM [dbo].[Groups])
INSERT INTO [dbo].[Groups] ([Name], [Description]) VALUES (N'Default', N'Default group')
GO

IF OBJECT_ID(N'[dbo].[Categories]') IS NULL
CREATE TABLE [dbo].[Categories] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] [nvarchar](255) NULL,
    [Description] [nvarchar](255) NULL
)
GO

IF OBJECT_ID(N'[dbo].[Categories_Groups]') IS NULL
CREATE TABLE [dbo].[Categories_Groups] (
    [GroupID] [int] NOT NULL,
    [CategoryID] [int] NOT NULL,
    [Sequence] [int] NULL,
    CONSTRAINT [PK_Categories_Groups] PRIMARY KEY ([GroupID], [CategoryID]),
    CONSTRAINT [FK_Categories_Groups_Groups] FOREIGN KEY ([GroupID]) REFERENCES [dbo].[Groups] ([ID]),
    CONSTRAINT [FK_Categories_Groups_Categories] FOREIGN KEY ([CategoryID]) REFERENCES [dbo].[Categories] ([ID])
)
GO

IF OBJECT_ID(N'[dbo].[Lists]') IS NULL
CREATE TABLE [dbo].[Lists] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] [nvarchar](255) NULL,
    [Description] [nvarchar](255) NULL,
    [Multiple] [bit] NOT NULL DEFAULT (0)
)
GO

IF OBJECT_ID(N'[dbo].[ListEntries]') IS NULL
CREATE TABLE [dbo].[ListEntries] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ListID] [int] NULL,
    [Text] [nvarchar](255) NULL,
    [Value] [nvarchar](255) NULL,
    [Sequence] [int] NULL,
    CONSTRAINT [FK_ListEntries_Lists] FOREIGN KEY ([ListID]) REFERENCES [dbo].[Lists] ([ID])
)
GO

IF OBJECT_ID(N'[dbo].[Settings_Categories]') IS NULL
CREATE TABLE [dbo].[Settings_Categories] (
    [CategoryID] [int] NOT NULL,
    [Column_Name] [nvarchar](255) NOT NULL,
    [Sequence] [int] NULL,
    [Name] [nvarchar](255) NULL,
    [Description] [nvarchar](255) NULL,
    [ReadOnly] [bit] NULL,
    [Type] [nvarchar](255) NULL,
    [ListID] [int] NULL,
    CONSTRAINT [PK_Settings_Categories] PRIMARY KEY ([CategoryID], [Column_Name]),
    CONSTRAINT [FK_Settings_Categories_Categories] FOREIGN KEY ([CategoryID]) REFERENCES [dbo].[Categories] ([ID]),
    CONSTRAINT [FK_Settings_Categories_Lists] FOREIGN KEY ([ListID]) REFERENCES [dbo].[Lists] ([ID])
)
GO

IF OBJECT_ID(N'[dbo].[AccessRoles]') IS NULL
CREATE TABLE [dbo].[AccessRoles] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] [nvarchar](255) NULL,
    [Description] [nvarchar](255) NULL,
    [Type] [nvarchar](255) NULL,
    [Details] [tinyint] NULL,
    [Settings] [tinyint] NULL,
    [Applications] [tinyint] NULL,
    [Packages] [tinyint] NULL,
    [Administrators] [tinyint] NULL,
    [Gateways] [tinyint] NULL,
    [Roles] [tinyint] NULL,
    [Default] [bit] NULL,
    [GroupID] [int] NULL,
    CONSTRAINT [FK_AccessRoles_Groups] FOREIGN KEY ([GroupID]) REFERENCES [dbo].[Groups] ([ID])
)
GO

IF OBJECT_ID(N'[dbo].[Users]') IS NULL
CREATE TABLE [dbo].[Users] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Username] [nvarchar](255) NULL,
    [Firstname] [nvarchar](255) NULL,
    [Lastname] [nvarchar](255) NULL,
    [IsAdmin] [bit] NULL,
    [Name] [nvarchar](255) NULL,
    [CreationDate] [datetime] NULL,
    [email] [nvarchar](255) NULL,
    [Password] [nvarchar](255) NULL,
    [PasswordQuestion] [nvarchar](255) NULL,
    [PasswordAnswer] [nvarchar](255) NULL,
    [IsApproved] [bit] NULL,
    [LastActivityDate] [datetime] NULL,
    [LastLoginDate] [datetime] NULL,
    [LastPasswordChangedDate] [datetime] NULL,
    [IsOnline] [bit] NULL,
    [IsLockedOut] [bit] NULL,
    [LockedOutDate] [datetime] NULL,
    [FailedPasswordAttemptCount] [int] NULL,
    [FailedPasswordAttemptWindowStart] [datetime] NULL,
    [FailedPasswordAnswerAttemptCount] [int] NULL,
    [FailedPasswordAnswerAttemptWindowStart] [datetime] NULL,
    [LastModified] [datetime] NULL,
    [Comment] [nvarchar](255) NULL,
    [IsAnonymous] [bit] NULL
)
GO

IF OBJECT_ID(N'[dbo].[Users_AccessRoles]') IS NULL
CREATE TABLE [dbo].[Users_AccessRoles] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [UserID] [int] NULL,
    [AccessRoleID] [int] NULL,
    [Instance] [int] NULL,
    CONSTRAINT [FK_Users_AccessRoles_Users] FOREIGN KEY ([UserID]) REFERENCES [dbo].[Users] ([ID]),
    CONSTRAINT [FK_Users_AccessRoles_AccessRoles] FOREIGN KEY ([AccessRoleID]) REFERENCES [dbo].[AccessRoles] ([ID])
)
GO

IF OBJECT_ID(N'[dbo].[ADSites]') IS NULL
CREATE TABLE [dbo].[ADSites] (
    [SiteName] [nvarchar](255) NOT NULL PRIMARY KEY,
    [Location] [nvarchar](255) NULL,
    [Hide] [bit] NOT NULL DEFAULT (0),
    [Description] [nvarchar](255) NULL
)
GO

IF OBJECT_ID(N'[dbo].[LocationIdentity_ADSite]') IS NULL
CREATE TABLE [dbo].[LocationIdentity_ADSite] (
    [ID] [int] NOT NULL,
    [ADSite] [nvarchar](255) NOT NULL,
    CONSTRAINT [PK_LocationIdentity_ADSite] PRIMARY KEY ([ID], [ADSite]),
    CONSTRAINT [FK_LocationIdentity_ADSite] FOREIGN KEY ([ID]) REFERENCES [dbo].[LocationIdentity] ([ID]) ON DELETE CASCADE
)
GO

IF OBJECT_ID(N'[dbo].[SCCMSite]') IS NULL
CREATE TABLE [dbo].[SCCMSite] (
    [SiteCode] [nvarchar](255) NOT NULL PRIMARY KEY,
    [SiteName] [nvarchar](255) NULL,
    [ServerName] [nvarchar](255) NULL,
    [Username] [nvarchar](255) NULL,
    [Password] [nvarchar](255) NULL,
    [IntegratedSecurity] [bit] NOT NULL DEFAULT (0),
    [DBServer] [nvarchar](255) NULL,
    [DBName] [nvarchar](255) NULL,
    [DBUsername] [nvarchar](255) NULL,
    [DBPassword] [nvarchar](255) NULL,
    [DBIntegratedSecurity] [bit] NOT NULL DEFAULT (0),
    [Default] [bit] NOT NULL DEFAULT (0),
    [Updated] [datetime] NOT NULL DEFAULT (GETDATE()),
    [ProviderVersion] [nvarchar](255) NULL,
    [ApplicationCollectionID] [nvarchar](255) NULL
)
GO

IF OBJECT_ID(N'[dbo].[Applications]') IS NULL
CREATE TABLE [dbo].[Applications] (
    [ApplicationID] [nvarchar](255) NOT NULL PRIMARY KEY,
    [Name] [nvarchar](255) NULL,
    [ShortName] [nvarchar](255) NULL,
    [Version] [nvarchar](255) NULL,
    [Publisher] [nvarchar](255) NULL,
    [Language] [nvarchar](255) NULL,
    [CommandLine] [nvarchar](255) NULL,
    [WorkingDirectory] [nvarchar](255) NULL,
    [enable] [bit] NULL,
    [hide] [bit] NULL
)
GO

IF OBJECT_ID(N'[dbo].[MonitoringEvents]') IS NULL
CREATE TABLE [dbo].[MonitoringEvents] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY
)
GO
