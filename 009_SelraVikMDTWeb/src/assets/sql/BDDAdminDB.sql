-- Creates a new MDT database: the identity tables, their settings tables and the settings views.

CREATE TABLE [dbo].[ComputerIdentity] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] [nvarchar](255) NULL,
    [AssetTag] [nvarchar](255) NULL,
    [UUID] [nvarchar](255) NULL,
    [SerialNumber] [nvarchar](255) NULL,
    [MacAddress] [nvarchar](255) NULL
)
GO

CREATE TABLE [dbo].[LocationIdentity] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Location] [nvarchar](255) NULL
)
GO

CREATE TABLE [dbo].[LocationIdentity_DefaultGateway] (
    [ID] [int] NOT NULL,
    [DefaultGateway] [nvarchar](255) NOT NULL,
    CONSTRAINT [PK_LocationIdentity_DefaultGateway] PRIMARY KEY ([ID], [DefaultGateway]),
    CONSTRAINT [FK_LocationIdentity] FOREIGN KEY ([ID]) REFERENCES [dbo].[LocationIdentity] ([ID]) ON DELETE CASCADE
)
GO

CREATE TABLE [dbo].[MakeModelIdentity] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Make] [nvarchar](255) NULL,
    [Model] [nvarchar](255) NULL
)
GO

CREATE TABLE [dbo].[RoleIdentity] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Role] [nvarchar](255) NULL
)
GO

CREATE TABLE [dbo].[RoleMapping] (
    [RoleID] [int] NOT NULL,
    [ARPName] [nvarchar](255) NOT NULL,
    CONSTRAINT [PK_RoleMapping] PRIMARY KEY ([RoleID], [ARPName])
)
GO

CREATE TABLE [dbo].[PackageMapping] (
    [ARPName] [nvarchar](255) NOT NULL,
    [Packages] [nvarchar](255) NOT NULL,
    CONSTRAINT [PK_PackageMapping] PRIMARY KEY ([ARPName], [Packages])
)
GO

CREATE TABLE [dbo].[Settings] (
    [Type] [nvarchar](50) NOT NULL,
    [ID] [int] NOT NULL,
    [OSInstall] [nvarchar](50) NOT NULL DEFAULT ('YES'),
    [OSDComputerName] [nvarchar](255) NULL,
    [ComputerName] [nvarchar](255) NULL,
    [OrgName] [nvarchar](255) NULL,
    [FullName] [nvarchar](255) NULL,
    [TimeZoneName] [nvarchar](255) NULL,
    [UserLocale] [nvarchar](255) NULL,
    [KeyboardLocale] [nvarchar](255) NULL,
    [UILanguage] [nvarchar](255) NULL,
    [JoinDomain] [nvarchar](255) NULL,
    [MachineObjectOU] [nvarchar](255) NULL,
    [DomainAdmin] [nvarchar](255) NULL,
    [DomainAdminDomain] [nvarchar](255) NULL,
    [DomainAdminPassword] [nvarchar](255) NULL,
    [AdminPassword] [nvarchar](255) NULL,
    [TaskSequenceID] [nvarchar](255) NULL,
    [SkipWizard] [nvarchar](50) NULL,
    [Home_Page] [nvarchar](255) NULL,
    CONSTRAINT [PK_Settings] PRIMARY KEY ([Type], [ID])
)
GO

CREATE TABLE [dbo].[Settings_Administrators] (
    [Type] [nvarchar](50) NOT NULL,
    [ID] [int] NOT NULL,
    [Sequence] [int] NOT NULL,
    [Administrators] [nvarchar](255) NULL,
    CONSTRAINT [PK_Settings_Administrators] PRIMARY KEY ([Type], [ID], [Sequence])
)
GO

CREATE TABLE [dbo].[Settings_Applications] (
    [Type] [nvarchar](50) NOT NULL,
    [ID] [int] NOT NULL,
    [Sequence] [int] NOT NULL,
    [Applications] [nvarchar](255) NULL,
    CONSTRAINT [PK_Settings_Applications] PRIMARY KEY ([Type], [ID], [Sequence])
)
GO

CREATE TABLE [dbo].[Settings_Packages] (
    [Type] [nvarchar](50) NOT NULL,
    [ID] [int] NOT NULL,
    [Sequence] [int] NOT NULL,
    [Packages] [nvarchar](255) NULL,
    CONSTRAINT [PK_Settings_Packages] PRIMARY KEY ([Type], [ID], [Sequence])
)
GO

CREATE TABLE [dbo].[Settings_Roles] (
    [Type] [nvarchar](50) NOT NULL,
    [ID] [int] NOT NULL,
    [Sequence] [int] NOT NULL,
    [Role] [nvarchar](255) NULL,
    CONSTRAINT [PK_Settings_Roles] PRIMARY KEY ([Type], [ID], [Sequence])
)
GO

CREATE TABLE [dbo].[Descriptions] (
    [Column_Name] [nvarchar](255) NOT NULL PRIMARY KEY,
    [Category] [nvarchar](255) NULL,
    [Description] [nvarchar](max) NULL
)
GO

CREATE VIEW [dbo].[ComputerSettings] AS
SELECT ci.[AssetTag], ci.[UUID], ci.[SerialNumber], ci.[MacAddress], ci.[Description], s.*
FROM [dbo].[ComputerIdentity] ci INNER JOIN [dbo].[Settings] s ON ci.[ID] = s.[ID] AND s.[Type] = 'C'
GO

CREATE VIEW [dbo].[LocationSettings] AS
SELECT li.[Location], s.*
FROM [dbo].[LocationIdentity] li INNER JOIN [dbo].[Settings] s ON li.[ID] = s.[ID] AND s.[Type] = 'L'
GO

CREATE VIEW [dbo].[MakeModelSettings] AS
SELECT mi.[Make], mi.[Model], s.*
FROM [dbo].[MakeModelIdentity] mi INNER JOIN [dbo].[Settings] s ON mi.[ID] = s.[ID] AND s.[Type] = 'M'
GO

CREATE VIEW [dbo].[RoleSettings] AS
SELECT ri.[Role], s.*
FROM [dbo].[RoleIdentity] ri INNER JOIN [dbo].[Settings] s ON ri.[ID] = s.[ID] AND s.[Type] = 'R'
GO
