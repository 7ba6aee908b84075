-- Stand-in for Microsoft SQL Server: tables of the invoice database NorsavanNORVARIA (SQLite DDL,
-- SQL Server type names; dates are kept as 'yyyy-MM-dd HH:mm:ss.fff' text). Only the columns the
-- program and the procedures of procs/ read or write. Run on every start (IF NOT EXISTS).

-- Seller companies (getInforVAT, NORVARIA_Sign's sign limits, W_Listening_InitSelectToken, TNCN, TB04).
CREATE TABLE IF NOT EXISTS NorvaRia_CompanyInfo (
  MerchantID nvarchar(20) COLLATE NOCASE PRIMARY KEY, TaxNumber nvarchar(20) DEFAULT '', MerchantName nvarchar(400) DEFAULT '',
  MerchantNameBrif nvarchar(200) DEFAULT '', FullAddress nvarchar(400) DEFAULT '', Tel nvarchar(20) DEFAULT '', Fax nvarchar(20) DEFAULT '',
  Email nvarchar(50) DEFAULT '', WebSite nvarchar(100) DEFAULT '', BankNumber nvarchar(30) DEFAULT '', BankAddress nvarchar(400) DEFAULT '',
  PersonOfMerchant nvarchar(100) DEFAULT '', PositionName nvarchar(100) DEFAULT '', PublicAddress nvarchar(250) DEFAULT '',
  DDanh nvarchar(100) DEFAULT '', CmpnKey nvarchar(50) DEFAULT '',
  SignExp int DEFAULT 60, AllowSignBefore bit DEFAULT 0, AllowSignSpecial bit DEFAULT 0,
  ServerMail nvarchar(100) DEFAULT '', PortEmail nvarchar(10) DEFAULT '', IsSSLEmail bit DEFAULT 0, UserEmail nvarchar(100) DEFAULT '',
  PassEmail nvarchar(100) DEFAULT '', UserSMTP nvarchar(100) DEFAULT '', MailSenderName nvarchar(200) DEFAULT '',
  MailCC nvarchar(200) DEFAULT '', MailBCC nvarchar(200) DEFAULT '',
  UploadAddress nvarchar(250) DEFAULT '', UserUpload nvarchar(100) DEFAULT '', PassUpload nvarchar(100) DEFAULT '',
  ProviderCode nvarchar(50) DEFAULT '', ProviderTaxcode nvarchar(20) DEFAULT '');

-- Invoice samples (templates) of a company; CurrentNo is the last number given by CreateUp_NorvaRiaNumber_SignV2.
CREATE TABLE IF NOT EXISTS NorvaRia_Samples_ByCompanyinfo (
  SampleID nvarchar(20) COLLATE NOCASE PRIMARY KEY, CmpnID nvarchar(20) COLLATE NOCASE DEFAULT '', SampleName nvarchar(20) DEFAULT '1',
  govSampleSign nvarchar(20) DEFAULT '', govInvcSign nvarchar(20) DEFAULT '',
  IsTT78 bit DEFAULT 0, IsUseBTH bit DEFAULT 0, IsGetCodeAfter bit DEFAULT 0, IsGetDateAtSignature bit DEFAULT 0, IsSignDateAsInvDate bit DEFAULT 0,
  IsSignServer bit DEFAULT 0, IsMailServer bit DEFAULT 0, IsPriceBeforVAT bit DEFAULT 0, IsCustomSendMail bit DEFAULT 0,
  IsUsingNewXmlTemplate bit DEFAULT 0, ShowFullDetail bit DEFAULT 0, ShowNoneDetail bit DEFAULT 0, TypeToken nvarchar(20) DEFAULT 'default',
  SystemTest_Frm datetime DEFAULT '1900-01-01 00:00:00.000', SystemTest_End datetime DEFAULT '1900-01-01 00:00:00.000',
  InvcXslt ntext DEFAULT '', XsltFile nvarchar(250) DEFAULT '', LogoBase64 ntext DEFAULT '', BackgroundBase64 ntext DEFAULT '',
  CurrentNo int DEFAULT 0);

-- Other XSLT versions of a sample, picked by the XML tags listed in IdentXmlNode (GetDownloadINV_Init).
CREATE TABLE IF NOT EXISTS NorvaRia_Sample_OtherXslt (
  SampleID nvarchar(20) COLLATE NOCASE, IdentXmlNode nvarchar(400) DEFAULT '', InvcXslt ntext DEFAULT '');

-- Invoice headers (getInforVAT table 0 with the sample's and company's columns).
CREATE TABLE IF NOT EXISTS Norvaria_Invoices (
  ID integer PRIMARY KEY AUTOINCREMENT, OID nvarchar(50) COLLATE NOCASE UNIQUE, CmpnID nvarchar(20) COLLATE NOCASE DEFAULT '',
  SampleID nvarchar(20) COLLATE NOCASE DEFAULT '', InvcCode nvarchar(20) DEFAULT '0000000', InvcSign nvarchar(20) DEFAULT '',
  InvcDate datetime DEFAULT '1900-01-01 00:00:00.000',
  Invc_signed bit DEFAULT 0, Invc_signedDate datetime, Invc_IsDelete bit DEFAULT 0, Invc_CancelDate datetime, Invc_Cancel bit DEFAULT 0,
  Invc_Convert bit DEFAULT 0, Invc_ConvertDate datetime, Invc_ChangeInvc bit DEFAULT 0, Invc_DCInvc int DEFAULT 0, IsMail bit DEFAULT 0,
  MTDiep nvarchar(50) DEFAULT '', MCCQT nvarchar(50) DEFAULT '', PrivateCode nvarchar(50) DEFAULT '',
  ReferenceID nvarchar(120) DEFAULT '', ReferenceDate datetime DEFAULT '1900-01-01 00:00:00.000', CustomerID nvarchar(20) DEFAULT '',
  PaymObjcCs nvarchar(50) DEFAULT '', PaymObjcCsName nvarchar(100) DEFAULT '', PaymObjcName nvarchar(400) DEFAULT '',
  PaymTaxInfo nvarchar(20) DEFAULT '', PaymCardInfo nvarchar(400) DEFAULT '', PaymObjcTel nvarchar(20) DEFAULT '',
  PaymObjcEmail nvarchar(200) DEFAULT '', PaymCardNumber nvarchar(400) DEFAULT '', PaymCard nvarchar(400) DEFAULT '',
  PaymentMethod nvarchar(100) DEFAULT '', PaymObjcATypeID nvarchar(20) DEFAULT '', RegionCus nvarchar(100) DEFAULT '',
  PrdcAmnt decimal(18,4) DEFAULT 0, VAT_Rate nvarchar(10) DEFAULT '', VAT_Amnt decimal(18,4) DEFAULT 0, VAT_None nvarchar(20) DEFAULT '',
  Sum_Amnt decimal(18,4) DEFAULT 0, DscnAmnt decimal(18,4) DEFAULT 0, Service_Amnt decimal(18,4) DEFAULT 0, Service_Percent decimal(18,4) DEFAULT 0,
  ExciseTax_Rate decimal(18,4) DEFAULT 0, ExciseTax_Amnt decimal(18,4) DEFAULT 0, SubTtQt decimal(18,4) DEFAULT 0,
  DscnAmntVAT152022 decimal(18,4) DEFAULT 0, IsDiscoutVAT152022 bit DEFAULT 0, IsDiscoutVAT406 bit DEFAULT 0,
  MoneyType nvarchar(10) DEFAULT '', MoneyTypeNote nvarchar(100) DEFAULT '', MoneyRate decimal(18,4) DEFAULT 1, MoneyUnit nvarchar(50) DEFAULT '',
  MoneySubUnitName nvarchar(50) DEFAULT '', MoneySubUnitRate int DEFAULT 0, Course nvarchar(100) DEFAULT '', CourseType nvarchar(50) DEFAULT '',
  IsNotDataSystem bit DEFAULT 0, Staff_Seller nvarchar(100) DEFAULT '', Staff_Shipper nvarchar(100) DEFAULT '',
  Address_Shipping nvarchar(400) DEFAULT '', buyerReceivingAddress nvarchar(400) DEFAULT '', OtherField1 nvarchar(400) DEFAULT '',
  Descrip nvarchar(400) DEFAULT '', InvNote nvarchar(400) DEFAULT '', SourceFile nvarchar(200) DEFAULT '',
  IsItemDC bit DEFAULT 0, IsCustomer bit DEFAULT 0, IsRefundInv bit DEFAULT 0, IsMultiTax bit DEFAULT 0, IsPTQ bit DEFAULT 0, IsTeleSale bit DEFAULT 0,
  MaMTT nvarchar(20) DEFAULT '', maHoSoCapMa nvarchar(50) DEFAULT '', LinkView_HD nvarchar(250) DEFAULT '',
  ContractNo nvarchar(50) DEFAULT '', ContractDate datetime DEFAULT '1900-01-01 00:00:00.000',
  RefInvcOID nvarchar(50) DEFAULT '', RefInvcSampleID nvarchar(20) DEFAULT '', RefInvcCode nvarchar(20) DEFAULT '', RefInvcSign nvarchar(20) DEFAULT '',
  RefInvcDate datetime DEFAULT '1900-01-01 00:00:00.000', RefInvcType int DEFAULT 0, RefInvcTypeNumber int DEFAULT 0, RefInvcOuter bit DEFAULT 0,
  RefInvcSampleName nvarchar(20) DEFAULT '', RefInvcNo nvarchar(50) DEFAULT '', InvcHtml ntext DEFAULT '', InvcXml ntext DEFAULT '');

-- Invoice lines (getInforVAT table 3; table 4 is their sum per tax rate).
CREATE TABLE IF NOT EXISTS Norvaria_InvoiceDetails (
  OID nvarchar(50) COLLATE NOCASE, SortID int DEFAULT 0, ICodeNORVARIA nvarchar(50) DEFAULT '', IName nvarchar(500) DEFAULT '', UName nvarchar(50) DEFAULT '',
  StoreQtty decimal(18,4) DEFAULT 0, StoreQtty_Text nvarchar(50) DEFAULT '', ItemPrice decimal(18,4) DEFAULT 0, ItemPrice_Text nvarchar(50) DEFAULT '',
  vItemPrice decimal(18,4) DEFAULT 0, vItemPrice_Text nvarchar(50) DEFAULT '', PrdcAmnt decimal(18,4) DEFAULT 0, PrdcAmnt_Text nvarchar(50) DEFAULT '',
  vPrdcAmnt decimal(18,4) DEFAULT 0, vPrdcAmnt_Text nvarchar(50) DEFAULT '', DscnAmnt decimal(18,4) DEFAULT 0, DscnAmnt_Text nvarchar(50) DEFAULT '',
  Vat_Rate nvarchar(10) DEFAULT '', Vat_Amnt decimal(18,4) DEFAULT 0, Vat_Amnt_Text nvarchar(50) DEFAULT '', VAT_None nvarchar(20) DEFAULT '',
  AjdType nvarchar(20) DEFAULT '', ItemViewType nvarchar(20) DEFAULT '', ItemDate nvarchar(50) DEFAULT '', ItemPack nvarchar(50) DEFAULT '',
  ItemOrigin nvarchar(100) DEFAULT '', Mft_Company nvarchar(200) DEFAULT '', Descrip nvarchar(400) DEFAULT '');

-- Fees (getInforVAT table 6) and other information (table 8) of an invoice.
CREATE TABLE IF NOT EXISTS Norvaria_InvoiceFees (
  OID nvarchar(50) COLLATE NOCASE, OrderValue int DEFAULT 0, Name nvarchar(200) DEFAULT '', Amnt decimal(18,4) DEFAULT 0, HasVAT bit DEFAULT 0,
  Vat_Amnt decimal(18,4) DEFAULT 0, Vat_Rate decimal(18,4) DEFAULT 0, IsDiscount406 bit DEFAULT 0);
CREATE TABLE IF NOT EXISTS Norvaria_InvoiceOtherInfo (
  OID nvarchar(50) COLLATE NOCASE, KeyID nvarchar(50) DEFAULT '', Name nvarchar(200) DEFAULT '', Value nvarchar(400) DEFAULT '');

-- Signed content (Make_Invoices_Content[_v22], Insert_InvContent_MCCQT_v22): InvcContent is the zip of the
-- signed XML (IsInvcContentbinary = 1) or Base64 text (0); it has no declared type so it keeps either.
CREATE TABLE IF NOT EXISTS Norvaria_SignedInvc (
  OID nvarchar(50) COLLATE NOCASE PRIMARY KEY, CmpnID nvarchar(20) DEFAULT '', SampleID nvarchar(20) DEFAULT '', InvcCode nvarchar(20) DEFAULT '',
  InvcSign nvarchar(20) DEFAULT '', InvcDate datetime, ReferenceID nvarchar(120) DEFAULT '', CustomerID nvarchar(20) DEFAULT '',
  InvcXml ntext, InvcXslt ntext, InvcHtml ntext, InvcPdf ntext, InvcContent, IsInvcContentbinary bit DEFAULT 1,
  TokenSerial nvarchar(120) DEFAULT '', SignBy nvarchar(20) DEFAULT '', SignType nvarchar(20) DEFAULT '', Crt_Date datetime);

-- Numbers used per sample (SampleNo = InvcCode) and what happened to them.
CREATE TABLE IF NOT EXISTS Norvaria_Sample_Range (
  SampleID nvarchar(20) COLLATE NOCASE, SampleNo nvarchar(20), OID nvarchar(50) DEFAULT '', SampleActive bit DEFAULT 0,
  Invc_IsDelete bit DEFAULT 0, Invc_DescripDelete nvarchar(400) DEFAULT '', Invc_IsConvert bit DEFAULT 0, Invc_DescripConvert nvarchar(400) DEFAULT '',
  Invc_IsDC bit DEFAULT 0, InvcDC_By nvarchar(400) DEFAULT '', Invc_IsChange bit DEFAULT 0, InvcChange_By nvarchar(400) DEFAULT '',
  PRIMARY KEY (SampleID, SampleNo));

-- Counter of the cash-register (MTT) tax-authority codes per company, register code and year.
CREATE TABLE IF NOT EXISTS Norvaria_Sample_RangeMTT (
  CmpnID nvarchar(20) COLLATE NOCASE, MaMTT nvarchar(20), YearNo nvarchar(2), CurrentNo int DEFAULT 0, PRIMARY KEY (CmpnID, MaMTT, YearNo));

-- Request queue written by the web application (ValuExc: 0/1/3 sign, 4/6 cancel, 5 convert, 2 mail, 10 download ...).
CREATE TABLE IF NOT EXISTS Norvaria_Request (
  ID integer PRIMARY KEY AUTOINCREMENT, OID nvarchar(50) COLLATE NOCASE DEFAULT '', ValuExc nvarchar(10) DEFAULT '',
  CmpnID nvarchar(20) COLLATE NOCASE DEFAULT '', SampleID nvarchar(20) DEFAULT '', InvcCode nvarchar(50) COLLATE NOCASE DEFAULT '',
  SectionID nvarchar(100) COLLATE NOCASE DEFAULT '', Crt_User nvarchar(50) DEFAULT '', HostName nvarchar(100) DEFAULT '',
  Req_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));
CREATE TABLE IF NOT EXISTS Norvaria_Response (
  ID integer PRIMARY KEY AUTOINCREMENT, OID nvarchar(50) COLLATE NOCASE, ValuExc nvarchar(10), IsAgain bit DEFAULT 0, Crt_Date datetime,
  CmpnID nvarchar(20), SampleID nvarchar(20), Req_User nvarchar(50), Req_Date datetime);

-- Status reports read by the web application.
CREATE TABLE IF NOT EXISTS W_Listening (
  ID integer PRIMARY KEY AUTOINCREMENT, SessionID nvarchar(100) DEFAULT '', CmpnID nvarchar(20) COLLATE NOCASE DEFAULT '',
  Type nvarchar(20) DEFAULT '', Status nvarchar(50) DEFAULT '', Data1 nvarchar(100) DEFAULT '', Data2 nvarchar(100) COLLATE NOCASE DEFAULT '',
  Data3 ntext DEFAULT '', Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));

-- Certificates: the merchant's chosen token (SignTokenEx) and the one each invoice was signed with.
CREATE TABLE IF NOT EXISTS Norvaria_TokenSetting (
  MerchantID nvarchar(50) COLLATE NOCASE, Kind nvarchar(50), SerialNumber nvarchar(100), Subject nvarchar(1000),
  NotAfter datetime, NotBefore datetime, Source nvarchar(50));
CREATE TABLE IF NOT EXISTS SignTokenInfo (
  CmpnID nvarchar(20), SampleID nvarchar(20), Invccode nvarchar(20), Serial nvarchar(100), CN nvarchar(400), IssuerFull nvarchar(1000),
  CRL nvarchar(1000), CRLFull nvarchar(2000), OCSP nvarchar(1000), OCSPFull nvarchar(2000), CrtDate datetime);

-- T-VAN: messages to re-send or follow up (Ins_Request_IntegrateTVAN[_Other], getRequest_CheckTrsfVAN_ToAgaint_v22),
-- errors of the tax-authority code lookup, failed F.VAN posts.
CREATE TABLE IF NOT EXISTS TVAN_Request_Integrate (
  ID integer PRIMARY KEY AUTOINCREMENT, OID nvarchar(50), MTDiep nvarchar(50) DEFAULT '', MLTDiep nvarchar(10) DEFAULT '',
  Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));
CREATE TABLE IF NOT EXISTS TVAN_MCCQT_ErrLog (
  OID nvarchar(50), MTDiep nvarchar(50), MsgError ntext, Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));
CREATE TABLE IF NOT EXISTS FTVAN_Post_Logs (
  MST nvarchar(20), KeyLog nvarchar(400), DataBase64 ntext, Response ntext, IsFail bit DEFAULT 1,
  Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));

-- Cash-register invoices sent together in one T-VAN message.
CREATE TABLE IF NOT EXISTS TVAN_TDiepHD_MTT (
  CmpnID nvarchar(20), MaTDiep nvarchar(50) PRIMARY KEY, NgayGui datetime, Crt_User nvarchar(50), Status int DEFAULT 0);
CREATE TABLE IF NOT EXISTS TVAN_TDiepHD_MTT_Details (
  MaTDiep nvarchar(50), OID nvarchar(50), SampleID nvarchar(20), Note nvarchar(400) DEFAULT '');

-- Error notices 04/SS-HĐĐT (MaTDiep = the notice's message id) and their invoice lines.
CREATE TABLE IF NOT EXISTS TVAN_TBHDSaiSot (
  MaTDiep nvarchar(50) COLLATE NOCASE PRIMARY KEY, LoaiTB nvarchar(2) DEFAULT '1',
  So nvarchar(50) DEFAULT '', NTBCCQT datetime DEFAULT '1900-01-01 00:00:00.000', MaCQT nvarchar(20) DEFAULT '', TenCQT nvarchar(200) DEFAULT '',
  DDanh nvarchar(100) DEFAULT '', NTBao datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')), IsSigned bit DEFAULT 0);
CREATE TABLE IF NOT EXISTS TVAN_TBHDSaiSot_Details (
  MaTDiep nvarchar(50) COLLATE NOCASE, MCQTCap nvarchar(50) DEFAULT '', KHMSHDon nvarchar(20) DEFAULT '', KHHDon nvarchar(20) DEFAULT '',
  SHDon nvarchar(20) DEFAULT '', NgayHD datetime DEFAULT '1900-01-01 00:00:00.000', LADHDDT nvarchar(2) DEFAULT '1', TCTBao nvarchar(2) DEFAULT '1',
  LDo nvarchar(400) DEFAULT '');

-- Invoice summary tables (BTH, MLTDiep 400) and their lines.
CREATE TABLE IF NOT EXISTS TVAN_DLBTongHop (
  MaTDiep nvarchar(50) COLLATE NOCASE PRIMARY KEY, SBTHDLieu int DEFAULT 1,
  LKDLieu nvarchar(1) DEFAULT 'T', KDLieu nvarchar(10) DEFAULT '', LDau bit DEFAULT 1, BSLThu int DEFAULT 0,
  NTBao datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')), HDDIn bit DEFAULT 0, LHHoa nvarchar(2) DEFAULT '9', IsSigned bit DEFAULT 0);
CREATE TABLE IF NOT EXISTS TVAN_DLBTongHop_Details (
  MaTDiep nvarchar(50) COLLATE NOCASE, KHMSHDon nvarchar(20) DEFAULT '', KHHDon nvarchar(20) DEFAULT '', SHDon nvarchar(20) DEFAULT '',
  NLap datetime DEFAULT '1900-01-01 00:00:00.000', TNMua nvarchar(400) DEFAULT '', MSTNMua nvarchar(20) DEFAULT '', MKHang nvarchar(50) DEFAULT '',
  MHHDVu nvarchar(50) DEFAULT '', THHDVu nvarchar(500) DEFAULT '', DVTinh nvarchar(50) DEFAULT '', SLuong decimal(18,4) DEFAULT 0,
  TTCThue decimal(18,4) DEFAULT 0, TSuat nvarchar(10) DEFAULT '', TgTThue decimal(18,4) DEFAULT 0, TgTTToan decimal(18,4) DEFAULT 0,
  TThai nvarchar(2) DEFAULT '0', LHDCLQuan nvarchar(2) DEFAULT '', KHMSHDCLQuan nvarchar(20) DEFAULT '', KHHDCLQuan nvarchar(20) DEFAULT '',
  SHDCLQuan nvarchar(20) DEFAULT '', LKDLDChinh nvarchar(1) DEFAULT '', KDLDChinh nvarchar(10) DEFAULT '', STBao nvarchar(50) DEFAULT '',
  NTBao datetime DEFAULT '1900-01-01 00:00:00.000', GChu nvarchar(400) DEFAULT '');

-- Personal income tax withholding certificates (CT TNCN).
CREATE TABLE IF NOT EXISTS CT_KT_Thue_TNCN (
  OID nvarchar(50) COLLATE NOCASE PRIMARY KEY, CmpnID nvarchar(20) COLLATE NOCASE DEFAULT '', SampleID nvarchar(20) DEFAULT '',
  InvcSign nvarchar(20) DEFAULT '', InvcCode nvarchar(20) DEFAULT '', InvcDate datetime DEFAULT '1900-01-01 00:00:00.000',
  CustomerID nvarchar(20) DEFAULT '', PaymObjcCsName nvarchar(100) DEFAULT '', PaymTaxInfo nvarchar(20) DEFAULT '', PaymNational nvarchar(50) DEFAULT '',
  PaymIsResidentIndi bit DEFAULT 1, PaymObjcEmail nvarchar(200) DEFAULT '', PaymAddress nvarchar(400) DEFAULT '', PaymObjcTel nvarchar(20) DEFAULT '',
  PaymCardNumber nvarchar(20) DEFAULT '', PaymCardIssuer nvarchar(200) DEFAULT '', PaymCardIssuerDate datetime DEFAULT '1900-01-01 00:00:00.000',
  TypeIncome nvarchar(200) DEFAULT '', Insurances nvarchar(200) DEFAULT '', TimeOfIncome nvarchar(50) DEFAULT '',
  TotalTaxable decimal(18,4) DEFAULT 0, TotalTaxCalc decimal(18,4) DEFAULT 0, TaxAmnt decimal(18,4) DEFAULT 0, PrivateCode nvarchar(50) DEFAULT '',
  Invc_signed bit DEFAULT 0, Invc_signedDate datetime, Invc_IsDelete bit DEFAULT 0, Invc_CancelDate datetime, SignUser nvarchar(50) DEFAULT '');

-- Invoices written out by the download job (GetDownloadINV_Progess).
CREATE TABLE IF NOT EXISTS Norvaria_DownloadProgress (
  SectionID nvarchar(100), InvcCode nvarchar(20), Crt_Date datetime DEFAULT (strftime('%Y-%m-%d %H:%M:%f','now','localtime')));
