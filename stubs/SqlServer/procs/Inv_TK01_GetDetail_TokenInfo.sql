-- Stand-in for Microsoft SQL Server: procedure Inv_TK01_GetDetail_TokenInfo (a company's T-VAN database; through the web stand-in's
-- WSDL wgetdb). The certificates of a 01/ĐKTĐ-HĐĐT registration.
CREATE PROCEDURE Inv_TK01_GetDetail_TokenInfo @OID nvarchar(50)
AS
select TTChuc, Seri, TNgay, DNgay, HThuc from TVAN_Declaration_TokenInfo where OID = @OID;
