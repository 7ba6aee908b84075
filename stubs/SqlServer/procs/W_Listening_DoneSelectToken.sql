-- Stand-in for Microsoft SQL Server: procedure W_Listening_DoneSelectToken (NorsavanNORVARIA). Reports the end of a company's token
-- choice (DONE with the certificate "issuer(-_-)!serial(-_-)!from(-_-)!to" in Data3, or FAIL) and returns the row.
CREATE PROCEDURE W_Listening_DoneSelectToken @CmpnID nvarchar(20), @SessionID nvarchar(100), @IsOK bit, @Data1 nvarchar(100), @Data2 nvarchar(100), @TokenInfo nvarchar(max)
AS
delete from W_Listening where CmpnID = @CmpnID and Type = 'SELECTTOKEN';
insert into W_Listening (SessionID, CmpnID, Type, Status, Data1, Data2, Data3)
values (@SessionID, @CmpnID, 'SELECTTOKEN', case when @IsOK = 1 then 'DONE' else 'FAIL' end, @Data1, @Data2, @TokenInfo);
select Status, Data3 from W_Listening where ID = last_insert_rowid();
