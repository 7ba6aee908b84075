-- Stand-in for Microsoft SQL Server: procedure GetDownloadINV_Init (NorsavanNORVARIA). What the download job writes out: 0 the signed
-- invoices of a sample by date ('date': @FromDate..@ToDate) or by number (@FromNo..@ToNo), 1 the sample,
-- 2 the sample's other XSLT versions. @MTaXuatHoaDon is not used.
CREATE PROCEDURE GetDownloadINV_Init @MerchantID nvarchar(20), @MTaXuatHoaDon nvarchar(50), @SampleID nvarchar(20), @DateType nvarchar(10),
  @FromDate datetime, @ToDate datetime, @FromNo int, @ToNo int, @SectionID nvarchar(100)
AS
select ID, OID, InvcCode as Invccode, InvcSign from Norvaria_Invoices
 where CmpnID = @MerchantID and SampleID = @SampleID and Invc_signed = 1
   and case when lower(@DateType) = 'date' then date(InvcDate) between date(@FromDate) and date(@ToDate)
            else cast(InvcCode as integer) between @FromNo and @ToNo end
 order by InvcSign, InvcCode;
select SampleID, CmpnID as MerchantID, govInvcSign, govSampleSign, IsUsingNewXmlTemplate, InvcXslt from NorvaRia_Samples_ByCompanyinfo where SampleID = @SampleID;
select IdentXmlNode, InvcXslt from NorvaRia_Sample_OtherXslt where SampleID = @SampleID;
