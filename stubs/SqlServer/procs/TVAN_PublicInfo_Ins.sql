-- Stand-in for Microsoft SQL Server: procedure TVAN_PublicInfo_Ins (a company's T-VAN database; through the web stand-in's WSDL
-- wsetdb). Keeps the signed registration message of a company.
CREATE PROCEDURE TVAN_PublicInfo_Ins @Oid nvarchar(50), @MST nvarchar(20), @xmlTDiepBase64 nvarchar(max), @TNNT nvarchar(500)
AS
insert or replace into TVAN_PublicInfo (Oid, MST, xmlTDiepBase64, TNNT) values (@Oid, @MST, @xmlTDiepBase64, @TNNT);
