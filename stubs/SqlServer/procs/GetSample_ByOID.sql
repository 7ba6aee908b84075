-- Stand-in for Microsoft SQL Server: procedure GetSample_ByOID (NorsavanNORVARIA). The sample of an invoice (the replaced one).
CREATE PROCEDURE GetSample_ByOID @OID nvarchar(50)
AS
select s.SampleID, s.IsTT78 from Norvaria_Invoices i join NorvaRia_Samples_ByCompanyinfo s on s.SampleID = i.SampleID where i.OID = @OID;
