-- Stand-in for Microsoft SQL Server: procedure TVAN_TBHDSaiSot_GetItem (NorsavanNORVARIA). An error notice 04/SS (0 header with the
-- company's name and tax number, 1 its invoices).
CREATE PROCEDURE TVAN_TBHDSaiSot_GetItem @MaTDiep nvarchar(50), @CmpnID nvarchar(20), @Flag int = 1
AS
select h.LoaiTB, h.So, h.NTBCCQT, h.MaCQT, h.TenCQT, c.MerchantName, c.TaxNumber, h.DDanh, h.NTBao
  from TVAN_TBHDSaiSot h join NorvaRia_CompanyInfo c on c.MerchantID = @CmpnID where h.MaTDiep = @MaTDiep;
select MCQTCap, KHMSHDon, KHHDon, SHDon, NgayHD, LADHDDT, TCTBao, LDo from TVAN_TBHDSaiSot_Details where MaTDiep = @MaTDiep;
