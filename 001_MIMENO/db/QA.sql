-- QA database schema (T-SQL, plain subset): tables and columns used by 001_MIMENO, 002_QAChartWeb and 003_QATaskManager, plus the single Sundry row.

CREATE TABLE Sundry (
    SundryID int IDENTITY(1,1) PRIMARY KEY,
    DatabaseName nvarchar(100) NOT NULL DEFAULT '',
    TraceCount int NOT NULL DEFAULT 5,
    VersionSF int NOT NULL DEFAULT 0,
    EventDetail int NOT NULL DEFAULT 0,
    RestartService int NOT NULL DEFAULT 0,
    SPCServerTic datetime NULL,
    WriteTest datetime NULL,
    MailFrom nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE Part (
    PartID int IDENTITY(1,1) PRIMARY KEY,
    PartName nvarchar(100) NOT NULL DEFAULT '',
    PartDescription nvarchar(255) NOT NULL DEFAULT '',
    Note ntext NOT NULL DEFAULT '',
    Image nvarchar(255) NOT NULL DEFAULT '',
    WorksetID int NOT NULL DEFAULT 0,
    CompanyID int NOT NULL DEFAULT 0,
    GroupID int NOT NULL DEFAULT -1,
    ActiveStatus smallint NOT NULL DEFAULT 0,
    Formula smallint NOT NULL DEFAULT 0,
    Archive smallint NOT NULL DEFAULT 0,
    Upload smallint NOT NULL DEFAULT 0,
    UploadDate datetime NULL,
    MarkUpload smallint NOT NULL DEFAULT 0,
    PartAccessControl smallint NOT NULL DEFAULT 0,
    PartCharLoader smallint NOT NULL DEFAULT 0,
    SSView smallint NOT NULL DEFAULT 0,
    SSCharID int NOT NULL DEFAULT 0,
    SaveAll smallint NOT NULL DEFAULT 0,
    SourceID int NOT NULL DEFAULT 0,
    LastEdit nvarchar(50) NOT NULL DEFAULT '',
    LastEditDate datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000'
);

CREATE TABLE PartGroup (
    PartGroupID int IDENTITY(1,1) PRIMARY KEY,
    PartGroupName nvarchar(100) NOT NULL DEFAULT '',
    GroupID int NOT NULL DEFAULT 0,
    CompanyID int NOT NULL DEFAULT 0
);

CREATE TABLE Characteristic (
    CharID int IDENTITY(1,1) PRIMARY KEY,
    CharName nvarchar(100) NOT NULL DEFAULT '',
    PartID int NOT NULL DEFAULT 0,
    CharDataID int NOT NULL DEFAULT 0,
    SourceID int NOT NULL DEFAULT 0,
    ODBCImportID int NOT NULL DEFAULT 0,
    ODBCData bit NOT NULL DEFAULT 0,
    ODBCRegionID int NOT NULL DEFAULT 0,
    ActiveStatus smallint NOT NULL DEFAULT 0,
    Query ntext NOT NULL DEFAULT '',
    DataCols nvarchar(255) NOT NULL DEFAULT '',
    TraceCols nvarchar(255) NOT NULL DEFAULT '',
    USL float NOT NULL DEFAULT 0,
    LSL float NOT NULL DEFAULT 0,
    Target float NOT NULL DEFAULT 0,
    UCL float NOT NULL DEFAULT 0,
    LCL float NOT NULL DEFAULT 0,
    ChartType smallint NOT NULL DEFAULT 3,
    CurveFit smallint NOT NULL DEFAULT 0,
    SubGroupSize smallint NOT NULL DEFAULT 1,
    ValidateUpper float NOT NULL DEFAULT 0,
    ValidateLower float NOT NULL DEFAULT 0,
    ValidateRatio float NOT NULL DEFAULT 0,
    Highlight smallint NOT NULL DEFAULT 0,
    IsRainbow smallint NOT NULL DEFAULT 0,
    DecimalPlaces smallint NOT NULL DEFAULT 3,
    ControlLimits smallint NOT NULL DEFAULT 0,
    AutoDrop smallint NOT NULL DEFAULT 0,
    MovingSize smallint NOT NULL DEFAULT 2,
    RunTests int NOT NULL DEFAULT 255,
    SampleSize int NOT NULL DEFAULT 0,
    SampleSizeConstant int NOT NULL DEFAULT 0,
    DefaultCount int NOT NULL DEFAULT 0,
    HistoCells smallint NOT NULL DEFAULT 0,
    HistogramCells smallint NOT NULL DEFAULT 0,
    WarningLimitOrdinate float NOT NULL DEFAULT 2,
    ControlLimitOrdinate float NOT NULL DEFAULT 3,
    UpperBound float NOT NULL DEFAULT 0,
    LowerBound float NOT NULL DEFAULT 0,
    UpperAxis float NOT NULL DEFAULT 0,
    LowerAxis float NOT NULL DEFAULT 0,
    HistogramUpper float NOT NULL DEFAULT 0,
    HistogramLower float NOT NULL DEFAULT 0,
    BackgroundColor int NOT NULL DEFAULT 0,
    DisplayColor int NOT NULL DEFAULT 0,
    GridColor int NOT NULL DEFAULT 0,
    CurveColor int NOT NULL DEFAULT 0,
    HistogramColor int NOT NULL DEFAULT 0,
    FontColor int NOT NULL DEFAULT 0,
    TitleColor int NOT NULL DEFAULT 0,
    SubTitleColor int NOT NULL DEFAULT 0,
    AlertDefinitionID int NOT NULL DEFAULT 0,
    XAxisTraceID int NOT NULL DEFAULT 0,
    GroupTraceID int NOT NULL DEFAULT -1,
    QPulseID int NOT NULL DEFAULT 0,
    Font nvarchar(100) NOT NULL DEFAULT '',
    FontStyle nvarchar(100) NOT NULL DEFAULT '',
    FontSize smallint NOT NULL DEFAULT 8,
    TitleFont nvarchar(100) NOT NULL DEFAULT '',
    SubTitleFont nvarchar(100) NOT NULL DEFAULT '',
    UserRunTestACount smallint NOT NULL DEFAULT 0,
    UserRunTestBCount smallint NOT NULL DEFAULT 0,
    UserRunTestCCount smallint NOT NULL DEFAULT 0,
    UserRunTestDCount smallint NOT NULL DEFAULT 0,
    UserRunTestECount smallint NOT NULL DEFAULT 0,
    UserRunTestFCount smallint NOT NULL DEFAULT 0,
    UserRunTestGCount smallint NOT NULL DEFAULT 0,
    UserRunTestHCount smallint NOT NULL DEFAULT 0,
    UserRunTestASigma float NOT NULL DEFAULT 0,
    UserRunTestESigma float NOT NULL DEFAULT 0,
    UserRunTestFSigma float NOT NULL DEFAULT 0,
    UserRunTestGSigma float NOT NULL DEFAULT 0,
    UserRunTestHSigma float NOT NULL DEFAULT 0,
    UserRunTestEOutOf smallint NOT NULL DEFAULT 0,
    UserRunTestFOutOf smallint NOT NULL DEFAULT 0,
    UserRunTests int NOT NULL DEFAULT 0,
    AcknowledgeDate datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000',
    ShowSubgroupNote smallint NOT NULL DEFAULT 0,
    ShowHistogram smallint NOT NULL DEFAULT 0,
    SpecMarkers smallint NOT NULL DEFAULT 0,
    ShowControlChart smallint NOT NULL DEFAULT -1,
    ShowMR smallint NOT NULL DEFAULT 0,
    ShowSymbols smallint NOT NULL DEFAULT 1,
    ShowAC smallint NOT NULL DEFAULT 0,
    ShowCA smallint NOT NULL DEFAULT 0,
    ShowUSL smallint NOT NULL DEFAULT 0,
    ShowLSL smallint NOT NULL DEFAULT 0,
    ShowTarget smallint NOT NULL DEFAULT 0,
    ShowControlLimits smallint NOT NULL DEFAULT 0,
    PlotLast smallint NOT NULL DEFAULT 0,
    PlotLastType smallint NOT NULL DEFAULT 0,
    PlotLastCount smallint NOT NULL DEFAULT 0,
    PlotSubGroups smallint NOT NULL DEFAULT 0,
    GroupFrom int NOT NULL DEFAULT 0,
    GroupTo int NOT NULL DEFAULT 0,
    GrandTarget float NOT NULL DEFAULT 0,
    QDataSource smallint NOT NULL DEFAULT 0,
    QResponseDays smallint NOT NULL DEFAULT 0,
    QCostSource smallint NOT NULL DEFAULT 0,
    QNest smallint NOT NULL DEFAULT 0,
    QModule smallint NOT NULL DEFAULT 0,
    ValidateSampleSize smallint NOT NULL DEFAULT 0,
    ValidateEntry smallint NOT NULL DEFAULT 0,
    Batch smallint NOT NULL DEFAULT 0,
    BatchSize int NOT NULL DEFAULT 0,
    BatchType smallint NOT NULL DEFAULT 0,
    XAxisLabel smallint NOT NULL DEFAULT 0,
    ForceSGSize smallint NOT NULL DEFAULT 0,
    AttributeRecords smallint NOT NULL DEFAULT 0,
    AttributeDateType smallint NOT NULL DEFAULT 0,
    AttributeGroup nvarchar(255) NOT NULL DEFAULT '',
    AttributeGroupAKA nvarchar(255) NOT NULL DEFAULT '',
    AttributeField nvarchar(255) NOT NULL DEFAULT '',
    AttributeFieldAKA nvarchar(255) NOT NULL DEFAULT '',
    AttributeValue nvarchar(255) NOT NULL DEFAULT '',
    Title nvarchar(255) NOT NULL DEFAULT '',
    SubTitle nvarchar(255) NOT NULL DEFAULT '',
    TitleType smallint NOT NULL DEFAULT 3,
    DataPrefix nvarchar(50) NOT NULL DEFAULT '',
    Note ntext NOT NULL DEFAULT '',
    Image nvarchar(255) NOT NULL DEFAULT '',
    SortField1 smallint NOT NULL DEFAULT 0,
    SortField2 smallint NOT NULL DEFAULT 0,
    SortField3 smallint NOT NULL DEFAULT 0,
    Version int NOT NULL DEFAULT 51,
    RefreshInterval int NOT NULL DEFAULT 1,
    PartCharLoader smallint NOT NULL DEFAULT 0,
    Upload smallint NOT NULL DEFAULT 0,
    LastEdit nvarchar(50) NOT NULL DEFAULT '',
    LastEditDate datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000'
);

-- TraceID1..5 / Trace1..5 match Sundry.TraceCount = 5.
CREATE TABLE Data (
    DataID int IDENTITY(1,1) PRIMARY KEY,
    CharID int NOT NULL DEFAULT 0,
    DateTime datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000',
    Value float NOT NULL DEFAULT 0,
    SampleSize int NOT NULL DEFAULT 0,
    SubGroupItem smallint NOT NULL DEFAULT 0,
    SubGroupLock int NOT NULL DEFAULT 0,
    ACause nvarchar(255) NULL,
    CAction nvarchar(255) NULL,
    Note nvarchar(255) NULL,
    UserID int NOT NULL DEFAULT 0,
    ActiveStatus smallint NOT NULL DEFAULT 0,
    GageInfoID int NOT NULL DEFAULT 0,
    WriteCount int NOT NULL DEFAULT 0,
    Upload smallint NOT NULL DEFAULT 0,
    DataSourceID int NOT NULL DEFAULT 0,
    TraceID1 int NULL,
    Trace1 nvarchar(60) NULL,
    TraceID2 int NULL,
    Trace2 nvarchar(60) NULL,
    TraceID3 int NULL,
    Trace3 nvarchar(60) NULL,
    TraceID4 int NULL,
    Trace4 nvarchar(60) NULL,
    TraceID5 int NULL,
    Trace5 nvarchar(60) NULL
);

CREATE TABLE CharTraces (
    CharTracesID int IDENTITY(1,1) PRIMARY KEY,
    CharID int NOT NULL DEFAULT 0,
    TraceID int NOT NULL DEFAULT 0,
    Slot int NOT NULL DEFAULT 0,
    ActiveStatus smallint NOT NULL DEFAULT 0
);

CREATE TABLE CharRegions (
    CharRegionsID int IDENTITY(1,1) PRIMARY KEY,
    CharID int NOT NULL DEFAULT 0,
    DataID1 int NOT NULL DEFAULT 0,
    DataID2 int NOT NULL DEFAULT 0,
    Date1 datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000',
    Date2 datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000',
    UCL float NOT NULL DEFAULT 0,
    LCL float NOT NULL DEFAULT 0,
    Source smallint NOT NULL DEFAULT 0
);

CREATE TABLE Trace (
    TraceID int IDENTITY(1,1) PRIMARY KEY,
    TraceName nvarchar(60) NOT NULL DEFAULT '',
    ActiveStatus smallint NOT NULL DEFAULT 0,
    IsACCA smallint NOT NULL DEFAULT 0,
    Persistent smallint NOT NULL DEFAULT 0,
    GroupID int NOT NULL DEFAULT -1,
    StoreTraceCodes smallint NOT NULL DEFAULT 0,
    UniqueValues smallint NOT NULL DEFAULT 0,
    Upload smallint NOT NULL DEFAULT 0,
    SourceID int NOT NULL DEFAULT 0,
    LastEdit nvarchar(50) NOT NULL DEFAULT '',
    LastEditDate datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000'
);

CREATE TABLE TraceCodes (
    TraceCodeID int IDENTITY(1,1) PRIMARY KEY,
    TraceID int NOT NULL DEFAULT 0,
    TraceCodeName nvarchar(60) NOT NULL DEFAULT '',
    ActiveStatus smallint NOT NULL DEFAULT 0
);

CREATE TABLE [User] (
    UserID int IDENTITY(1,1) PRIMARY KEY,
    UserName nvarchar(50) NOT NULL DEFAULT '',
    Password nvarchar(64) NOT NULL DEFAULT '',
    PrivID int NOT NULL DEFAULT 0,
    ActiveStatus smallint NOT NULL DEFAULT 0,
    AccessControl smallint NOT NULL DEFAULT 0,
    GroupID int NOT NULL DEFAULT -1,
    Running smallint NOT NULL DEFAULT 0,
    WebUser smallint NOT NULL DEFAULT 0,
    Service smallint NOT NULL DEFAULT 0,
    LastLogin datetime NULL,
    LastLogout datetime NULL,
    PasswordNeverExpires smallint NOT NULL DEFAULT 0,
    PasswordExpires datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000',
    EmailID int NOT NULL DEFAULT 0,
    Upload smallint NOT NULL DEFAULT 0,
    UploadDate datetime NULL,
    SourceID int NOT NULL DEFAULT 0,
    LastEdit nvarchar(50) NOT NULL DEFAULT '',
    LastEditDate datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000'
);

CREATE TABLE Privilege (
    PrivID int IDENTITY(1,1) PRIMARY KEY,
    PrivName nvarchar(50) NOT NULL DEFAULT '',
    Admin smallint NOT NULL DEFAULT 0,
    GroupID int NOT NULL DEFAULT 0,
    Upload smallint NOT NULL DEFAULT 0,
    UploadDate datetime NULL,
    SourceID int NOT NULL DEFAULT 0,
    LastEdit nvarchar(50) NOT NULL DEFAULT '',
    LastEditDate datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000'
);

CREATE TABLE Analysis (
    AnalysisID int IDENTITY(1,1) PRIMARY KEY,
    AnalysisName nvarchar(100) NOT NULL DEFAULT '',
    GroupID int NOT NULL DEFAULT 0,
    AutoExportExcel smallint NOT NULL DEFAULT 0,
    PathExportExcel nvarchar(255) NOT NULL DEFAULT '',
    IntervalExportExcel int NOT NULL DEFAULT 0,
    ScheduleExportExcel nvarchar(255) NOT NULL DEFAULT '',
    RefreshLastExportExcel datetime NULL,
    RefreshNextExportExcel datetime NULL,
    LastEdit nvarchar(50) NOT NULL DEFAULT '',
    LastEditDate datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000'
);

CREATE TABLE AnalysisChars (
    AnalysisCharsID int IDENTITY(1,1) PRIMARY KEY,
    AnalysisID int NOT NULL DEFAULT 0,
    CharID int NOT NULL DEFAULT 0,
    Equation nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE Workset (
    WorksetID int IDENTITY(1,1) PRIMARY KEY,
    WorksetName nvarchar(100) NOT NULL DEFAULT '',
    GroupID int NOT NULL DEFAULT 0,
    LastEdit nvarchar(50) NOT NULL DEFAULT '',
    LastEditDate datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000'
);

CREATE TABLE WorksetChars (
    WorksetCharsID int IDENTITY(1,1) PRIMARY KEY,
    WorksetID int NOT NULL DEFAULT 0,
    CharID int NOT NULL DEFAULT 0
);

CREATE TABLE ODBCImports (
    ODBCImportID int IDENTITY(1,1) PRIMARY KEY,
    ImportName nvarchar(100) NOT NULL DEFAULT '',
    AutoImport bit NOT NULL DEFAULT 0,
    ConnString nvarchar(1000) NOT NULL DEFAULT '',
    Query ntext NOT NULL DEFAULT '',
    FSWPath nvarchar(255) NOT NULL DEFAULT '',
    FSWDelete smallint NOT NULL DEFAULT 0,
    Interval int NOT NULL DEFAULT 0,
    Schedule nvarchar(255) NOT NULL DEFAULT '',
    LastImportDate datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000',
    LastRefresh datetime NULL,
    NextRefresh datetime NULL,
    IdentifierField nvarchar(64) NOT NULL DEFAULT '',
    DateField nvarchar(64) NOT NULL DEFAULT '',
    TimeField nvarchar(64) NOT NULL DEFAULT '',
    DataField1 nvarchar(64) NOT NULL DEFAULT '',
    DataField2 nvarchar(64) NOT NULL DEFAULT '',
    SampleSizeField nvarchar(64) NOT NULL DEFAULT '',
    NewGroups int NOT NULL DEFAULT 0,
    TraceCols nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE EventTrail (
    EventTrailID int IDENTITY(1,1) PRIMARY KEY,
    EventType smallint NOT NULL DEFAULT 0,
    DateTime datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000',
    Body ntext NOT NULL DEFAULT ''
);

CREATE TABLE EmailTrail (
    EmailTrailID int IDENTITY(1,1) PRIMARY KEY,
    DateTime datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000',
    DateTimeSent datetime NULL,
    EmailSent smallint NOT NULL DEFAULT 0,
    Subject nvarchar(255) NOT NULL DEFAULT '',
    EmailTo nvarchar(255) NOT NULL DEFAULT '',
    EmailFrom nvarchar(255) NOT NULL DEFAULT '',
    Body ntext NOT NULL DEFAULT ''
);

CREATE TABLE Gage (
    GageID int IDENTITY(1,1) PRIMARY KEY,
    UserGageID nvarchar(50) NOT NULL DEFAULT '',
    GageTypeDescr nvarchar(255) NOT NULL DEFAULT '',
    MfgSerialNo nvarchar(50) NOT NULL DEFAULT '',
    MfgID nvarchar(50) NOT NULL DEFAULT '',
    NextCalDate datetime NULL,
    Reminder smallint NOT NULL DEFAULT 0,
    ReminderTo nvarchar(255) NOT NULL DEFAULT '',
    ReminderInt int NOT NULL DEFAULT 0,
    ReminderUnit smallint NOT NULL DEFAULT 0,
    ReminderSentDate datetime NULL
);

CREATE TABLE Task (
    TaskID int IDENTITY(1,1) PRIMARY KEY,
    TaskName nvarchar(100) NOT NULL DEFAULT '',
    TaskType int NOT NULL DEFAULT 0,
    Path nvarchar(255) NOT NULL DEFAULT '',
    Arguments nvarchar(255) NOT NULL DEFAULT '',
    Interval int NOT NULL DEFAULT 0,
    Schedule nvarchar(255) NOT NULL DEFAULT ''
);

CREATE TABLE Source (
    SourceID int IDENTITY(1,1) PRIMARY KEY,
    SourceName nvarchar(100) NOT NULL DEFAULT ''
);

-- Written only by the unused QATemplate class.
CREATE TABLE QATableTrail (
    QATableTrailID int IDENTITY(1,1) PRIMARY KEY,
    QATableType int NOT NULL DEFAULT 0,
    DateTime datetime NOT NULL DEFAULT '1970-01-01 00:00:00.000',
    Body nvarchar(60) NOT NULL DEFAULT ''
);

INSERT INTO Sundry (DatabaseName, TraceCount, VersionSF, EventDetail, RestartService, MailFrom) VALUES ('QA', 5, 51, 0, 0, 'spc@localhost');
