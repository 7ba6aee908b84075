-- Stand-in for Microsoft SQL Server: procedure Make_Invoices_Content_v22 (NorsavanNORVARIA). As Make_Invoices_Content, with the
-- signed XML as Base64 text (IsInvcContentbinary = 0); used for the personal income tax certificates.
CREATE PROCEDURE Make_Invoices_Content_v22 @CmpnID varchar(10), @SampleID varchar(10), @OID varchar(50), @InvcCode varchar(20), @InvcSign varchar(20),
  @InvcDate date, @ReferenceID varchar(120), @CustomerID varchar(20), @InvcXml ntext = NULL, @InvcXslt ntext = NULL, @InvcHtml ntext = NULL,
  @InvcContent nvarchar(max)
AS
insert or replace into Norvaria_SignedInvc (OID, CmpnID, SampleID, InvcCode, InvcSign, InvcDate, ReferenceID, CustomerID, InvcXml, InvcXslt,
       InvcHtml, InvcContent, IsInvcContentbinary, SignType, Crt_Date)
values (@OID, @CmpnID, @SampleID, @InvcCode, @InvcSign, @InvcDate, @ReferenceID, @CustomerID, @InvcXml, @InvcXslt,
       @InvcHtml, @InvcContent, 0, 'sign', getdate());
