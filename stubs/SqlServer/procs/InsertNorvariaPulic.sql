-- Stand-in for Microsoft SQL Server: procedure InsertNorvariaPulic (NorsavanControlNORVARIA). Publishes a signed invoice (zip bytes in
-- @InvcContent) for the buyers' look-up, replacing an earlier copy of the same number.
CREATE PROCEDURE InsertNorvariaPulic @CustomerID varchar(20), @CmpnKey varchar(50), @CmpnID varchar(20), @CsName nvarchar(400), @InvcDate varchar(10),
  @InvcSign varchar(20), @InvcCode varchar(20), @LinkHtml varchar(250), @PrivateCode varchar(50), @InvcHtml ntext = NULL, @InvcXml ntext = NULL,
  @InvcXslt ntext = NULL, @SampleID varchar(20), @ReferenceID varchar(50), @InvcContent varbinary(max)
AS
insert or replace into Norvaria_PublicInvoice (CmpnID, SampleID, InvcCode, InvcSign, InvcDate, CustomerID, CmpnKey, CsName, LinkHtml, PrivateCode,
       ReferenceID, InvcHtml, InvcXml, InvcXslt, InvcContent)
values (@CmpnID, @SampleID, @InvcCode, @InvcSign, @InvcDate, @CustomerID, @CmpnKey, @CsName, @LinkHtml, @PrivateCode,
       @ReferenceID, @InvcHtml, @InvcXml, @InvcXslt, @InvcContent);
