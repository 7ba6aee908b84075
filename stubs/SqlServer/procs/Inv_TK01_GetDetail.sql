-- Stand-in for Microsoft SQL Server: procedure Inv_TK01_GetDetail (a company's T-VAN database; called through the web stand-in's
-- WSDL wgetdb). A 01/ĐKTĐ-HĐĐT registration.
CREATE PROCEDURE Inv_TK01_GetDetail @OID nvarchar(50)
AS
select PBan, HThuc, TNNT, MST, CQTQLy, MCQTQLy, NLHe, DCLHe, DCTDTu, DTLHe, DDanh, NLap, HTHDon, CMaTuMayTT, HTGDLHDDT, PThuc, LHDSDung
  from TVAN_Declaration where OID = @OID;
