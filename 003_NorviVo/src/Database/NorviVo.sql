-- Tables 003_NorviVo reads (SQL Server): the outlines and annotation points of rooms, doors and windows per level
-- and trade (GEWERK 46 window, 47 door, 49 room), and the mapping of their attribute names to the block attributes.
CREATE SCHEMA [RKV]
GO
CREATE TABLE [RKV].[T_ITEMS_GEOM] (
    [ID] INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [DWG_NAME] NVARCHAR(260) NULL,
    [EBENE] NVARCHAR(50) NULL,
    [GEWERK] INT NOT NULL,
    [GEOM] GEOMETRY NULL,
    [GEOMANN] GEOMETRY NULL,
    [ATTRIBUTES] NVARCHAR(MAX) NULL
)
GO
CREATE TABLE [RKV].[T_RevitToAcadAttributes] (
    [GEWERK] INT NOT NULL,
    [SOURCE_NAME] NVARCHAR(100) NULL,
    [DEST_NAME] NVARCHAR(100) NULL
)
GO
