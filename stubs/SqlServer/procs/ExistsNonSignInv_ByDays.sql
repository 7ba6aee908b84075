-- Stand-in for Microsoft SQL Server: procedure ExistsNonSignInv_ByDays (NorsavanNORVARIA). Valu = 1 when the company has an unsigned,
-- undeleted invoice dated more than @Days days ago (it must be signed first).
CREATE PROCEDURE ExistsNonSignInv_ByDays @CmpnID nvarchar(20), @Days int
AS
select case when exists (select 1 from Norvaria_Invoices where CmpnID = @CmpnID and Invc_signed = 0 and Invc_IsDelete = 0
                          and InvcDate < date('now', 'localtime', '-' || @Days || ' days')) then 1 else 0 end as Valu;
