-- Stand-in for Microsoft SQL Server: procedure GetInforVAT_Basic (NorsavanNORVARIA). Sample, number, date and company of an invoice.
CREATE PROCEDURE GetInforVAT_Basic @OID nvarchar(50)
AS
select SampleID, InvcCode, InvcDate, CmpnID from Norvaria_Invoices where OID = @OID;
