-- Tables and views of the BCMain database (SQL Server). The SQL Server stand-in creates its database from this file.
CREATE TABLE tblMainLookup (
  LookupCat nvarchar(100) NOT NULL,
  LookupKey nvarchar(100) NOT NULL,
  Description nvarchar(max) NULL,
  UNIQUE (LookupCat, LookupKey)
)
GO
CREATE TABLE tblMainLogs (
  LogID int IDENTITY(1,1) PRIMARY KEY,
  LogDate datetime DEFAULT GETDATE(),
  LogBy int NULL,
  LogModuleCategory nvarchar(200) NULL,
  Details nvarchar(max) NULL,
  NotifySeverityLvl int NULL
)
GO
CREATE TABLE tblMainRandomShard (
  ShardID int IDENTITY(1,1) PRIMARY KEY,
  RandomShard nvarchar(max) NULL,
  ShardCSS nvarchar(100) DEFAULT N'',
  Target nvarchar(400) DEFAULT N''
)
GO
CREATE TABLE tblMainRedirect (
  RGUID uniqueidentifier PRIMARY KEY,
  RedirectURL nvarchar(max) NULL,
  ExpiresOn datetime NULL,
  LoginID int NULL
)
GO
CREATE TABLE tblFM2EXTModule (
  RootID nvarchar(100) NOT NULL,
  ID nvarchar(100) NOT NULL,
  URLPath nvarchar(max) NULL,
  PRIMARY KEY (RootID, ID)
)
GO
CREATE TABLE tblMainReports (
  ReportID nvarchar(100) PRIMARY KEY,
  ReportName nvarchar(200) NULL,
  Description nvarchar(400) NULL,
  Target nvarchar(400) DEFAULT N'',
  DisplayCategory nvarchar(100) NULL,
  ReportSrc nvarchar(max) NULL,
  PrintTemplateID nvarchar(100) DEFAULT N'',
  PrintPaperID int DEFAULT 7,
  PrintLandscape bit DEFAULT 0,
  PrintScale float DEFAULT 100,
  ParamData nvarchar(max) NULL,
  DispOrder int DEFAULT 0,
  NameCSS nvarchar(100) DEFAULT N'',
  DescCSS nvarchar(100) DEFAULT N'',
  PopupParams nvarchar(200) DEFAULT N'',
  ReportType nvarchar(50) DEFAULT N''
)
GO
CREATE TABLE tblMainReportCategories (
  Category nvarchar(100) PRIMARY KEY,
  CategoryName nvarchar(200) NULL,
  CategoryCSS nvarchar(100) DEFAULT N'',
  CategoryOrder int DEFAULT 0
)
GO
CREATE TABLE tblMainReportGroupings (
  ReportGroup nvarchar(100) NOT NULL,
  ReportID nvarchar(100) NOT NULL
)
GO
CREATE TABLE tblMainReportPageTmpl (
  PageTemplateID nvarchar(100) PRIMARY KEY,
  Description nvarchar(400) NULL,
  IncludeHTML nvarchar(max) NULL,
  IncludeCSS nvarchar(max) NULL
)
GO
CREATE TABLE tblMainReportPageTmpls (
  ReportID nvarchar(100) NOT NULL,
  PageTemplateID nvarchar(100) NOT NULL
)
GO
CREATE TABLE tblMainTempStore (
  KeyValue nvarchar(200) PRIMARY KEY,
  DataValue nvarchar(max) NULL,
  CreatedBy int NULL,
  CreatedDate datetime DEFAULT GETDATE(),
  ExpiryDate datetime NULL
)
GO
CREATE TABLE tblPrintTemplates (
  TemplateID nvarchar(100) PRIMARY KEY,
  TemplateName nvarchar(200) NULL,
  TemplateCode nvarchar(max) NULL
)
GO
CREATE TABLE tblPrintPapers (
  PaperID int PRIMARY KEY,
  PaperName nvarchar(100) NULL
)
GO
CREATE TABLE tblPrintQueue (
  PrintJobID int IDENTITY(1,1) PRIMARY KEY,
  SessionID nvarchar(100) NULL,
  InputURL nvarchar(max) NULL,
  InputHTMLText nvarchar(max) NULL,
  IncludePageHTML nvarchar(max) NULL,
  IncludeCSS nvarchar(max) NULL,
  PaperID int NULL,
  Landscape bit DEFAULT 0,
  PrintScale float NULL,
  TemplateID nvarchar(100) NULL,
  ImpKey nvarchar(100) NULL,
  ImpReqPage nvarchar(400) NULL,
  OutputFile nvarchar(400) NULL,
  CreatedDate datetime DEFAULT GETDATE(),
  ProcessedDate datetime NULL
)
GO
CREATE TABLE tblCRJobQueue (
  CRJobID int IDENTITY(1,1) PRIMARY KEY,
  ReportURL nvarchar(max) NULL,
  SessionID nvarchar(100) NULL,
  OutputFile nvarchar(400) NULL,
  CreatedDate datetime DEFAULT GETDATE(),
  ProcessedDate datetime NULL
)
GO
CREATE TABLE tblMainShortcuts (
  ShortcutID int IDENTITY(1,1) PRIMARY KEY,
  ShortcutTitle nvarchar(200) NULL,
  Category nvarchar(100) DEFAULT N'',
  Description nvarchar(400) DEFAULT N'',
  ShortcutAction nvarchar(50) DEFAULT N'',
  URL nvarchar(max) NULL,
  PopupParams nvarchar(200) DEFAULT N'',
  TagData nvarchar(400) DEFAULT N'',
  TitleCSS nvarchar(100) DEFAULT N'',
  CategoryCSS nvarchar(100) DEFAULT N'',
  DescriptionCSS nvarchar(100) DEFAULT N'',
  Target nvarchar(400) DEFAULT N''
)
GO
CREATE TABLE tblMainShortcutGroupings (
  ShortcutGroup nvarchar(100) NOT NULL,
  ShortcutID int NOT NULL
)
GO
CREATE TABLE TblMainExport (
  ExportID int IDENTITY(1,1) PRIMARY KEY,
  Description nvarchar(200) NULL,
  SQLQuery nvarchar(max) NULL,
  Target nvarchar(400) DEFAULT N''
)
GO
CREATE TABLE tblMainExportSetup (
  ExportID nvarchar(100) PRIMARY KEY,
  Module nvarchar(100) NULL,
  ExportDescription nvarchar(400) NULL,
  ExportFormat nvarchar(20) DEFAULT N'',
  ExportFileName nvarchar(400) DEFAULT N'',
  Export_TblViewFn nvarchar(128) NULL,
  Export_OrderBy nvarchar(400) DEFAULT N'',
  Export_IncludeHeaderColNames bit DEFAULT 1,
  ExportedOn datetime NULL,
  LoginID int NULL
)
GO
CREATE TABLE tblMainImportSetup (
  ImportID nvarchar(100) PRIMARY KEY,
  Module nvarchar(100) NULL,
  ImportDescription nvarchar(400) NULL,
  TableColDescription nvarchar(max) NULL,
  ImportToTmpTable nvarchar(128) DEFAULT N'',
  SheetIdentifier nvarchar(400) DEFAULT N'',
  PostImportEXEC_SP nvarchar(200) DEFAULT N'',
  MultiUpload int DEFAULT 0,
  ImportStatus nvarchar(50) DEFAULT N'',
  StartTime datetime NULL,
  EndTime datetime NULL,
  ResultMsg nvarchar(max) DEFAULT N'',
  ImportFileName nvarchar(400) DEFAULT N'',
  ImportParam1 nvarchar(400) DEFAULT N'',
  ImportParam2 nvarchar(400) DEFAULT N'',
  ImportParam3 nvarchar(400) DEFAULT N'',
  TmpTblImportID nvarchar(max) DEFAULT N'',
  LoginID int NULL
)
GO
CREATE TABLE tblMainImportHistory (
  ImportRunID int IDENTITY(1,1) PRIMARY KEY,
  ImportID nvarchar(100) NULL,
  ImportDescription nvarchar(400) NULL,
  ImportToTmpTable nvarchar(128) NULL,
  PostImportEXEC_SP nvarchar(200) DEFAULT N'',
  TmpTblImportID nvarchar(max) DEFAULT N'',
  ImportFileName nvarchar(400) DEFAULT N'',
  ImportParam1 nvarchar(400) DEFAULT N'',
  ImportParam2 nvarchar(400) DEFAULT N'',
  ImportParam3 nvarchar(400) DEFAULT N'',
  ImportStatus nvarchar(50) DEFAULT N'',
  StartTime datetime NULL,
  EndTime datetime NULL,
  ResultMsg nvarchar(max) DEFAULT N'',
  LoginID int NULL
)
GO
CREATE TABLE tblMainSlickGridConfig (
  Module nvarchar(200) PRIMARY KEY,
  RowHeight int NULL,
  HeaderRowHeight int NULL,
  AddSelColumn bit NULL,
  AutoEdit bit NULL,
  ForceFitColumns bit NULL,
  ReqTimeoutMS int NULL,
  GetDataURL nvarchar(400) DEFAULT N'',
  AddRowURL nvarchar(400) DEFAULT N'',
  DelRowURL nvarchar(400) DEFAULT N'',
  UpdRowURL nvarchar(400) DEFAULT N'',
  UpdRowFldURL nvarchar(400) DEFAULT N'',
  CustomURL nvarchar(400) DEFAULT N'',
  ExportURL nvarchar(400) DEFAULT N''
)
GO
CREATE TABLE tblMainSlickGridCols (
  ColKey int IDENTITY(1,1) PRIMARY KEY,
  Module nvarchar(200) NOT NULL,
  DispOrder int DEFAULT 0,
  DBColName nvarchar(400) NOT NULL,
  DBColType nvarchar(50) DEFAULT N'',
  UIColName nvarchar(200) DEFAULT N'',
  UIColWidth float DEFAULT 100,
  UIColMinWidth int DEFAULT 0,
  UIColMaxWidth int DEFAULT 0,
  UIFormatter nvarchar(200) DEFAULT N'',
  UIEditor nvarchar(200) DEFAULT N'',
  UIOthParams nvarchar(max) DEFAULT N'',
  ReadOnly bit DEFAULT 0,
  Disabled bit DEFAULT 0
)
GO
CREATE TABLE tblMainTableCols (
  ColKey int IDENTITY(1,1) PRIMARY KEY,
  Module nvarchar(200) NOT NULL,
  DispOrder int DEFAULT 0,
  DBColName nvarchar(400) NOT NULL,
  DBColType nvarchar(50) DEFAULT N'',
  UIColName nvarchar(200) DEFAULT N'',
  UIColWidth int DEFAULT 100,
  UIEditControl nvarchar(20) DEFAULT N'',
  UIEditControlData nvarchar(max) DEFAULT N'',
  UIEditControlData2 nvarchar(max) DEFAULT N'',
  UIEditControlData3 nvarchar(max) DEFAULT N'',
  UIEditControlData4 nvarchar(max) DEFAULT N'',
  OtherData1 nvarchar(200) DEFAULT N'',
  ReadOnly bit DEFAULT 0,
  Disabled bit DEFAULT 0
)
GO
CREATE TABLE tblMainTabs (
  TabKey int IDENTITY(1,1) PRIMARY KEY,
  ModuleKey nvarchar(200) NOT NULL,
  DispOrder int DEFAULT 0,
  TabTitle nvarchar(200) NULL,
  TabURL nvarchar(max) NULL,
  Disabled bit DEFAULT 0
)
GO
CREATE TABLE tblMainWidgets (
  WidgetID nvarchar(100) PRIMARY KEY,
  Module nvarchar(100) DEFAULT N'',
  Category nvarchar(100) DEFAULT N'',
  DispOrder int DEFAULT 0,
  WidgetType nvarchar(50) DEFAULT N'',
  WidgetHTML nvarchar(max) DEFAULT N''
)
GO
CREATE TABLE tblSvcEventsOnDemand2 (
  RequestID uniqueidentifier PRIMARY KEY,
  RequestorLoginID int NULL,
  RunKey nvarchar(400) NULL,
  RunSQL nvarchar(max) NULL,
  RunStatus nvarchar(50) DEFAULT N'Queued',
  CreatedDate datetime DEFAULT GETDATE(),
  RunDate datetime NULL,
  RunDateEnd datetime NULL,
  RetVal int NULL,
  RetMsg nvarchar(max) NULL
)
GO
CREATE TABLE tblSecLogins (
  LoginID int IDENTITY(1,1) PRIMARY KEY,
  LoginName nvarchar(100) UNIQUE,
  DispName nvarchar(200) NULL,
  FirstName nvarchar(100) NULL,
  LastName nvarchar(100) NULL,
  Disabled bit DEFAULT 0
)
GO
CREATE TABLE tblSecSessions (
  SessionRowID int IDENTITY(1,1) PRIMARY KEY,
  LoginID int NULL,
  SessionID nvarchar(100) NULL,
  LogInDate datetime DEFAULT GETDATE(),
  LogOutDate datetime NULL
)
GO
CREATE TABLE tblSecGroups (
  GroupID int IDENTITY(1,1) PRIMARY KEY,
  GroupName nvarchar(100) UNIQUE
)
GO
CREATE TABLE tblSecGroupMembers (
  GroupID int NOT NULL,
  LoginID int NOT NULL
)
GO
CREATE TABLE tblSecPageAccess (
  PagePath nvarchar(400) NOT NULL,
  GroupID int NOT NULL
)
GO
CREATE TABLE tblSecObjectAccess (
  ObjType nvarchar(100) NOT NULL,
  ObjKey nvarchar(200) NOT NULL,
  GroupID int NOT NULL
)
GO
CREATE TABLE tblSecImpersonationKeys (
  ImpKey nvarchar(100) PRIMARY KEY,
  LoginID int NULL,
  ExpiresOn datetime NULL
)
GO
CREATE TABLE tblSecWebParts (
  WebPartID nvarchar(100) PRIMARY KEY,
  HandlerURL nvarchar(max) NULL,
  AllowedExternalDomains nvarchar(400) DEFAULT N'',
  ReqSecretKey nvarchar(200) DEFAULT N'',
  CacheDurationS int DEFAULT 0,
  CacheOnParams nvarchar(400) DEFAULT N'',
  LogType nvarchar(50) DEFAULT N'',
  UsageRemarks nvarchar(max) DEFAULT N''
)
GO
CREATE TABLE tblCtcLookup (
  LookupCat nvarchar(100) NOT NULL,
  LookupKey nvarchar(100) NOT NULL,
  Description nvarchar(max) NULL,
  UNIQUE (LookupCat, LookupKey)
)
GO
CREATE TABLE tblCtcPersons (
  PersonID int IDENTITY(1,1) PRIMARY KEY,
  LoginID int NULL,
  FirstName nvarchar(100) NULL,
  LastName nvarchar(100) NULL
)
GO
CREATE TABLE tblCtcRoles (
  RoleID int IDENTITY(1,1) PRIMARY KEY,
  PersonID int NULL,
  RoleName nvarchar(100) DEFAULT N'',
  Organisation nvarchar(200) NULL
)
GO
CREATE TABLE tblCtcRoleTags (
  RoleID int NOT NULL,
  TagName nvarchar(200) NOT NULL
)
GO
CREATE TABLE tblCtcContact (
  ContactID int IDENTITY(1,1) PRIMARY KEY,
  RoleID int NULL,
  ContactType nvarchar(20) DEFAULT N'E',
  Subject nvarchar(400) NULL,
  TargetDate datetime NULL,
  EndDate datetime NULL,
  OStatus nvarchar(10) DEFAULT N'P',
  CreatedDate datetime DEFAULT GETDATE()
)
GO
CREATE TABLE tblKBNuggetTemplates (
  TemplateID int IDENTITY(1,1) PRIMARY KEY,
  Title nvarchar(400) NULL,
  Content nvarchar(max) NULL
)
GO
CREATE TABLE tblKBNuggets (
  NuggetID int IDENTITY(1,1) PRIMARY KEY,
  TemplateID int NULL,
  Title nvarchar(400) NULL,
  Content nvarchar(max) NULL,
  CreatedBy int NULL,
  CreatedDate datetime DEFAULT GETDATE()
)
GO
CREATE TABLE tblPJTProjects (
  ProjectID int IDENTITY(1,1) PRIMARY KEY,
  ProjectName nvarchar(200) NULL,
  Sts nvarchar(50) NULL
)
GO
CREATE TABLE tblPJTProjectStages (
  ItemKey nvarchar(50) PRIMARY KEY,
  Description nvarchar(200) NULL,
  DispOrder int DEFAULT 0
)
GO
CREATE TABLE tblPJTProjectMembers (
  ProjectID int NOT NULL,
  RoleID int NOT NULL,
  MemberType nvarchar(50) DEFAULT N''
)
GO
CREATE TABLE tblPJTProjectSecurity (
  ProjectID nvarchar(100) NOT NULL,
  TagName nvarchar(200) NOT NULL
)
GO
CREATE VIEW vwPJTSales_Projects AS SELECT ProjectID, ProjectName, Sts FROM tblPJTProjects
GO
