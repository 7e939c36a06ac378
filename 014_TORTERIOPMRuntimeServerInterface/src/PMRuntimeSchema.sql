-- Tables of the PM workflow runtime: read and written by ServerInterfaceDBLayer and PMClient (014) and by
-- WorkflowHelper (008). State holds the WorkflowStates codes (Engine.vb); schedule dates are X14 text.
CREATE TABLE PM_EventDefinitions (
    Bereich nvarchar(50) NOT NULL,
    SubBereich nvarchar(50) NOT NULL,
    WFTypeName nvarchar(500) NULL,
    WFXOML nvarchar(260) NULL,
    CONSTRAINT PK_PM_EventDefinitions PRIMARY KEY (Bereich, SubBereich)
);

CREATE TABLE PM_Events (
    EventId int IDENTITY(1,1) NOT NULL CONSTRAINT PK_PM_Events PRIMARY KEY,
    Bereich nvarchar(50) NOT NULL,
    SubBereich nvarchar(50) NOT NULL,
    EventSenderId nvarchar(100) NULL,
    EventSenderId2 nvarchar(100) NULL,
    ParamType nvarchar(500) NULL,
    Params nvarchar(max) NULL,
    WFTypeName nvarchar(500) NULL,
    WFXOML nvarchar(260) NULL,
    WFID nvarchar(36) NULL,
    State int NOT NULL,
    CRUID int NOT NULL
);

-- Intervall in minutes; NULL: the schedule fires once.
CREATE TABLE PM_Schedules (
    ID int IDENTITY(1,1) NOT NULL CONSTRAINT PK_PM_Schedules PRIMARY KEY,
    Bereich nvarchar(50) NOT NULL,
    SubBereich nvarchar(50) NOT NULL,
    EventSenderId nvarchar(100) NULL,
    ParamType nvarchar(500) NULL,
    Params nvarchar(max) NULL,
    FirstDate char(14) NULL,
    NextDate char(14) NULL,
    Intervall int NULL,
    Active int NOT NULL
);
