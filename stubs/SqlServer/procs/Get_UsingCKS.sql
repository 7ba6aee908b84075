-- Stand-in for Microsoft SQL Server: procedure Get_UsingCKS (a company's T-VAN database). Serial numbers of the certificates a tax
-- number registered with the tax authority (its 01/ĐKTĐ-HĐĐT registrations).
CREATE PROCEDURE Get_UsingCKS @MST nvarchar(20)
AS
select t.Seri from TVAN_Declaration d join TVAN_Declaration_TokenInfo t on t.OID = d.OID where d.MST = @MST;
