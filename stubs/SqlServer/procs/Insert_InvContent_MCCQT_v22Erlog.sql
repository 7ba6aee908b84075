-- Stand-in for Microsoft SQL Server: procedure Insert_InvContent_MCCQT_v22Erlog (NorsavanNORVARIA). Logs a failed tax-authority code lookup.
CREATE PROCEDURE Insert_InvContent_MCCQT_v22Erlog @OID nvarchar(50), @MTDiep nvarchar(50), @MsgError nvarchar(max)
AS
insert into TVAN_MCCQT_ErrLog (OID, MTDiep, MsgError) values (@OID, @MTDiep, @MsgError);
