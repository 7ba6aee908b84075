-- Stand-in for Microsoft SQL Server: procedure TVAN_TD_MTT_InsDetails_Multi (NorsavanNORVARIA). The invoices (comma list of OIDs) of a
-- cash-register message.
CREATE PROCEDURE TVAN_TD_MTT_InsDetails_Multi @MTDiep nvarchar(50), @OIDList nvarchar(max), @SampleID nvarchar(20), @Note nvarchar(400) = ''
AS
insert into TVAN_TDiepHD_MTT_Details (MaTDiep, OID, SampleID, Note)
select @MTDiep, OID, @SampleID, @Note from Norvaria_Invoices where instr(',' || upper(@OIDList) || ',', ',' || upper(OID) || ',') > 0;
