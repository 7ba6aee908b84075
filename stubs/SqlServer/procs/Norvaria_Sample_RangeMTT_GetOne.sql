-- Stand-in for Microsoft SQL Server: procedure Norvaria_Sample_RangeMTT_GetOne (NorsavanNORVARIA). The next tax-authority code of a
-- cash-register (MTT) invoice: M<sample name>-<yy>-<register code>-<11-digit counter per company, register and year>.
CREATE PROCEDURE Norvaria_Sample_RangeMTT_GetOne @CmpnID nvarchar(20), @MaMTT nvarchar(20), @InvcDate datetime, @SampleName nvarchar(20), @SampleID nvarchar(20)
AS
insert or ignore into Norvaria_Sample_RangeMTT (CmpnID, MaMTT, YearNo) values (@CmpnID, @MaMTT, substr(@InvcDate, 3, 2));
update Norvaria_Sample_RangeMTT set CurrentNo = CurrentNo + 1 where CmpnID = @CmpnID and MaMTT = @MaMTT and YearNo = substr(@InvcDate, 3, 2);
select case when @MaMTT = '' then 'MaMTT NOT FOUND' else 'OK' end as ResultMessage,
       case when @MaMTT = '' then '' else 'M' || @SampleName || '-' || YearNo || '-' || @MaMTT || '-' || printf('%011d', CurrentNo) end as MCCQT
  from Norvaria_Sample_RangeMTT where CmpnID = @CmpnID and MaMTT = @MaMTT and YearNo = substr(@InvcDate, 3, 2);
