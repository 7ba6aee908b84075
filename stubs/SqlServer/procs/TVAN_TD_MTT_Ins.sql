-- Stand-in for Microsoft SQL Server: procedure TVAN_TD_MTT_Ins (NorsavanNORVARIA). Records a message carrying cash-register invoices.
CREATE PROCEDURE TVAN_TD_MTT_Ins @CmpnID nvarchar(20), @MTDiep nvarchar(50), @NgayGui datetime, @Crt_User nvarchar(50), @Status int
AS
insert or replace into TVAN_TDiepHD_MTT (CmpnID, MaTDiep, NgayGui, Crt_User, Status) values (@CmpnID, @MTDiep, @NgayGui, @Crt_User, @Status);
