-- Stand-in for Microsoft SQL Server: procedure W_Listening_InitSelectToken (NorsavanNORVARIA). Marks a company's token choice as
-- started and returns the company's tax number and name.
CREATE PROCEDURE W_Listening_InitSelectToken @CmpnID nvarchar(20), @TaxNumber nvarchar(20)
AS
delete from W_Listening where CmpnID = @CmpnID and Type = 'SELECTTOKEN';
insert into W_Listening (SessionID, CmpnID, Type, Status, Data1) values (@TaxNumber, @CmpnID, 'SELECTTOKEN', 'INIT', @TaxNumber);
select TaxNumber, MerchantName from NorvaRia_CompanyInfo where MerchantID = @CmpnID;
