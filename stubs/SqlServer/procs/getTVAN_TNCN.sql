-- Stand-in for Microsoft SQL Server: procedure getTVAN_TNCN (NorsavanNORVARIA). A personal income tax withholding certificate with the
-- withholding company's address, phone, place and key and the sample's template code.
CREATE PROCEDURE getTVAN_TNCN @OID nvarchar(50), @IsCancel int = 0
AS
select t.SampleID, c.FullAddress as DChiTCTTNhap, c.Tel as DThoaiTCTTNhap, c.DDanh, s.govSampleSign, t.InvcSign, t.InvcCode, t.InvcDate,
       t.CustomerID, t.PaymObjcCsName, t.PaymTaxInfo, t.PaymNational, t.PaymIsResidentIndi, t.PaymObjcEmail, t.PaymAddress, t.PaymObjcTel,
       t.PaymCardNumber, t.PaymCardIssuer, t.PaymCardIssuerDate, t.TypeIncome, t.Insurances, t.TimeOfIncome, t.TotalTaxable, t.TotalTaxCalc,
       t.TaxAmnt, t.PrivateCode as privateCode, c.CmpnKey
  from CT_KT_Thue_TNCN t
  join NorvaRia_CompanyInfo c on c.MerchantID = t.CmpnID
  join NorvaRia_Samples_ByCompanyinfo s on s.SampleID = t.SampleID
 where t.OID = @OID;
