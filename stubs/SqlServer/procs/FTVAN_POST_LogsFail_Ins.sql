-- Stand-in for Microsoft SQL Server: procedure FTVAN_POST_LogsFail_Ins (NorsavanNORVARIA). Logs a failed post to the F.VAN gateway.
CREATE PROCEDURE FTVAN_POST_LogsFail_Ins @MST nvarchar(20), @KeyLog nvarchar(400), @DataBase64 nvarchar(max), @Response nvarchar(max)
AS
insert into FTVAN_Post_Logs (MST, KeyLog, DataBase64, Response, IsFail) values (@MST, @KeyLog, @DataBase64, @Response, 1);
