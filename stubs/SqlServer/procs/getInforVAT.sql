-- Stand-in for Microsoft SQL Server: procedure getInforVAT (NorsavanNORVARIA). An invoice in the nine tables
-- EInvoiceEx.LoadInvoice reads: 0 header (invoice, sample and seller columns), 1 template, 2 sample files and the
-- number's adjust/replace marks, 3 lines, 4 sums per tax rate, 5 mail and upload settings, 6 fees, 7 provider,
-- 8 other information. An unsigned invoice's Invc_signedDate is the current time.
CREATE PROCEDURE getInforVAT @OID nvarchar(50)
AS
select i.OID, i.CmpnID, i.SampleID, i.InvcCode, i.InvcSign, i.InvcDate, i.Invc_signed, ifnull(i.Invc_signedDate, getdate()) as Invc_signedDate,
       i.Invc_IsDelete, i.Invc_Cancel, i.Invc_Convert, i.Invc_ChangeInvc, i.Invc_DCInvc, i.PrivateCode, i.ReferenceID, i.ReferenceDate,
       i.CustomerID, i.PaymObjcCs, i.PaymObjcCsName, i.PaymObjcName, i.PaymTaxInfo, i.PaymCardInfo, i.PaymObjcTel, i.PaymObjcEmail,
       i.PaymCardNumber, i.PaymCard, i.PaymentMethod, i.PaymObjcATypeID, i.RegionCus, i.PrdcAmnt, i.VAT_Rate, i.VAT_Amnt, i.VAT_None,
       i.Sum_Amnt, i.DscnAmnt, i.Service_Amnt, i.Service_Percent, i.ExciseTax_Rate, i.ExciseTax_Amnt, i.SubTtQt, i.DscnAmntVAT152022,
       i.IsDiscoutVAT152022, i.IsDiscoutVAT406, i.MoneyType, i.MoneyTypeNote, i.MoneyRate, i.MoneyUnit, i.MoneySubUnitName, i.MoneySubUnitRate,
       i.Course, i.CourseType, i.IsNotDataSystem, i.Staff_Seller, i.Staff_Shipper, i.Address_Shipping, i.buyerReceivingAddress, i.OtherField1,
       i.Descrip, i.InvNote, i.SourceFile, i.IsItemDC, i.IsCustomer, i.IsRefundInv, i.IsMultiTax, i.IsPTQ, i.IsTeleSale, i.MaMTT, i.maHoSoCapMa,
       i.LinkView_HD, i.ContractNo, i.ContractDate, i.RefInvcOID, i.RefInvcSampleID, i.RefInvcCode, i.RefInvcSign, i.RefInvcDate, i.RefInvcType,
       i.RefInvcTypeNumber, i.RefInvcOuter, i.RefInvcSampleName, i.RefInvcNo, i.InvcHtml, i.InvcXml, i.MTDiep, i.MCCQT,
       s.SampleName, s.IsTT78, s.IsUsingNewXmlTemplate, s.IsGetCodeAfter, s.IsGetDateAtSignature, s.IsSignDateAsInvDate, s.IsPriceBeforVAT,
       s.IsSignServer, s.IsMailServer, s.ShowFullDetail, s.ShowNoneDetail, s.TypeToken, s.InvcXslt,
       c.TaxNumber, c.MerchantName, c.MerchantNameBrif, c.FullAddress, c.Tel, c.Fax, c.Email, c.WebSite, c.BankNumber, c.BankAddress,
       c.PersonOfMerchant, c.PositionName, c.PublicAddress, sc.InvcContent, getdate() as DateNow
  from Norvaria_Invoices i
  join NorvaRia_Samples_ByCompanyinfo s on s.SampleID = i.SampleID
  join NorvaRia_CompanyInfo c on c.MerchantID = i.CmpnID
  left join Norvaria_SignedInvc sc on sc.OID = i.OID
 where i.OID = @OID;
select s.SampleID, s.InvcXslt from Norvaria_Invoices i join NorvaRia_Samples_ByCompanyinfo s on s.SampleID = i.SampleID where i.OID = @OID;
select s.XsltFile, s.LogoBase64, s.BackgroundBase64, s.SampleID, ifnull(r.Invc_IsChange, 0) as Invc_IsChange, ifnull(r.Invc_IsDC, 0) as Invc_IsDC,
       ifnull(r.InvcChange_By, '') as InvcChange_By, ifnull(r.InvcDC_By, '') as InvcDC_By
  from Norvaria_Invoices i
  join NorvaRia_Samples_ByCompanyinfo s on s.SampleID = i.SampleID
  left join Norvaria_Sample_Range r on r.SampleID = i.SampleID and r.SampleNo = i.InvcCode
 where i.OID = @OID;
select * from Norvaria_InvoiceDetails where OID = @OID order by SortID;
select Vat_Rate as Tax_Rate, VAT_None as TAX_Type, sum(Vat_Amnt) as VAT_Amnt, sum(vPrdcAmnt) as vPrdcAmnt
  from Norvaria_InvoiceDetails where OID = @OID group by Vat_Rate, VAT_None;
select c.CmpnKey, c.IsSSLEmail, c.MailBCC, c.MailCC, c.MailSenderName, c.PassEmail, c.PassUpload, c.PortEmail, c.ServerMail, c.UploadAddress,
       c.UserEmail, c.UserSMTP, c.UserUpload
  from Norvaria_Invoices i join NorvaRia_CompanyInfo c on c.MerchantID = i.CmpnID where i.OID = @OID;
select OrderValue, Name, Amnt, HasVAT, Vat_Amnt, Vat_Rate, IsDiscount406 from Norvaria_InvoiceFees where OID = @OID order by OrderValue;
select c.ProviderCode as providerCode, c.ProviderTaxcode as providerTaxcode
  from Norvaria_Invoices i join NorvaRia_CompanyInfo c on c.MerchantID = i.CmpnID where i.OID = @OID;
select KeyID, Name, Value from Norvaria_InvoiceOtherInfo where OID = @OID;
