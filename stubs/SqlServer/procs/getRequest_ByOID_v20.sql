-- Stand-in for Microsoft SQL Server: procedure getRequest_ByOID_v20 (NorsavanNORVARIA). The queued requests of the seller
-- job: those of the OIDs in @OID (comma list; '%' = all of session @SessionID) whose ValuExc is one of @ValuExcList ('0|1|3').
CREATE PROCEDURE getRequest_ByOID_v20 @OID nvarchar(4000), @ValuExcList nvarchar(100), @SessionID nvarchar(100)
AS
select i.CmpnID as MerchantID, i.SampleID, substr(i.InvcSign, 4, 1) as TT78CharIdent, r.ValuExc, r.Req_Date, s.IsTT78, s.IsUseBTH, r.OID
  from Norvaria_Request r
  join Norvaria_Invoices i on i.OID = r.OID
  join NorvaRia_Samples_ByCompanyinfo s on s.SampleID = i.SampleID
 where instr('|' || @ValuExcList || '|', '|' || r.ValuExc || '|') > 0
   and (instr(',' || upper(@OID) || ',', ',' || upper(r.OID) || ',') > 0 or (@OID = '%' and r.SectionID = @SessionID))
 order by r.ID;
