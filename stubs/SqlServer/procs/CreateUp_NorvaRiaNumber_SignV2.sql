-- Stand-in for Microsoft SQL Server: procedure CreateUp_NorvaRiaNumber_SignV2 (NorsavanNORVARIA). Gives an invoice that has no
-- number (blank or all zeros) the sample's next number (7 digits) and, with @IsGetDateAtSignature, today's date;
-- records the number in Norvaria_Sample_Range; returns the number, the server time and the invoice date.
CREATE PROCEDURE CreateUp_NorvaRiaNumber_SignV2 @SampleID nvarchar(20), @Flag int, @OID nvarchar(50), @IsGetDateAtSignature bit = 0
AS
update NorvaRia_Samples_ByCompanyinfo set CurrentNo = CurrentNo + 1
 where SampleID = @SampleID and exists (select 1 from Norvaria_Invoices where OID = @OID and replace(trim(InvcCode), '0', '') = '');
update Norvaria_Invoices
   set InvcCode = (select printf('%07d', CurrentNo) from NorvaRia_Samples_ByCompanyinfo where SampleID = @SampleID),
       InvcDate = case when @IsGetDateAtSignature = 1 then getdate() else InvcDate end
 where OID = @OID and replace(trim(InvcCode), '0', '') = '';
insert or ignore into Norvaria_Sample_Range (SampleID, SampleNo, OID) select SampleID, InvcCode, OID from Norvaria_Invoices where OID = @OID;
select InvcCode, getdate() as CurrDate, InvcDate from Norvaria_Invoices where OID = @OID;
