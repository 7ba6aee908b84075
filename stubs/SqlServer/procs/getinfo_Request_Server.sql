-- Stand-in for Microsoft SQL Server: procedure getinfo_Request_Server (NorsavanNORVARIA). Table 0: the request (OID, ValuExc) is
-- still queued; table 1: it was already answered once.
CREATE PROCEDURE getinfo_Request_Server @OID nvarchar(50), @Valu int
AS
select ID from Norvaria_Request where OID = @OID and ValuExc = @Valu;
select ID from Norvaria_Response where OID = @OID and ValuExc = @Valu;
