-- auditDB schema: one table per record class of auditDAO.Records (SQL Server dialect that SQLite also runs)

CREATE TABLE [SystemInfos] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Kind] nvarchar(4000) NULL,
    [Version] nvarchar(4000) NULL,
    [ChangedAt] datetime NULL
);
CREATE TABLE [Users] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [WinLogin] nvarchar(4000) NULL,
    [Name] nvarchar(4000) NULL,
    [Roles] nvarchar(4000) NULL,
    [Active] bit NULL,
    [Passwort] nvarchar(4000) NULL
);
CREATE TABLE [Usergroups] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(4000) NULL
);
CREATE TABLE [UsergroupUsers] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [UsergroupID] uniqueidentifier NULL,
    [UserID] uniqueidentifier NULL
);
CREATE TABLE [UserAbsences] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [UserID] uniqueidentifier NULL,
    [AbsenceReasonID] uniqueidentifier NULL,
    [DateFrom] datetime NULL,
    [DateTo] datetime NULL
);
CREATE TABLE [AbsenceReasons] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(4000) NULL
);
CREATE TABLE [Vendortemplates] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(4000) NULL
);
CREATE TABLE [VendortemplateUsers] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [VendortemplateID] uniqueidentifier NULL,
    [UserID] uniqueidentifier NULL
);
CREATE TABLE [Templates] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(4000) NULL,
    [Version] nvarchar(4000) NULL,
    [InstalledAt] datetime NULL
);
CREATE TABLE [Assessments] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(4000) NULL,
    [TemplateID] uniqueidentifier NULL,
    [SubjectID] uniqueidentifier NULL,
    [Status] int NULL,
    [StatisticTotal] int NULL,
    [StatisticDone] int NULL,
    [CreatedAt] datetime NULL
);
CREATE TABLE [AssessmentUsers] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [AssessmentID] uniqueidentifier NULL,
    [UserID] uniqueidentifier NULL,
    [UsergroupID] uniqueidentifier NULL,
    [StatisticTotal] int NULL,
    [StatisticDone] int NULL
);
CREATE TABLE [Subjects] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(4000) NULL,
    [Description] nvarchar(4000) NULL
);
CREATE TABLE [Appointments] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Title] nvarchar(4000) NULL,
    [StartAt] datetime NULL,
    [EndAt] datetime NULL,
    [AppointmentLabelID] uniqueidentifier NULL,
    [UserID] uniqueidentifier NULL
);
CREATE TABLE [AppointmentLabels] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(4000) NULL,
    [Color] int NULL
);
CREATE TABLE [TimeEntries] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [UserID] uniqueidentifier NULL,
    [AssessmentID] uniqueidentifier NULL,
    [EntryDate] datetime NULL,
    [Duration] float NULL,
    [Remark] nvarchar(4000) NULL
);
CREATE TABLE [Datasets] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [ParentId] uniqueidentifier NULL,
    [SetKind] nvarchar(4000) NULL,
    [Name] nvarchar(4000) NULL,
    [Filename] nvarchar(4000) NULL,
    [ChangedAt] datetime NULL
);
CREATE TABLE [Archives] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [AssessmentID] uniqueidentifier NULL,
    [Name] nvarchar(4000) NULL,
    [Filename] nvarchar(4000) NULL,
    [ArchivedAt] datetime NULL
);
CREATE TABLE [ExternalReferences] (
    [ID] uniqueidentifier NOT NULL PRIMARY KEY,
    [Name] nvarchar(4000) NULL,
    [Url] nvarchar(4000) NULL,
    [AccessKey] nvarchar(4000) NULL
);
