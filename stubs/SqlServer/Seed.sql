-- Start-command seed for the SQL Server stand-in (tests use their own data): an administrator, settings for this machine, demo rows.
INSERT INTO tblSecLogins (LoginName, DispName, FirstName, LastName) VALUES (N'admin', N'Administrator', N'Admin', N'');
GO
INSERT INTO tblSecGroups (GroupName) VALUES (N'Security Admin');
GO
INSERT INTO tblSecGroupMembers (GroupID, LoginID) SELECT G.GroupID, L.LoginID FROM tblSecGroups G, tblSecLogins L WHERE G.GroupName=N'Security Admin' AND L.LoginName=N'admin';
GO
INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'PrintConfig', N'TmpDir', N'/tmp/SyveVex/Print');
INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'PrintConfig', N'PrintHostIP', N'127.0.0.1');
INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'PrintConfig', N'PrintHostPort', N'10241');
INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'ExtAppConfig', N'ExtAppHostIP', N'127.0.0.1');
INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'ExtAppConfig', N'ExtAppHostPort', N'10239');
INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'BCMain', N'DebugLvl', N'0');
INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'Services', N'EventService.exe', N'SyveVexEvent');
INSERT INTO tblMainLookup (LookupCat, LookupKey, Description) VALUES (N'Services', N'SyveVexEventPort', N'10240');
GO
INSERT INTO tblMainRedirect (RGUID, RedirectURL) VALUES (N'D3E0C2A4-5B1F-4C8E-9A7D-2F6B8E1C0A11', N'AnnoucePanel.aspx');
GO
INSERT INTO tblFM2EXTModule (RootID, ID, URLPath) VALUES (N'DEMO', N'1', N'AnnoucePanel.aspx');
GO
INSERT INTO tblMainRandomShard (RandomShard) VALUES (N'Well begun is half done.');
GO
-- The demo import's temp table, in the layout of ImportSample's admin template (tblMainImportSetup.ImportToTmpTable names it).
CREATE TABLE tblMainImportDemoTmp (
  RowNo int IDENTITY(1,1) PRIMARY KEY,
  ImportID int NULL,
  SheetName nvarchar(200) NULL,
  ProcessDate datetime NULL,
  ImportRemarks nvarchar(max) DEFAULT N'',
  ItemCode nvarchar(max) NULL,
  ItemName nvarchar(max) NULL,
  Qty nvarchar(max) NULL
)
GO
INSERT INTO tblMainImportSetup (ImportID, Module, ImportDescription, TableColDescription, ImportToTmpTable, SheetIdentifier, MultiUpload) VALUES (N'DemoItems', N'Demo', N'Demo items (tab-delimited ItemCode, ItemName, Qty; file name with "Items")', N'ItemCode|ItemName|Qty', N'tblMainImportDemoTmp', N'%Items%', 1);
GO
INSERT INTO tblPrintPapers (PaperID, PaperName) VALUES (1, N'Letter');
INSERT INTO tblPrintPapers (PaperID, PaperName) VALUES (9, N'A4');
INSERT INTO tblPrintTemplates (TemplateID, TemplateName, TemplateCode) VALUES (N'Plain', N'Plain page', N'');
INSERT INTO tblMainReportCategories (Category, CategoryName, CategoryOrder) VALUES (N'Demo', N'Demo reports', 1);
INSERT INTO tblMainReports (ReportID, ReportName, Description, DisplayCategory, DispOrder, ReportType, ReportSrc) VALUES (N'LoginList', N'Login list', N'Logins from an ID on (Crystal: Reports/ReportCrystal.aspx?RID=LoginList&FromID=1&AsOf=getdate&AsOf_DT=dt)', N'Demo', 1, N'Crystal', N'LoginList.rpt');
INSERT INTO tblMainReports (ReportID, ReportName, Description, DisplayCategory, DispOrder, PrintTemplateID, ReportType, ReportSrc) VALUES (N'Logins', N'Logins', N'Every login (a template for Reports/TestReport.aspx)', N'Demo', 2, N'Plain', N'', N'<h2>Logins</h2><!--<Init><Query|L>SELECT LoginID, LoginName FROM tblSecLogins ORDER BY LoginID</Query></Init>--><table><!--<Repeater|{{L}}>--><tr><td>{{L.LoginID}}</td><td>{{L.LoginName}}</td></tr><!--</Repeater>--></table>');
GO
