-- Stand-in for Microsoft SQL Server: procedure MonitorINVProcessDetails_CheckCMa_Err (a company's T-VAN database). What the T-VAN
-- recorded about a message (newest first).
CREATE PROCEDURE MonitorINVProcessDetails_CheckCMa_Err @MTDiep nvarchar(50), @Flag int = 1
AS
select DGiai, Crt_Date as crt_date from TVAN_ProcessDetails where MTDiep = @MTDiep order by Crt_Date desc;
