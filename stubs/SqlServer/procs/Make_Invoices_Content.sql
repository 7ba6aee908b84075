-- Stand-in for Microsoft SQL Server: procedure Make_Invoices_Content (NorsavanNORVARIA). Keeps the signed invoice (zip of the signed
-- XML in @InvcContent) as the invoice's content, replacing an earlier one (sign, cancel, convert).
CREATE PROCEDURE Make_Invoices_Content @CmpnID varchar(10), @OID varchar(50), @InvcCode varchar(20), @InvcSign varchar(20), @InvcDate date,
  @ReferenceID varchar(120), @CustomerID varchar(20), @InvcXml ntext = NULL, @InvcXslt ntext = NULL, @InvcHtml ntext = NULL, @InvcPdf ntext = NULL,
  @SampleID varchar(10), @InvcContent varbinary(max), @TokenSerial varchar(120) = '', @SignBy varchar(20) = '', @SignType varchar(20) = 'sign'
AS
insert or replace into Norvaria_SignedInvc (OID, CmpnID, SampleID, InvcCode, InvcSign, InvcDate, ReferenceID, CustomerID, InvcXml, InvcXslt,
       InvcHtml, InvcPdf, InvcContent, IsInvcContentbinary, TokenSerial, SignBy, SignType, Crt_Date)
values (@OID, @CmpnID, @SampleID, @InvcCode, @InvcSign, @InvcDate, @ReferenceID, @CustomerID, @InvcXml, @InvcXslt,
       @InvcHtml, @InvcPdf, @InvcContent, 1, @TokenSerial, @SignBy, @SignType, getdate());
