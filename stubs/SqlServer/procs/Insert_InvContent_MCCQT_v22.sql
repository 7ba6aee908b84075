-- Stand-in for Microsoft SQL Server: procedure Insert_InvContent_MCCQT_v22 (NorsavanNORVARIA). Stores the tax-authority code and
-- message id on the invoice and the returned message (Base64) as its content; queues the buyer's mail
-- (ValuExc 2) unless the sample sends mail itself.
CREATE PROCEDURE Insert_InvContent_MCCQT_v22 @MTDiep nvarchar(50), @NNT nvarchar(20), @SHDon nvarchar(20), @KHMSHDon nvarchar(20), @KHHDon nvarchar(20),
  @MCCQT nvarchar(50), @XMLContentBase64 nvarchar(max), @SampleID nvarchar(20), @OID nvarchar(50), @csEmail nvarchar(200), @CmpnID nvarchar(20),
  @IsCustomSendMail bit = 0
AS
update Norvaria_Invoices set MCCQT = @MCCQT, MTDiep = @MTDiep where OID = @OID;
update Norvaria_SignedInvc set InvcContent = @XMLContentBase64, IsInvcContentbinary = 0 where OID = @OID and @XMLContentBase64 <> '';
insert into Norvaria_Request (OID, ValuExc, CmpnID, SampleID, Crt_User)
select @OID, '2', @CmpnID, @SampleID, 'MCCQT' where @IsCustomSendMail = 0 and @csEmail <> '';
