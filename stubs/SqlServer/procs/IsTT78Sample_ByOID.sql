-- Stand-in for Microsoft SQL Server: procedure IsTT78Sample_ByOID (NorsavanNORVARIA). Whether an invoice's sample is a TT78 one.
CREATE PROCEDURE IsTT78Sample_ByOID @OID nvarchar(50)
AS
select s.IsTT78, i.SampleID, i.InvcCode from Norvaria_Invoices i join NorvaRia_Samples_ByCompanyinfo s on s.SampleID = i.SampleID where i.OID = @OID;
