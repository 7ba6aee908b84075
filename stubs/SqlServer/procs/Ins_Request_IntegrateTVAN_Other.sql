-- Stand-in for Microsoft SQL Server: procedure Ins_Request_IntegrateTVAN_Other (NorsavanNORVARIA). Queues a posted message of another
-- kind (@MLTDiep 100 registration, 300 error notice, 400 summary table) for follow-up.
CREATE PROCEDURE Ins_Request_IntegrateTVAN_Other @OID nvarchar(50), @MTDiep nvarchar(50), @MLTDiep nvarchar(10)
AS
insert into TVAN_Request_Integrate (OID, MTDiep, MLTDiep) values (@OID, @MTDiep, @MLTDiep);
