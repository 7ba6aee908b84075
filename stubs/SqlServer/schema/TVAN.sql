-- Stand-in for Microsoft SQL Server: tables of a company's T-VAN database (SQLite DDL); every database
-- name other than the three known ones gets these. Messages posted to the T-VAN (V.VAN route), the
-- processing results the T-VAN records for them, and the 01/ĐKTĐ-HĐĐT registrations that the web
-- stand-in's WSDL calls read and write (their certificates are the ones Get_UsingCKS lists).
CREATE TABLE IF NOT EXISTS TVAN_PostRequest (
  ID integer PRIMARY KEY AUTOINCREMENT, MLTDiep nvarchar(10), Oid nvarchar(100), valuExc int, PBan nvarchar(10), MNGui nvarchar(50), MNNhan nvarchar(50),
  MTDiep nvarchar(50) COLLATE NOCASE, MTDTChieu nvarchar(50), MTDiepGoc nvarchar(50), MST nvarchar(20), SLuong int, xmlTDiepBase64 ntext,
  TNNT nvarchar(500), SessionID nvarchar(50), Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));
CREATE TABLE IF NOT EXISTS TVAN_ProcessDetails (
  MTDiep nvarchar(50) COLLATE NOCASE, DGiai ntext DEFAULT '', Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));
CREATE TABLE IF NOT EXISTS TVAN_Declaration (
  OID nvarchar(50) COLLATE NOCASE PRIMARY KEY, PBan nvarchar(10) DEFAULT '2.0.0', HThuc nvarchar(2) DEFAULT '1', TNNT nvarchar(400) DEFAULT '',
  MST nvarchar(20) DEFAULT '', CQTQLy nvarchar(200) DEFAULT '', MCQTQLy nvarchar(10) DEFAULT '', NLHe nvarchar(100) DEFAULT '',
  DCLHe nvarchar(400) DEFAULT '', DCTDTu nvarchar(100) DEFAULT '', DTLHe nvarchar(20) DEFAULT '', DDanh nvarchar(100) DEFAULT '',
  NLap datetime DEFAULT '1900-01-01 00:00:00.000', HTHDon nvarchar(10) DEFAULT 'CMa', CMaTuMayTT bit DEFAULT 0, HTGDLHDDT nvarchar(100) DEFAULT '',
  PThuc nvarchar(10) DEFAULT 'CDDu', LHDSDung nvarchar(100) DEFAULT 'HDGTGT', Guid nvarchar(50) DEFAULT '', OID_Process nvarchar(50) DEFAULT '');
CREATE TABLE IF NOT EXISTS TVAN_Declaration_TokenInfo (
  OID nvarchar(50) COLLATE NOCASE, TTChuc nvarchar(400) DEFAULT '', Seri nvarchar(100) DEFAULT '',
  TNgay datetime DEFAULT '1900-01-01 00:00:00.000', DNgay datetime DEFAULT '1900-01-01 00:00:00.000', HThuc nvarchar(2) DEFAULT '1');
CREATE TABLE IF NOT EXISTS TVAN_PublicInfo (
  Oid nvarchar(50) COLLATE NOCASE PRIMARY KEY, MST nvarchar(20), xmlTDiepBase64 ntext, TNNT nvarchar(500),
  Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));
