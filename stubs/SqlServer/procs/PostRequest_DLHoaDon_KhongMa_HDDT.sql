-- Stand-in for Microsoft SQL Server: procedure PostRequest_DLHoaDon_KhongMa_HDDT (a company's T-VAN database). Queues an invoice without code (203) for the T-VAN.
CREATE PROCEDURE PostRequest_DLHoaDon_KhongMa_HDDT @Oid varchar(100), @valuExc int, @PBan varchar(10), @MNGui varchar(50), @MNNhan varchar(50), @MTDiep varchar(50),
  @MTDTChieu varchar(50), @MTDiepGoc varchar(50), @MST varchar(20), @SLuong int, @xmlTDiepBase64 varchar(max), @TNNT nvarchar(500), @SessionID varchar(50)
AS
insert into TVAN_PostRequest (MLTDiep, Oid, valuExc, PBan, MNGui, MNNhan, MTDiep, MTDTChieu, MTDiepGoc, MST, SLuong, xmlTDiepBase64, TNNT, SessionID)
values ('203', @Oid, @valuExc, @PBan, @MNGui, @MNNhan, @MTDiep, @MTDTChieu, @MTDiepGoc, @MST, @SLuong, @xmlTDiepBase64, @TNNT, @SessionID);
