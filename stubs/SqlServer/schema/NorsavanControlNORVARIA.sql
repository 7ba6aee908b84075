-- Stand-in for Microsoft SQL Server: tables of the control database NorsavanControlNORVARIA (SQLite DDL).
-- Sign requests of contracts and invoice minutes (the jobs confirm each document against them), and
-- the published signed invoices (InsertNorvariaPulic[_v22]).
CREATE TABLE IF NOT EXISTS ECtr_Request_Sign (
  ID integer PRIMARY KEY AUTOINCREMENT, InvCode nvarchar(50) COLLATE NOCASE, SectionID nvarchar(100) COLLATE NOCASE,
  Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));
CREATE TABLE IF NOT EXISTS EMin_Request_Sign (
  ID integer PRIMARY KEY AUTOINCREMENT, PrivateCode nvarchar(50) COLLATE NOCASE, SectionID nvarchar(100) COLLATE NOCASE,
  Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));
-- InvcContent has no declared type: the zip bytes, or the Base64 text of the _v22 procedure.
CREATE TABLE IF NOT EXISTS Norvaria_PublicInvoice (
  CmpnID nvarchar(20) COLLATE NOCASE, SampleID nvarchar(20) COLLATE NOCASE, InvcCode nvarchar(20), InvcSign nvarchar(20), InvcDate datetime,
  CustomerID nvarchar(20), CmpnKey nvarchar(50), CsName nvarchar(400), LinkHtml nvarchar(250), PrivateCode nvarchar(50) COLLATE NOCASE,
  ReferenceID nvarchar(120), InvcHtml ntext, InvcXml ntext, InvcXslt ntext, InvcContent,
  Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')), PRIMARY KEY (CmpnID, SampleID, InvcCode));
