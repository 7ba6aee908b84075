-- Stand-in for Microsoft SQL Server: procedure NORVARIA_CheckInfoSample (NorsavanNORVARIA). The samples of a company and how they are signed.
CREATE PROCEDURE NORVARIA_CheckInfoSample @MerchantID nvarchar(20)
AS
select SampleID, IsSignServer, IsMailServer, IsPriceBeforVAT, IsGetCodeAfter, SystemTest_Frm, SystemTest_End
  from NorvaRia_Samples_ByCompanyinfo where CmpnID = @MerchantID;
