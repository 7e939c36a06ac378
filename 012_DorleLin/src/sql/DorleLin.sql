-- DorleLin data-logging database (SQL Server, T-SQL): the tables and the 26 stored procedures
-- DataInterface calls. Run once on an empty database. Batches are separated by GO.
--
-- LogSource   one row per logging source (device, program), found by its GUID.
-- Nodes       the source's values (NodeType 10 state, 20 value); a sub node has ParentNodeId.
--             Each node holds its current value (the last one written) and its time.
-- LogValues   the history: one row per value written, numbered per node by Sequence (1, 2, ...).
-- LogValuesImport  the import table for SqlBulkCopy; same columns in the same order as LogValues.
-- Units, NodeHIDs, NodeStates, StateProperties  units, node-to-HID links, state texts.
-- ValueType: 1 Integer (ValueInt), 2 Float (ValueFloat), 3 String (ValueString), 4 Bool.

CREATE TABLE LogSource (
    SourceId INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name NVARCHAR(200) NOT NULL,
    Type INT NULL,
    Comment NVARCHAR(1000) NULL,
    SourceGuid UNIQUEIDENTIFIER NOT NULL UNIQUE
)
GO

CREATE TABLE Units (
    id INT NOT NULL PRIMARY KEY,
    unit NVARCHAR(50) NULL,
    unit_long NVARCHAR(200) NULL
)
GO

CREATE TABLE Nodes (
    NodeId INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    SourceId INT NOT NULL,
    ParentNodeId INT NULL,
    Name NVARCHAR(200) NOT NULL,
    DisplayName NVARCHAR(200) NULL,
    Description NVARCHAR(1000) NULL,
    NodeType INT NOT NULL,
    ValueType INT NOT NULL,
    UnitId INT NULL,
    ValueInt INT NULL,
    ValueFloat FLOAT NULL,
    ValueString NVARCHAR(4000) NULL,
    ValueTime DATETIME NOT NULL
)
GO

CREATE TABLE LogValues (
    SourceId INT NOT NULL,
    NodeId INT NOT NULL,
    Sequence INT NOT NULL,
    LogTime DATETIME NOT NULL,
    ValueType INT NOT NULL,
    ValueInt INT NULL,
    ValueFloat FLOAT NULL,
    ValueString NVARCHAR(4000) NULL,
    PRIMARY KEY (SourceId, NodeId, Sequence)
)
GO

CREATE TABLE LogValuesImport (
    SourceId INT NOT NULL,
    NodeId INT NOT NULL,
    Sequence INT NOT NULL,
    LogTime DATETIME NOT NULL,
    ValueType INT NOT NULL,
    ValueInt INT NULL,
    ValueFloat FLOAT NULL,
    ValueString NVARCHAR(4000) NULL
)
GO

CREATE TABLE NodeHIDs (
    SourceId INT NOT NULL,
    NodeId INT NOT NULL,
    HID NVARCHAR(200) NOT NULL,
    PRIMARY KEY (SourceId, NodeId, HID)
)
GO

CREATE TABLE NodeStates (
    State INT NOT NULL PRIMARY KEY,
    Text NVARCHAR(200) NOT NULL
)
GO

CREATE TABLE StateProperties (
    State INT NOT NULL,
    Property NVARCHAR(100) NOT NULL,
    Value NVARCHAR(1000) NULL,
    PRIMARY KEY (State, Property)
)
GO

-- The states of the NodeStates enum.
INSERT INTO NodeStates (State, Text) VALUES (0, N'Normal')
INSERT INTO NodeStates (State, Text) VALUES (100000, N'Alarm')
INSERT INTO NodeStates (State, Text) VALUES (100001, N'Voralarm')
INSERT INTO NodeStates (State, Text) VALUES (200000, N'Störung')
INSERT INTO NodeStates (State, Text) VALUES (300000, N'Abschaltung')
INSERT INTO NodeStates (State, Text) VALUES (400000, N'Ausgelöst')
INSERT INTO NodeStates (State, Text) VALUES (500000, N'Wartung')
GO

CREATE PROCEDURE spGetSourceId
    @sourceguid UNIQUEIDENTIFIER
AS
BEGIN
    SELECT SourceId FROM LogSource WHERE SourceGuid = @sourceguid
END
GO

CREATE PROCEDURE spCreateLogSource
    @name NVARCHAR(200),
    @type INT,
    @comment NVARCHAR(1000),
    @guid UNIQUEIDENTIFIER
AS
BEGIN
    INSERT INTO LogSource (Name, Type, Comment, SourceGuid) VALUES (@name, @type, @comment, @guid)
    SELECT SourceId FROM LogSource WHERE SourceGuid = @guid
END
GO

CREATE PROCEDURE spGetNodeId
    @sourceid INT,
    @nodename NVARCHAR(200)
AS
BEGIN
    SELECT NodeId FROM Nodes WHERE SourceId = @sourceid AND Name = @nodename
END
GO

CREATE PROCEDURE spCreateNode
    @sourceId INT,
    @name NVARCHAR(200),
    @displayname NVARCHAR(200),
    @description NVARCHAR(1000),
    @valuetype INT,
    @nodetype INT
AS
BEGIN
    INSERT INTO Nodes (SourceId, ParentNodeId, Name, DisplayName, Description, NodeType, ValueType, ValueTime)
    VALUES (@sourceId, NULL, @name, @displayname, @description, @nodetype, @valuetype, GETDATE())
    SELECT CAST(SCOPE_IDENTITY() AS INT)
END
GO

CREATE PROCEDURE spCreateSubNode
    @sourceId INT,
    @parentid INT,
    @name NVARCHAR(200),
    @displayname NVARCHAR(200),
    @description NVARCHAR(1000),
    @valuetype INT,
    @nodetype INT
AS
BEGIN
    INSERT INTO Nodes (SourceId, ParentNodeId, Name, DisplayName, Description, NodeType, ValueType, ValueTime)
    VALUES (@sourceId, @parentid, @name, @displayname, @description, @nodetype, @valuetype, GETDATE())
    SELECT CAST(SCOPE_IDENTITY() AS INT)
END
GO

CREATE PROCEDURE spSetNodeInfo
    @sourceId INT,
    @nodeid INT,
    @name NVARCHAR(200),
    @displayname NVARCHAR(200),
    @description NVARCHAR(1000),
    @valuetype INT,
    @nodetype INT
AS
BEGIN
    UPDATE Nodes SET Name = @name, DisplayName = @displayname, Description = @description,
        ValueType = @valuetype, NodeType = @nodetype
    WHERE SourceId = @sourceId AND NodeId = @nodeid
    SELECT @@ROWCOUNT
END
GO

CREATE PROCEDURE spDeleteNode
    @sourceId INT,
    @nodeid INT
AS
BEGIN
    -- Deletes the node, its sub nodes, their history and HID links.
    DELETE FROM LogValues WHERE SourceId = @sourceId
        AND (NodeId = @nodeid OR NodeId IN (SELECT NodeId FROM Nodes WHERE SourceId = @sourceId AND ParentNodeId = @nodeid))
    DELETE FROM NodeHIDs WHERE SourceId = @sourceId
        AND (NodeId = @nodeid OR NodeId IN (SELECT NodeId FROM Nodes WHERE SourceId = @sourceId AND ParentNodeId = @nodeid))
    DELETE FROM Nodes WHERE SourceId = @sourceId AND (NodeId = @nodeid OR ParentNodeId = @nodeid)
    SELECT @@ROWCOUNT
END
GO

CREATE PROCEDURE spGetSubNodes
    @sourceId INT,
    @parentid INT
AS
BEGIN
    SELECT * FROM Nodes WHERE SourceId = @sourceId AND ParentNodeId = @parentid ORDER BY Name
END
GO

CREATE PROCEDURE spGetNodeInfo
    @sourceid INT,
    @nodeid INT
AS
BEGIN
    -- One node with unit texts; HID is the first linked HID (by text), NULL when there is none.
    SELECT n.NodeId, n.SourceId, n.ParentNodeId, n.Name, n.DisplayName, n.Description, n.NodeType, n.ValueType,
        n.ValueInt, n.ValueFloat, n.ValueString, n.ValueTime, u.unit AS Unit, u.unit_long AS Unit_Long,
        (SELECT MIN(h.HID) FROM NodeHIDs h WHERE h.SourceId = n.SourceId AND h.NodeId = n.NodeId) AS HID
    FROM Nodes n
    LEFT JOIN Units u ON u.id = n.UnitId
    WHERE n.SourceId = @sourceid AND n.NodeId = @nodeid
END
GO

CREATE PROCEDURE spGetNodesInfo
    @sourceid INT
AS
BEGIN
    SELECT n.NodeId, n.SourceId, n.ParentNodeId, n.Name, n.DisplayName, n.Description, n.NodeType, n.ValueType,
        n.ValueInt, n.ValueFloat, n.ValueString, n.ValueTime, u.unit AS Unit, u.unit_long AS Unit_Long,
        (SELECT MIN(h.HID) FROM NodeHIDs h WHERE h.SourceId = n.SourceId AND h.NodeId = n.NodeId) AS HID
    FROM Nodes n
    LEFT JOIN Units u ON u.id = n.UnitId
    WHERE n.SourceId = @sourceid
    ORDER BY n.NodeId
END
GO

CREATE PROCEDURE spSetNodeValue
    @sourceId INT,
    @nodeid INT,
    @valuetype INT,
    @valint INT,
    @valfloat FLOAT,
    @valstr NVARCHAR(4000),
    @valtime DATETIME = NULL
AS
BEGIN
    -- Appends the value to the history with the node's next sequence and makes it the node's
    -- current value. Without @valtime the value gets the server's time.
    DECLARE @seq INT
    IF @valtime IS NULL
        SET @valtime = GETDATE()
    SELECT @seq = ISNULL(MAX(Sequence), 0) + 1 FROM LogValues WHERE SourceId = @sourceId AND NodeId = @nodeid
    INSERT INTO LogValues (SourceId, NodeId, Sequence, LogTime, ValueType, ValueInt, ValueFloat, ValueString)
    VALUES (@sourceId, @nodeid, @seq, @valtime, @valuetype, @valint, @valfloat, @valstr)
    UPDATE Nodes SET ValueInt = @valint, ValueFloat = @valfloat, ValueString = @valstr, ValueTime = @valtime
    WHERE SourceId = @sourceId AND NodeId = @nodeid
END
GO

CREATE PROCEDURE spGetNodeValue
    @sourceId INT,
    @nodeid INT
AS
BEGIN
    -- The current value from the column of the node's value type.
    DECLARE @vt INT
    SELECT @vt = ValueType FROM Nodes WHERE SourceId = @sourceId AND NodeId = @nodeid
    IF @vt = 1
        SELECT ValueInt FROM Nodes WHERE SourceId = @sourceId AND NodeId = @nodeid
    ELSE IF @vt = 2
        SELECT ValueFloat FROM Nodes WHERE SourceId = @sourceId AND NodeId = @nodeid
    ELSE IF @vt = 3
        SELECT ValueString FROM Nodes WHERE SourceId = @sourceId AND NodeId = @nodeid
END
GO

CREATE PROCEDURE spGetNodeValueTime
    @sourceId INT,
    @nodeid INT
AS
BEGIN
    SELECT ValueTime FROM Nodes WHERE SourceId = @sourceId AND NodeId = @nodeid
END
GO

CREATE PROCEDURE spGetNodeHistory
    @sourceId INT,
    @nodeid INT,
    @startsequence INT,
    @startlogtime DATETIME,
    @endlogtime DATETIME
AS
BEGIN
    -- Each given bound narrows the rows: Sequence >= @startsequence, LogTime >= @startlogtime,
    -- LogTime <= @endlogtime. Ordered by Sequence.
    SELECT * FROM LogValues
    WHERE SourceId = @sourceId AND NodeId = @nodeid
        AND (@startsequence IS NULL OR Sequence >= @startsequence)
        AND (@startlogtime IS NULL OR LogTime >= @startlogtime)
        AND (@endlogtime IS NULL OR LogTime <= @endlogtime)
    ORDER BY Sequence
END
GO

CREATE PROCEDURE spGetSourceHistory
    @sourceId INT,
    @startlogtime DATETIME
AS
BEGIN
    SELECT * FROM LogValues
    WHERE SourceId = @sourceId AND LogTime >= @startlogtime
    ORDER BY LogTime, NodeId, Sequence
END
GO

CREATE PROCEDURE spGetHistory
    @startlogtime DATETIME
AS
BEGIN
    SELECT * FROM LogValues
    WHERE LogTime >= @startlogtime
    ORDER BY LogTime, SourceId, NodeId, Sequence
END
GO

CREATE PROCEDURE spGetLogValue
    @sourceId INT,
    @nodeid INT,
    @logtime DATETIME
AS
BEGIN
    -- The entry in force at @logtime: the latest one logged at or before it.
    SELECT * FROM LogValues
    WHERE SourceId = @sourceId AND NodeId = @nodeid
        AND LogTime = (SELECT MAX(LogTime) FROM LogValues WHERE SourceId = @sourceId AND NodeId = @nodeid AND LogTime <= @logtime)
    ORDER BY Sequence
END
GO

CREATE PROCEDURE spGetNodeStateText
    @state INT
AS
BEGIN
    SELECT Text FROM NodeStates WHERE State = @state
END
GO

CREATE PROCEDURE spGetStateProperties
    @state INT
AS
BEGIN
    SELECT State, Property, Value FROM StateProperties WHERE State = @state ORDER BY Property
END
GO

CREATE PROCEDURE spAssignNodeToHID
    @sourceId INT,
    @nodeid INT,
    @hid NVARCHAR(200)
AS
BEGIN
    IF NOT EXISTS (SELECT * FROM NodeHIDs WHERE SourceId = @sourceId AND NodeId = @nodeid AND HID = @hid)
        INSERT INTO NodeHIDs (SourceId, NodeId, HID) VALUES (@sourceId, @nodeid, @hid)
END
GO

CREATE PROCEDURE spGetAssignedNodes
    @hid NVARCHAR(200)
AS
BEGIN
    SELECT n.*, h.HID FROM NodeHIDs h
    INNER JOIN Nodes n ON n.SourceId = h.SourceId AND n.NodeId = h.NodeId
    WHERE h.HID = @hid
    ORDER BY n.SourceId, n.NodeId
END
GO

CREATE PROCEDURE spGetAssignedHIDs
    @sourceid INT,
    @nodeid INT
AS
BEGIN
    SELECT HID FROM NodeHIDs WHERE SourceId = @sourceid AND NodeId = @nodeid ORDER BY HID
END
GO

CREATE PROCEDURE spDeleteNodeToHIDAssign
    @sourceId INT,
    @nodeid INT,
    @hid NVARCHAR(200)
AS
BEGIN
    DELETE FROM NodeHIDs WHERE SourceId = @sourceId AND NodeId = @nodeid AND HID = @hid
END
GO

CREATE PROCEDURE spDeleteNodeToHIDAssigns
    @sourceId INT,
    @nodeid INT
AS
BEGIN
    DELETE FROM NodeHIDs WHERE SourceId = @sourceId AND NodeId = @nodeid
END
GO

CREATE PROCEDURE spCreateTempLogValuesTable
AS
BEGIN
    -- Empties the import table that BulkInsert("LogValuesImport", ...) fills.
    DELETE FROM LogValuesImport
    SELECT 0
END
GO

CREATE PROCEDURE spFinishImport
AS
BEGIN
    -- Moves the imported rows into LogValues, sets each imported node's current value to its
    -- imported row with the highest sequence, and empties the import table.
    INSERT INTO LogValues (SourceId, NodeId, Sequence, LogTime, ValueType, ValueInt, ValueFloat, ValueString)
    SELECT SourceId, NodeId, Sequence, LogTime, ValueType, ValueInt, ValueFloat, ValueString FROM LogValuesImport

    UPDATE Nodes SET
        ValueInt = (SELECT i.ValueInt FROM LogValuesImport i WHERE i.SourceId = Nodes.SourceId AND i.NodeId = Nodes.NodeId
            AND i.Sequence = (SELECT MAX(x.Sequence) FROM LogValuesImport x WHERE x.SourceId = Nodes.SourceId AND x.NodeId = Nodes.NodeId)),
        ValueFloat = (SELECT i.ValueFloat FROM LogValuesImport i WHERE i.SourceId = Nodes.SourceId AND i.NodeId = Nodes.NodeId
            AND i.Sequence = (SELECT MAX(x.Sequence) FROM LogValuesImport x WHERE x.SourceId = Nodes.SourceId AND x.NodeId = Nodes.NodeId)),
        ValueString = (SELECT i.ValueString FROM LogValuesImport i WHERE i.SourceId = Nodes.SourceId AND i.NodeId = Nodes.NodeId
            AND i.Sequence = (SELECT MAX(x.Sequence) FROM LogValuesImport x WHERE x.SourceId = Nodes.SourceId AND x.NodeId = Nodes.NodeId)),
        ValueTime = (SELECT i.LogTime FROM LogValuesImport i WHERE i.SourceId = Nodes.SourceId AND i.NodeId = Nodes.NodeId
            AND i.Sequence = (SELECT MAX(x.Sequence) FROM LogValuesImport x WHERE x.SourceId = Nodes.SourceId AND x.NodeId = Nodes.NodeId))
    WHERE EXISTS (SELECT * FROM LogValuesImport i WHERE i.SourceId = Nodes.SourceId AND i.NodeId = Nodes.NodeId)

    DELETE FROM LogValuesImport
    SELECT 0
END
GO
