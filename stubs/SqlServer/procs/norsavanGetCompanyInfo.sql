-- Stand-in for Microsoft SQL Server: procedure norsavanGetCompanyInfo (norsavanConfigure). A company's T-VAN settings.
CREATE PROCEDURE norsavanGetCompanyInfo @CmpnID nvarchar(20)
AS
select CmpnID, TaxCode, vname, TvanCode, GvanSiteID, GvanTaxCode, TvanTaxCode, BaseDbCn, BaseLink, BaseLinkPortList, MTT_BaseLink, MTT_PortList, ParentSite
  from norsavanCompanyInfo where CmpnID = @CmpnID;
