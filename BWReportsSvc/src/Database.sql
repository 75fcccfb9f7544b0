-- Schema of the reporting database (SQL Server). Apply once to a new database.
CREATE TABLE ReportJobs (
    Id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Name nvarchar(255) NOT NULL,
    PeriodType int NOT NULL,
    StaticPeriodFrom datetime NULL,
    StaticPeriodTo datetime NULL,
    DynamicPeriodDuration int NULL,
    DynamicPeriodTimeUnit int NULL,
    WantedData bigint NOT NULL,
    GroupingField int NULL,
    IncludeGraphs bit NOT NULL,
    ResultEntriesLimit int NULL,
    SortingField int NULL,
    AutoGenerate bit NOT NULL,
    NextPlannedGenerationDateTime datetime NULL,
    AutoGeneratePeriodDuration int NULL,
    AutoGeneratePeriodTimeUnit int NULL,
    MaximumStoredReportsCount int NOT NULL,
    SendReportsToEmail nvarchar(1024) NULL
)
GO
CREATE TABLE Reports (
    ReportId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Status int NOT NULL,
    GenerationStarted datetime NOT NULL,
    GenerationFinished datetime NULL,
    GenerationErrorMsg nvarchar(max) NULL,
    ReportJobId int NOT NULL,
    ReportJobName nvarchar(255) NOT NULL,
    PeriodFrom datetime NOT NULL,
    PeriodTo datetime NOT NULL,
    WantedData bigint NOT NULL,
    GroupingField int NULL,
    IncludeGraphs bit NOT NULL,
    ResultEntriesLimit int NULL,
    SortingField int NULL,
    FirstDayOfWeek int NOT NULL,
    ScheduledRun bit NOT NULL,
    ReportPeriodChunkCount int NULL
)
GO
-- One row per client and interval as the traffic filter logs it. ClientIP is the IPv4 address
-- as a 32-bit integer; ClientUserId is a binary SID (first byte 1) or a user name in UTF-16.
CREATE TABLE Stats (
    PeriodStartTimeGMT datetime NOT NULL,
    PeriodDurationSeconds int NOT NULL,
    ClientIP int NULL,
    ClientUserId varbinary(256) NULL,
    ShapingRule nvarchar(255) NULL,
    QuotaRule nvarchar(255) NULL,
    TotalBytesSent bigint NOT NULL,
    TotalBytesRecvd bigint NOT NULL,
    CacheBytesRecvd bigint NOT NULL,
    QuotedBytesSent bigint NOT NULL,
    QuotedBytesRecvd bigint NOT NULL
)
GO
CREATE CLUSTERED INDEX IX_Stats ON Stats (PeriodStartTimeGMT)
GO
CREATE TABLE UserAccountNames (
    UserSid varbinary(256) NOT NULL PRIMARY KEY,
    LastKnownUserAccountName nvarchar(255) NOT NULL
)
GO
CREATE TABLE Props (
    PropName nvarchar(64) NOT NULL PRIMARY KEY,
    PropValue nvarchar(1024) NULL
)
GO
INSERT INTO Props (PropName, PropValue) VALUES ('DBSchemaVersion', '1')
GO
