-- Brings an MDT 2008 database to the current MDT layout: the Descriptions table it lacks.

IF OBJECT_ID(N'[dbo].[Descriptions]') IS NULL
CREATE TABLE [dbo].[Descriptions] (
    [Column_Name] [nvarchar](255) NOT NULL PRIMARY KEY,
    [Category] [nvarchar](255) NULL,
    [Description] [nvarchar](max) NULL
)
GO
