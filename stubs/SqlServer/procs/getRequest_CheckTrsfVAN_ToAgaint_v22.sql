-- Stand-in for Microsoft SQL Server: procedure getRequest_CheckTrsfVAN_ToAgaint_v22 (NorsavanNORVARIA). Queues an invoice whose
-- message id could not be stored, to be sent to the T-VAN again.
CREATE PROCEDURE getRequest_CheckTrsfVAN_ToAgaint_v22 @OID nvarchar(50), @Flag int = 0
AS
insert into TVAN_Request_Integrate (OID, MTDiep, MLTDiep) values (@OID, '', 'again');
