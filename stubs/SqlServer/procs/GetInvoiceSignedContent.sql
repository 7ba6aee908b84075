-- Stand-in for Microsoft SQL Server: procedure GetInvoiceSignedContent (NorsavanNORVARIA). The signed content of an invoice: zip bytes
-- (IsInvcContentbinary = 1) or Base64 text; no row when it has none.
CREATE PROCEDURE GetInvoiceSignedContent @OID nvarchar(50), @SampleID nvarchar(20) = '', @MerchantID nvarchar(20) = '', @InvcCode nvarchar(20) = ''
AS
select c.TaxNumber, c.MerchantName, sc.IsInvcContentbinary, i.Invc_IsDelete, sc.InvcContent
  from Norvaria_Invoices i
  join NorvaRia_CompanyInfo c on c.MerchantID = i.CmpnID
  join Norvaria_SignedInvc sc on sc.OID = i.OID
 where i.OID = @OID;
