-- Stand-in for Microsoft SQL Server: procedure Ins_Request_IntegrateTVAN (NorsavanNORVARIA). Queues an invoice whose tax-authority code
-- could not be read yet, with its message id, for a later lookup.
CREATE PROCEDURE Ins_Request_IntegrateTVAN @OID nvarchar(50)
AS
insert into TVAN_Request_Integrate (OID, MTDiep, MLTDiep) select OID, MTDiep, '200' from Norvaria_Invoices where OID = @OID;
