-- Stand-in for Microsoft SQL Server: procedure TVAN_DLBTongHop_GetItem (NorsavanNORVARIA). An invoice summary table (0 header with the
-- company's tax number and name, 1 its lines).
CREATE PROCEDURE TVAN_DLBTongHop_GetItem @MaTDiep nvarchar(50), @CmpnID nvarchar(20), @Flag int = 1
AS
select c.TaxNumber, c.MerchantName, c.MerchantID as CmpnID, h.SBTHDLieu, h.LKDLieu, h.KDLieu, h.LDau, h.BSLThu, h.NTBao, h.HDDIn, h.LHHoa
  from TVAN_DLBTongHop h join NorvaRia_CompanyInfo c on c.MerchantID = @CmpnID where h.MaTDiep = @MaTDiep;
select KHMSHDon, KHHDon, SHDon, NLap, TNMua, MSTNMua, MKHang, MHHDVu, THHDVu, DVTinh, SLuong, TTCThue, TSuat, TgTThue, TgTTToan, TThai,
       LHDCLQuan, KHMSHDCLQuan, KHHDCLQuan, SHDCLQuan, LKDLDChinh, KDLDChinh, STBao, NTBao, GChu
  from TVAN_DLBTongHop_Details where MaTDiep = @MaTDiep;
