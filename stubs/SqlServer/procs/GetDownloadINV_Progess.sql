-- Stand-in for Microsoft SQL Server: procedure GetDownloadINV_Progess (NorsavanNORVARIA). Records an invoice written out by a download request.
CREATE PROCEDURE GetDownloadINV_Progess @SectionID nvarchar(100), @InvcCode nvarchar(20)
AS
insert into Norvaria_DownloadProgress (SectionID, InvcCode) values (@SectionID, @InvcCode);
