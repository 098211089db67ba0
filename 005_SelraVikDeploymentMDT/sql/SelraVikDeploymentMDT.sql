-- Stored procedures of SelraVik.Deployment.MDT (Controller.vb) for an MDT database made by the MDT
-- database scripts (BDDAdminDB.sql ...), plus the tables only this library needs. Batches are
-- separated by GO lines. Every procedure takes the parameters and returns the columns the
-- Controller sends and reads. Procedures that report text or a number return the rows affected.

CREATE TABLE [dbo].[PackageIdentity] (
    [ID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
    [Package] [nvarchar] (255) NULL
)
GO

CREATE TABLE [dbo].[SCCMTaskSequences] (
    [SCCMTaskSequenceID] [int] IDENTITY (1, 1) NOT NULL PRIMARY KEY,
    [TaskSequenceID] [nvarchar] (10) NULL,
    [Name] [nvarchar] (50) NULL,
    [Description] [nvarchar] (255) NULL,
    [CollectionID] [nvarchar] (10) NULL,
    [AdvertisementID] [nvarchar] (10) NULL,
    [Enabled] [tinyint] NOT NULL DEFAULT (1)
)
GO

-- The roles of each computer, read by GetComputerRoles.
CREATE VIEW [dbo].[ComputerRoles] AS
SELECT ci.[ID], ci.[AssetTag], ci.[UUID], ci.[SerialNumber], ci.[MacAddress], r.[Sequence], r.[Role]
FROM [dbo].[ComputerIdentity] ci INNER JOIN [dbo].[Settings_Roles] r ON ci.[ID] = r.[ID] AND r.[Type] = 'C'
GO

-- Computers

CREATE PROCEDURE [dbo].[AddComputer] @SerialNumber nvarchar(255) = NULL, @AssetTag nvarchar(255) = NULL, @MacAddress nvarchar(50) = NULL, @UUID nvarchar(50) = NULL, @Description nvarchar(255) = NULL
AS
INSERT INTO [dbo].[ComputerIdentity] ([SerialNumber], [AssetTag], [MacAddress], [UUID], [Description]) VALUES (@SerialNumber, @AssetTag, @MacAddress, @UUID, @Description)
SELECT CAST(SCOPE_IDENTITY() AS int) AS [ID]
GO

CREATE PROCEDURE [dbo].[DeleteComputer] @SerialNumber nvarchar(255) = NULL, @AssetTag nvarchar(255) = NULL, @MacAddress nvarchar(50) = NULL, @UUID nvarchar(50) = NULL
AS
DELETE FROM [dbo].[ComputerIdentity] WHERE ([SerialNumber] = @SerialNumber AND @SerialNumber <> '') OR ([AssetTag] = @AssetTag AND @AssetTag <> '') OR ([MacAddress] = @MacAddress AND @MacAddress <> '') OR ([UUID] = @UUID AND @UUID <> '')
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteComputerByID] @ComputerID int
AS
DELETE FROM [dbo].[ComputerIdentity] WHERE [ID] = @ComputerID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[GetComputer] @ComputerID int
AS
SELECT [ID], [SerialNumber], [AssetTag], [MacAddress], [UUID], [Description] FROM [dbo].[ComputerIdentity] WHERE [ID] = @ComputerID
GO

CREATE PROCEDURE [dbo].[GetComputers]
AS
SELECT [ID], [SerialNumber], [AssetTag], [MacAddress], [UUID], [Description] FROM [dbo].[ComputerIdentity] ORDER BY [ID]
GO

CREATE PROCEDURE [dbo].[GetComputerID] @SerialNumber nvarchar(255) = NULL, @AssetTag nvarchar(255) = NULL, @MacAddress nvarchar(50) = NULL, @UUID nvarchar(50) = NULL
AS
SELECT MIN([ID]) FROM [dbo].[ComputerIdentity] WHERE ([SerialNumber] = @SerialNumber AND @SerialNumber <> '') OR ([AssetTag] = @AssetTag AND @AssetTag <> '') OR ([MacAddress] = @MacAddress AND @MacAddress <> '') OR ([UUID] = @UUID AND @UUID <> '')
GO

CREATE PROCEDURE [dbo].[SearchComputerID] @SearchValue nvarchar(50)
AS
SELECT MIN([ID]) FROM [dbo].[ComputerIdentity] WHERE [SerialNumber] = @SearchValue OR [AssetTag] = @SearchValue OR [MacAddress] = @SearchValue OR [UUID] = @SearchValue
GO

-- The row is the first one that any non-blank identifier matches; blank identifiers keep their
-- value, the others and the description are written.
CREATE PROCEDURE [dbo].[UpdateComputer] @SerialNumber nvarchar(255) = NULL, @AssetTag nvarchar(255) = NULL, @MacAddress nvarchar(50) = NULL, @UUID nvarchar(50) = NULL, @Description nvarchar(255) = NULL
AS
UPDATE [dbo].[ComputerIdentity] SET [SerialNumber] = ISNULL(NULLIF(@SerialNumber, ''), [SerialNumber]), [AssetTag] = ISNULL(NULLIF(@AssetTag, ''), [AssetTag]), [MacAddress] = ISNULL(NULLIF(@MacAddress, ''), [MacAddress]), [UUID] = ISNULL(NULLIF(@UUID, ''), [UUID]), [Description] = @Description WHERE [ID] = (SELECT MIN([ID]) FROM [dbo].[ComputerIdentity] WHERE ([SerialNumber] = @SerialNumber AND @SerialNumber <> '') OR ([AssetTag] = @AssetTag AND @AssetTag <> '') OR ([MacAddress] = @MacAddress AND @MacAddress <> '') OR ([UUID] = @UUID AND @UUID <> ''))
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[UpdateComputerByID] @ComputerID int, @SerialNumber nvarchar(255) = NULL, @AssetTag nvarchar(255) = NULL, @MacAddress nvarchar(50) = NULL, @UUID nvarchar(50) = NULL, @Description nvarchar(255) = NULL
AS
UPDATE [dbo].[ComputerIdentity] SET [SerialNumber] = @SerialNumber, [AssetTag] = @AssetTag, [MacAddress] = @MacAddress, [UUID] = @UUID, [Description] = @Description WHERE [ID] = @ComputerID
SELECT @@ROWCOUNT
GO

-- Synchronize...: every identity gets a Settings row, and Settings rows of identities that are gone
-- are removed. They return the number of Settings rows of that type.
CREATE PROCEDURE [dbo].[SynchronizeComputers]
AS
INSERT INTO [dbo].[Settings] ([Type], [ID]) SELECT 'C', [ID] FROM [dbo].[ComputerIdentity] WHERE [ID] NOT IN (SELECT [ID] FROM [dbo].[Settings] WHERE [Type] = 'C')
DELETE FROM [dbo].[Settings] WHERE [Type] = 'C' AND [ID] NOT IN (SELECT [ID] FROM [dbo].[ComputerIdentity])
SELECT COUNT(*) FROM [dbo].[Settings] WHERE [Type] = 'C'
GO

-- Locations and their default gateways

CREATE PROCEDURE [dbo].[AddLocation] @Location nvarchar(50)
AS
INSERT INTO [dbo].[LocationIdentity] ([Location]) VALUES (@Location)
SELECT CAST(SCOPE_IDENTITY() AS int) AS [ID]
GO

CREATE PROCEDURE [dbo].[DeleteLocation] @Location nvarchar(50) = NULL
AS
DELETE FROM [dbo].[LocationIdentity] WHERE [Location] = @Location
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteLocationByID] @LocationID int
AS
DELETE FROM [dbo].[LocationIdentity] WHERE [ID] = @LocationID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[GetLocation] @LocationID int
AS
SELECT [ID], [Location] FROM [dbo].[LocationIdentity] WHERE [ID] = @LocationID
GO

CREATE PROCEDURE [dbo].[GetLocationID] @Location nvarchar(50)
AS
SELECT MIN([ID]) FROM [dbo].[LocationIdentity] WHERE [Location] = @Location
GO

CREATE PROCEDURE [dbo].[GetLocations]
AS
SELECT [ID], [Location] FROM [dbo].[LocationIdentity] ORDER BY [Location]
GO

CREATE PROCEDURE [dbo].[UpdateLocation] @LocationID int, @Location nvarchar(50)
AS
UPDATE [dbo].[LocationIdentity] SET [Location] = @Location WHERE [ID] = @LocationID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[SynchronizeLocations]
AS
INSERT INTO [dbo].[Settings] ([Type], [ID]) SELECT 'L', [ID] FROM [dbo].[LocationIdentity] WHERE [ID] NOT IN (SELECT [ID] FROM [dbo].[Settings] WHERE [Type] = 'L')
DELETE FROM [dbo].[Settings] WHERE [Type] = 'L' AND [ID] NOT IN (SELECT [ID] FROM [dbo].[LocationIdentity])
SELECT COUNT(*) FROM [dbo].[Settings] WHERE [Type] = 'L'
GO

CREATE PROCEDURE [dbo].[AddDefaultGateway] @LocationID int, @DefaultGateway nvarchar(50) = NULL
AS
INSERT INTO [dbo].[LocationIdentity_DefaultGateway] ([ID], [DefaultGateway]) VALUES (@LocationID, @DefaultGateway)
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteDefaultGateway] @DefaultGateway nvarchar(50) = NULL
AS
DELETE FROM [dbo].[LocationIdentity_DefaultGateway] WHERE [DefaultGateway] = @DefaultGateway
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[GetDefaultGateways]
AS
SELECT [ID], [DefaultGateway] FROM [dbo].[LocationIdentity_DefaultGateway] ORDER BY [ID], [DefaultGateway]
GO

CREATE PROCEDURE [dbo].[GetDefaultGatewaysForLocation] @LocationID int
AS
SELECT [ID], [DefaultGateway] FROM [dbo].[LocationIdentity_DefaultGateway] WHERE [ID] = @LocationID ORDER BY [DefaultGateway]
GO

-- Make and models

CREATE PROCEDURE [dbo].[AddMakeModel] @Make nvarchar(255), @Model nvarchar(255)
AS
INSERT INTO [dbo].[MakeModelIdentity] ([Make], [Model]) VALUES (@Make, @Model)
SELECT CAST(SCOPE_IDENTITY() AS int) AS [ID]
GO

CREATE PROCEDURE [dbo].[DeleteMakeModel] @Make nvarchar(255), @Model nvarchar(255)
AS
DELETE FROM [dbo].[MakeModelIdentity] WHERE [Make] = @Make AND [Model] = @Model
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteMakeModelByID] @MakeModelID int
AS
DELETE FROM [dbo].[MakeModelIdentity] WHERE [ID] = @MakeModelID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[GetMakeModel] @MakeModelID int
AS
SELECT [ID], [Make], [Model] FROM [dbo].[MakeModelIdentity] WHERE [ID] = @MakeModelID
GO

CREATE PROCEDURE [dbo].[GetMakeModels]
AS
SELECT [ID], ISNULL([Make], '') AS [Make], ISNULL([Model], '') AS [Model] FROM [dbo].[MakeModelIdentity] ORDER BY [Make], [Model]
GO

CREATE PROCEDURE [dbo].[GetMakeModelID] @Make nvarchar(255), @Model nvarchar(255)
AS
SELECT MIN([ID]) FROM [dbo].[MakeModelIdentity] WHERE [Make] = @Make AND [Model] = @Model
GO

CREATE PROCEDURE [dbo].[UpdateMakeModel] @MakeModelID int, @Make nvarchar(255), @Model nvarchar(255)
AS
UPDATE [dbo].[MakeModelIdentity] SET [Make] = @Make, [Model] = @Model WHERE [ID] = @MakeModelID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[SynchronizeMakeModels]
AS
INSERT INTO [dbo].[Settings] ([Type], [ID]) SELECT 'M', [ID] FROM [dbo].[MakeModelIdentity] WHERE [ID] NOT IN (SELECT [ID] FROM [dbo].[Settings] WHERE [Type] = 'M')
DELETE FROM [dbo].[Settings] WHERE [Type] = 'M' AND [ID] NOT IN (SELECT [ID] FROM [dbo].[MakeModelIdentity])
SELECT COUNT(*) FROM [dbo].[Settings] WHERE [Type] = 'M'
GO

-- Roles, roles of an object (Settings_Roles) and role mappings

CREATE PROCEDURE [dbo].[AddRole] @Role nvarchar(50)
AS
INSERT INTO [dbo].[RoleIdentity] ([Role]) VALUES (@Role)
SELECT CAST(SCOPE_IDENTITY() AS int) AS [ID]
GO

CREATE PROCEDURE [dbo].[AddRoleToObject] @MDTID int, @Type nchar(1), @Role nvarchar(50)
AS
INSERT INTO [dbo].[Settings_Roles] ([Type], [ID], [Sequence], [Role]) SELECT @Type, @MDTID, ISNULL(MAX([Sequence]), 0) + 1, @Role FROM [dbo].[Settings_Roles] WHERE [Type] = @Type AND [ID] = @MDTID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[AddRoleToObjectByID] @MDTID int, @Type nchar(1), @RoleID int
AS
INSERT INTO [dbo].[Settings_Roles] ([Type], [ID], [Sequence], [Role]) SELECT @Type, @MDTID, (SELECT ISNULL(MAX([Sequence]), 0) + 1 FROM [dbo].[Settings_Roles] WHERE [Type] = @Type AND [ID] = @MDTID), [Role] FROM [dbo].[RoleIdentity] WHERE [ID] = @RoleID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteAllRolesFromObject] @MDTID int, @Type nvarchar(50)
AS
DELETE FROM [dbo].[Settings_Roles] WHERE [Type] = @Type AND [ID] = @MDTID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteRoleByID] @RoleID int
AS
DELETE FROM [dbo].[RoleMapping] WHERE [RoleID] = @RoleID
DELETE FROM [dbo].[RoleIdentity] WHERE [ID] = @RoleID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteRole] @Role nvarchar(50)
AS
DELETE FROM [dbo].[RoleMapping] WHERE [RoleID] IN (SELECT [ID] FROM [dbo].[RoleIdentity] WHERE [Role] = @Role)
DELETE FROM [dbo].[RoleIdentity] WHERE [Role] = @Role
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteRoleFromObject] @MDTID int, @Type nvarchar(50), @Role nvarchar(50)
AS
DELETE FROM [dbo].[Settings_Roles] WHERE [Type] = @Type AND [ID] = @MDTID AND [Role] = @Role
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteRoleFromObjectByID] @MDTID int, @Type nvarchar(50), @RoleID int
AS
DELETE FROM [dbo].[Settings_Roles] WHERE [Type] = @Type AND [ID] = @MDTID AND [Role] IN (SELECT [Role] FROM [dbo].[RoleIdentity] WHERE [ID] = @RoleID)
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[GetRole] @RoleID int
AS
SELECT [ID], [Role] FROM [dbo].[RoleIdentity] WHERE [ID] = @RoleID
GO

CREATE PROCEDURE [dbo].[GetRoleID] @Role nvarchar(50)
AS
SELECT MIN([ID]) FROM [dbo].[RoleIdentity] WHERE [Role] = @Role
GO

CREATE PROCEDURE [dbo].[GetRoles]
AS
SELECT [ID], [Role] FROM [dbo].[RoleIdentity] ORDER BY [Role]
GO

-- The objects that hold the role under its old name get the new name too.
CREATE PROCEDURE [dbo].[UpdateRole] @RoleID int, @Role nvarchar(50)
AS
UPDATE [dbo].[Settings_Roles] SET [Role] = @Role WHERE [Role] IN (SELECT [Role] FROM [dbo].[RoleIdentity] WHERE [ID] = @RoleID)
UPDATE [dbo].[RoleIdentity] SET [Role] = @Role WHERE [ID] = @RoleID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[SynchronizeRoles]
AS
INSERT INTO [dbo].[Settings] ([Type], [ID]) SELECT 'R', [ID] FROM [dbo].[RoleIdentity] WHERE [ID] NOT IN (SELECT [ID] FROM [dbo].[Settings] WHERE [Type] = 'R')
DELETE FROM [dbo].[Settings] WHERE [Type] = 'R' AND [ID] NOT IN (SELECT [ID] FROM [dbo].[RoleIdentity])
SELECT COUNT(*) FROM [dbo].[Settings] WHERE [Type] = 'R'
GO

CREATE PROCEDURE [dbo].[AddRoleMapping] @RoleID int, @ARPName nvarchar(255)
AS
INSERT INTO [dbo].[RoleMapping] ([RoleID], [ARPName]) VALUES (@RoleID, @ARPName)
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteAllRoleMappings] @RoleID int
AS
DELETE FROM [dbo].[RoleMapping] WHERE [RoleID] = @RoleID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteRoleMapping] @RoleID int, @ARPName nvarchar(255)
AS
DELETE FROM [dbo].[RoleMapping] WHERE [RoleID] = @RoleID AND [ARPName] = @ARPName
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[GetRoleMappings]
AS
SELECT m.[RoleID] AS [ID], r.[Role], m.[ARPName] FROM [dbo].[RoleMapping] m INNER JOIN [dbo].[RoleIdentity] r ON r.[ID] = m.[RoleID] ORDER BY r.[Role], m.[ARPName]
GO

CREATE PROCEDURE [dbo].[GetRoleMappingsForRole] @RoleID int
AS
SELECT m.[RoleID] AS [ID], r.[Role], m.[ARPName] FROM [dbo].[RoleMapping] m INNER JOIN [dbo].[RoleIdentity] r ON r.[ID] = m.[RoleID] WHERE m.[RoleID] = @RoleID ORDER BY m.[ARPName]
GO

-- Packages (PackageIdentity), packages of an object (Settings_Packages) and package mappings

CREATE PROCEDURE [dbo].[AddPackage] @Package nvarchar(50)
AS
INSERT INTO [dbo].[PackageIdentity] ([Package]) VALUES (@Package)
SELECT CAST(SCOPE_IDENTITY() AS int) AS [ID]
GO

CREATE PROCEDURE [dbo].[AddPackageToObject] @MDTID int, @Type nchar(1), @Package nvarchar(50)
AS
INSERT INTO [dbo].[Settings_Packages] ([Type], [ID], [Sequence], [Packages]) SELECT @Type, @MDTID, ISNULL(MAX([Sequence]), 0) + 1, @Package FROM [dbo].[Settings_Packages] WHERE [Type] = @Type AND [ID] = @MDTID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[AddPackageToObjectByID] @MDTID int, @Type nchar(1), @PackageID int
AS
INSERT INTO [dbo].[Settings_Packages] ([Type], [ID], [Sequence], [Packages]) SELECT @Type, @MDTID, (SELECT ISNULL(MAX([Sequence]), 0) + 1 FROM [dbo].[Settings_Packages] WHERE [Type] = @Type AND [ID] = @MDTID), [Package] FROM [dbo].[PackageIdentity] WHERE [ID] = @PackageID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteAllPackagesFromObject] @MDTID int, @Type nvarchar(50)
AS
DELETE FROM [dbo].[Settings_Packages] WHERE [Type] = @Type AND [ID] = @MDTID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeletePackageByID] @PackageID int
AS
DELETE FROM [dbo].[PackageIdentity] WHERE [ID] = @PackageID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeletePackage] @Package nvarchar(50)
AS
DELETE FROM [dbo].[PackageIdentity] WHERE [Package] = @Package
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeletePackageFromObject] @MDTID int, @Type nvarchar(50), @Package nvarchar(50)
AS
DELETE FROM [dbo].[Settings_Packages] WHERE [Type] = @Type AND [ID] = @MDTID AND [Packages] = @Package
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeletePackageFromObjectByID] @MDTID int, @Type nvarchar(50), @PackageID int
AS
DELETE FROM [dbo].[Settings_Packages] WHERE [Type] = @Type AND [ID] = @MDTID AND [Packages] IN (SELECT [Package] FROM [dbo].[PackageIdentity] WHERE [ID] = @PackageID)
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[GetPackage] @PackageID int
AS
SELECT [ID], [Package] FROM [dbo].[PackageIdentity] WHERE [ID] = @PackageID
GO

CREATE PROCEDURE [dbo].[GetPackageID] @Package nvarchar(50)
AS
SELECT MIN([ID]) FROM [dbo].[PackageIdentity] WHERE [Package] = @Package
GO

CREATE PROCEDURE [dbo].[GetPackages]
AS
SELECT [ID], [Package] FROM [dbo].[PackageIdentity] ORDER BY [Package]
GO

CREATE PROCEDURE [dbo].[UpdatePackage] @PackageID int, @Package nvarchar(50)
AS
UPDATE [dbo].[Settings_Packages] SET [Packages] = @Package WHERE [Packages] IN (SELECT [Package] FROM [dbo].[PackageIdentity] WHERE [ID] = @PackageID)
UPDATE [dbo].[PackageIdentity] SET [Package] = @Package WHERE [ID] = @PackageID
SELECT @@ROWCOUNT
GO

-- Every package named by an object or a package mapping gets a PackageIdentity row.
CREATE PROCEDURE [dbo].[SynchronizePackages]
AS
INSERT INTO [dbo].[PackageIdentity] ([Package]) SELECT DISTINCT [Packages] FROM [dbo].[Settings_Packages] WHERE [Packages] NOT IN (SELECT [Package] FROM [dbo].[PackageIdentity])
INSERT INTO [dbo].[PackageIdentity] ([Package]) SELECT DISTINCT [Packages] FROM [dbo].[PackageMapping] WHERE [Packages] NOT IN (SELECT [Package] FROM [dbo].[PackageIdentity])
SELECT 1
GO

CREATE PROCEDURE [dbo].[AddPackageMapping] @Package nvarchar(255), @ARPName nvarchar(255)
AS
INSERT INTO [dbo].[PackageMapping] ([ARPName], [Packages]) VALUES (@ARPName, @Package)
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteAllPackageMappings] @Package nvarchar(255)
AS
DELETE FROM [dbo].[PackageMapping] WHERE [Packages] = @Package
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeletePackageMapping] @Package nvarchar(255), @ARPName nvarchar(255)
AS
DELETE FROM [dbo].[PackageMapping] WHERE [Packages] = @Package AND [ARPName] = @ARPName
SELECT @@ROWCOUNT
GO

-- Settings: @Setting names a column of Settings; the value travels as a parameter.

CREATE PROCEDURE [dbo].[GetSetting] @MDTID int, @Type nchar(1), @Setting nvarchar(255)
AS
DECLARE @SQL nvarchar(max)
SET @SQL = N'SELECT [' + REPLACE(@Setting, N']', N']]') + N'] FROM [dbo].[Settings] WHERE [Type] = @Type AND [ID] = @MDTID'
EXEC sp_executesql @SQL, N'@Type nchar(1), @MDTID int', @Type, @MDTID
GO

CREATE PROCEDURE [dbo].[SetSetting] @MDTID int, @Type nchar(1), @Setting nvarchar(255), @Value nvarchar(255) = NULL
AS
DECLARE @SQL nvarchar(max)
SET @SQL = N'UPDATE [dbo].[Settings] SET [' + REPLACE(@Setting, N']', N']]') + N'] = @Value WHERE [Type] = @Type AND [ID] = @MDTID'
EXEC sp_executesql @SQL, N'@Value nvarchar(255), @Type nchar(1), @MDTID int', @Value, @Type, @MDTID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[AddDefaultSettings] @MDTID int, @Type nvarchar(50)
AS
INSERT INTO [dbo].[Settings] ([Type], [ID]) VALUES (@Type, @MDTID)
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteSettingsFromObject] @MDTID int, @Type nvarchar(50)
AS
DELETE FROM [dbo].[Settings] WHERE [Type] = @Type AND [ID] = @MDTID
SELECT @@ROWCOUNT
GO

-- Custom settings are columns added to Settings: a missing one reads as an error (so ""), and
-- SetCustomSetting adds it before writing.
CREATE PROCEDURE [dbo].[GetCustomSetting] @MDTID int, @Type nchar(1), @Setting nvarchar(255)
AS
DECLARE @SQL nvarchar(max)
SET @SQL = N'SELECT [' + REPLACE(@Setting, N']', N']]') + N'] FROM [dbo].[Settings] WHERE [Type] = @Type AND [ID] = @MDTID'
EXEC sp_executesql @SQL, N'@Type nchar(1), @MDTID int', @Type, @MDTID
GO

CREATE PROCEDURE [dbo].[SetCustomSetting] @MDTID int, @Type nchar(1), @Setting nvarchar(255), @Value nvarchar(255) = NULL
AS
DECLARE @SQL nvarchar(max)
IF NOT EXISTS (SELECT * FROM information_schema.columns WHERE table_name = 'Settings' AND column_name = @Setting)
    EXEC (N'ALTER TABLE [dbo].[Settings] ADD [' + REPLACE(@Setting, N']', N']]') + N'] nvarchar(255) NULL')
SET @SQL = N'UPDATE [dbo].[Settings] SET [' + REPLACE(@Setting, N']', N']]') + N'] = @Value WHERE [Type] = @Type AND [ID] = @MDTID'
EXEC sp_executesql @SQL, N'@Value nvarchar(255), @Type nchar(1), @MDTID int', @Value, @Type, @MDTID
SELECT @@ROWCOUNT
GO

-- Applications and administrators of an object

CREATE PROCEDURE [dbo].[AddApplicationToObject] @MDTID int, @Type nvarchar(50), @Application nvarchar(50)
AS
INSERT INTO [dbo].[Settings_Applications] ([Type], [ID], [Sequence], [Applications]) SELECT @Type, @MDTID, ISNULL(MAX([Sequence]), 0) + 1, @Application FROM [dbo].[Settings_Applications] WHERE [Type] = @Type AND [ID] = @MDTID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteAllApplicationsFromObject] @MDTID int, @Type nvarchar(50)
AS
DELETE FROM [dbo].[Settings_Applications] WHERE [Type] = @Type AND [ID] = @MDTID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteApplicationFromObject] @MDTID int, @Type nvarchar(50), @Application nvarchar(255) = NULL
AS
DELETE FROM [dbo].[Settings_Applications] WHERE [Type] = @Type AND [ID] = @MDTID AND [Applications] = @Application
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[AddAdministratorToObject] @MDTID int, @Type nvarchar(50), @Administrator nvarchar(50)
AS
INSERT INTO [dbo].[Settings_Administrators] ([Type], [ID], [Sequence], [Administrators]) SELECT @Type, @MDTID, ISNULL(MAX([Sequence]), 0) + 1, @Administrator FROM [dbo].[Settings_Administrators] WHERE [Type] = @Type AND [ID] = @MDTID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteAllAdministratorsFromObject] @MDTID int, @Type nvarchar(50)
AS
DELETE FROM [dbo].[Settings_Administrators] WHERE [Type] = @Type AND [ID] = @MDTID
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[DeleteAdministratorFromObject] @MDTID int, @Type nvarchar(50), @Administrator nvarchar(255) = NULL
AS
DELETE FROM [dbo].[Settings_Administrators] WHERE [Type] = @Type AND [ID] = @MDTID AND [Administrators] = @Administrator
SELECT @@ROWCOUNT
GO

CREATE PROCEDURE [dbo].[GetAdministrators]
AS
SELECT DISTINCT [Administrators] FROM [dbo].[Settings_Administrators] ORDER BY [Administrators]
GO

-- SCCM task sequences

CREATE PROCEDURE [dbo].[AddSCCMTaskSequence] @TaskSequenceID nvarchar(10) = NULL, @Name nvarchar(50) = NULL, @Description nvarchar(255) = NULL, @CollectionID nvarchar(10) = NULL, @AdvertisementID nvarchar(10) = NULL, @Enabled tinyint
AS
INSERT INTO [dbo].[SCCMTaskSequences] ([TaskSequenceID], [Name], [Description], [CollectionID], [AdvertisementID], [Enabled]) VALUES (@TaskSequenceID, @Name, @Description, @CollectionID, @AdvertisementID, @Enabled)
SELECT CAST(SCOPE_IDENTITY() AS int) AS [SCCMTaskSequenceID]
GO

CREATE PROCEDURE [dbo].[DeleteSCCMTaskSequence] @SCCMTaskSequenceID int
AS
DELETE FROM [dbo].[SCCMTaskSequences] WHERE [SCCMTaskSequenceID] = @SCCMTaskSequenceID
GO

CREATE PROCEDURE [dbo].[GetSCCMTaskSequence] @SCCMTaskSequenceID int
AS
SELECT [SCCMTaskSequenceID], [TaskSequenceID], [Name], [Description], [CollectionID], [AdvertisementID], [Enabled] FROM [dbo].[SCCMTaskSequences] WHERE [SCCMTaskSequenceID] = @SCCMTaskSequenceID
GO

-- With @EnabledOnly = 1 only the enabled task sequences, otherwise all of them.
CREATE PROCEDURE [dbo].[GetSCCMTaskSequences] @EnabledOnly tinyint
AS
SELECT [SCCMTaskSequenceID], [TaskSequenceID], [Name], [Description], [CollectionID], [AdvertisementID], [Enabled] FROM [dbo].[SCCMTaskSequences] WHERE [Enabled] = 1 OR @EnabledOnly = 0 ORDER BY [Name]
GO

CREATE PROCEDURE [dbo].[UpdateSCCMTaskSequence] @SCCMTaskSequenceID int, @TaskSequenceID nvarchar(10) = NULL, @Name nvarchar(50) = NULL, @Description nvarchar(255) = NULL, @CollectionID nvarchar(10) = NULL, @AdvertisementID nvarchar(10) = NULL, @Enabled tinyint
AS
UPDATE [dbo].[SCCMTaskSequences] SET [TaskSequenceID] = @TaskSequenceID, [Name] = @Name, [Description] = @Description, [CollectionID] = @CollectionID, [AdvertisementID] = @AdvertisementID, [Enabled] = @Enabled WHERE [SCCMTaskSequenceID] = @SCCMTaskSequenceID
GO
