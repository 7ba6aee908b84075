-- Stand-in for Microsoft SQL Server: tables of the configuration database norsavanConfigure (SQLite DDL).
-- The T-VAN settings of each company. BaseDbCn is the NORSAVAN-encrypted connection string of the
-- company's T-VAN database (on this same stand-in; any database name not known here gets schema/TVAN.sql).
CREATE TABLE IF NOT EXISTS norsavanCompanyInfo (
  CmpnID nvarchar(20) COLLATE NOCASE PRIMARY KEY, TaxCode nvarchar(20) DEFAULT '', vname nvarchar(400) DEFAULT '',
  TvanCode nvarchar(10) DEFAULT 'W.VAN', GvanSiteID nvarchar(50) DEFAULT '', GvanTaxCode nvarchar(20) DEFAULT '', TvanTaxCode nvarchar(20) DEFAULT '',
  BaseDbCn nvarchar(1000) DEFAULT '', BaseLink nvarchar(250) DEFAULT '', BaseLinkPortList nvarchar(100) DEFAULT '',
  MTT_BaseLink nvarchar(250) DEFAULT '', MTT_PortList nvarchar(100) DEFAULT '', ParentSite nvarchar(20) DEFAULT '');
