' Tax declarations: T11 (registration form 01/ĐKTĐ-HĐĐT, read and stored through the T-VAN database's
' WSDL calls) and T12 (error notice 04/SS-HĐĐT from the invoice database), both posted to the T-VAN.
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports Newtonsoft.Json.Linq

<Collection("jobs")>
Public Class DeclarationTests
    ''' <summary>
    ''' The company id that requests pass as their ninth field. The constructor gives it T-VAN
    ''' settings and a company row, so a request naming any other id reaches the job without that
    ''' setup.
    ''' </summary>
    Private Const Company As String = "TAX1CMP"
    ''' <summary>
    ''' Stored as the company's T-VAN tax code. The T12 signing test checks that the notice's new
    ''' message id begins with it.
    ''' </summary>
    Private Const TvanTaxCode As String = "0100000008"
    Private Const ReportURL As String = StandIns.BaseURL & "/api/report"
    ''' <summary>
    ''' Server, user and password joined by "(-_-)!". The "short login" tests replace it with only
    ''' the first two parts to get the case where they are not all given.
    ''' </summary>
    Private Const DbFields As String = "127.0.0.1(-_-)!sa(-_-)!sa"
    Private ReadOnly env As StandIns

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this setup runs before every test. Each insert
    ''' is preceded by a delete of the same CmpnID or MerchantID so that repeated runs do not
    ''' collide.
    ''' </summary>
    Public Sub New(env As StandIns)
        Me.env = env
        ' The company's T-VAN settings: the W.VAN gateway is the web stand-in, whose WSDL reaches its T-VAN database.
        StandIns.Query("norsavanConfigure", "delete from norsavanCompanyInfo where CmpnID = @c; insert into norsavanCompanyInfo (CmpnID, TaxCode, TvanCode, GvanSiteID, GvanTaxCode, TvanTaxCode, BaseLink, BaseLinkPortList) values (@c, @t, 'W.VAN', 'SITE01', '0100000009', @v, @l, '')",
                       "@c", Company, "@t", StandIns.SellerTaxCode, "@v", TvanTaxCode, "@l", StandIns.BaseURL)
        ' The invoice database's row for the same company id, holding the company name and the
        ' seller's tax code.
        StandIns.Query("NorsavanNORVARIA", "delete from NorvaRia_CompanyInfo where MerchantID = @c; insert into NorvaRia_CompanyInfo (MerchantID, MerchantName, TaxNumber) values (@c, N'CONG TY BAN HANG THU NGHIEM', @t)",
                       "@c", Company, "@t", StandIns.SellerTaxCode)
    End Sub

    ''' <summary>Runs a job module's SignProcess as its timer does (the modules are Friend in GarlaRen.exe).</summary>
    Private Shared Sub SignProcess(moduleName As String)
        ' Looks the module up by name in the assembly that holds SignTokenEx and calls its
        ' parameterless Shared SignProcess. The two Nothing arguments work only for a Shared
        ' method with no parameters. An exception inside arrives wrapped in a
        ' TargetInvocationException.
        GetType(Global.GarlaRen.SignTokenEx).Assembly.GetType("GarlaRen." & moduleName).GetMethod("SignProcess").Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Joins "status:message" for each report of processName, in list order, with "|", e.g.
    ''' "RECEIVE:OK|SIGNED:OK". It returns "" when there is none, which is how the tests prove a
    ''' request was dropped without a report.
    ''' </summary>
    Private Function StatusesOf(processName As String) As String
        SyncLock env.Web.SyncRoot
            Return String.Join("|", env.Web.Reports.Where(Function(r) r("processName")?.ToString() = processName).Select(Function(r) r("status").ToString() & ":" & r("message").ToString()))
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the last recorded T-VAN message that find accepts, or Nothing if none does. The
    ''' tests rely on Nothing to prove that nothing was posted.
    ''' </summary>
    Private Function TvanMessage(find As Func(Of JObject, Boolean)) As JObject
        SyncLock env.Web.SyncRoot
            Return env.Web.Tvan.LastOrDefault(find)
        End SyncLock
    End Function

    ''' <summary>Checks the signature under holderXPath with the certificate it carries; returns that certificate's subject.</summary>
    Private Shared Function VerifiedSigner(xml As String, holderXPath As String) As String
        ' Whitespace is kept because the signature's digest covers the exact text. Letting the
        ' parser normalise it would make CheckSignature fail on a valid signature.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(xml)
        Dim sx As New SignedXml(doc)
        ' The Signature element is matched by local name, so it is found whatever namespace prefix
        ' it carries.
        sx.LoadXml(CType(doc.SelectSingleNode(holderXPath & "/*[local-name()='Signature']"), XmlElement))
        ' Takes the first certificate of the first X509Data in the signature's KeyInfo. First
        ' throws when there is none, which fails the test.
        Dim cert = sx.KeyInfo.OfType(Of KeyInfoX509Data)().First().Certificates(0)
        ' With True as the second argument, only the signature is checked and the certificate
        ' chain is not validated. This lets a test certificate pass.
        Assert.True(sx.CheckSignature(cert, True), "signature under " & holderXPath)
        Return cert.Subject
    End Function

    ''' <summary>
    ''' Seeds one registration form with one certificate row. Its Seri "5A0B" is what the signing
    ''' test expects to find in the posted message. Rows under the same OID are deleted first.
    ''' </summary>
    Private Shared Sub SeedDeclaration(oid As String)
        StandIns.Query("NorsavanTVAN", "delete from TVAN_Declaration where OID = @o; delete from TVAN_Declaration_TokenInfo where OID = @o;" &
                       "insert into TVAN_Declaration (OID, TNNT, MST, CQTQLy, MCQTQLy, NLHe, DCLHe, DDanh, NLap, HTHDon, CMaTuMayTT, HTGDLHDDT, PThuc, LHDSDung) values (@o, N'CONG TY BAN HANG THU NGHIEM', @t, N'Chi cục Thuế Quận 1', '10101', N'Nguyễn Văn A', N'1 Đường A', N'Hà Nội', '2026-12-15', 'CMa', 1, 'CDLTTDCQT', 'CDDu', 'HDGTGT');" &
                       "insert into TVAN_Declaration_TokenInfo (OID, TTChuc, Seri, TNgay, DNgay) values (@o, N'CA THU NGHIEM', '5A0B', '2026-12-14', '2027-12-14')",
                       "@o", oid, "@t", StandIns.SellerTaxCode)
    End Sub

    ''' <summary>
    ''' Seeds one error notice with one invoice line. The reason carries the id, so the posted
    ''' notice can be found by its text even though its id changes when it is signed.
    ''' </summary>
    Private Shared Sub SeedNotice(id As String, reason As String)
        StandIns.Query("NorsavanNORVARIA", "insert into TVAN_TBHDSaiSot (MaTDiep, LoaiTB, MaCQT, TenCQT, DDanh, NTBao) values (@i, '1', '10101', N'Chi cục Thuế Quận 1', N'Hà Nội', '2026-12-15');" &
                       "insert into TVAN_TBHDSaiSot_Details (MaTDiep, MCQTCap, KHMSHDon, KHHDon, SHDon, NgayHD, LDo) values (@i, '00ABC', '1', 'C26TAA', '12', '2026-12-10', @r)",
                       "@i", id, "@r", reason)
    End Sub

    <Fact>
    Public Sub T11_signs_the_registration_posts_it_to_the_tvan_and_stores_it()
        ' "TK-" plus the first 8 hex digits of a new Guid, e.g. "TK-3f9a0c1e", so each test has
        ' its own rows and its own process name.
        Dim oid = "TK-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedDeclaration(oid)
        ' The request fields, in order: command, sign status, "DN:" plus the tax code that selects
        ' the certificate, process name, form id, report URL, status field name, login and
        ' company. The empty key is the one the job accepts.
        Dim request = StandIns.PutRequest("DKTD_HDDT_01_" & oid & ".log", "", "DKTD_HDDT_01", "1", "DN:" & StandIns.SellerTaxCode, "TK01-" & oid, oid, ReportURL, "sign_status", DbFields, Company)

        ' One call handles the waiting request synchronously, so its effects can be checked
        ' straight after.
        SignProcess("Sign_DKTD_HDDT_01")

        ' A handled request file is removed.
        Assert.False(File.Exists(request))
        Assert.Equal("RECEIVE:OK|SIGNED:OK", StatusesOf("TK01-" & oid))
        Dim msg = TvanMessage(Function(t) t("OID").ToString() = oid)
        Assert.Equal("postToKhai", msg("route").ToString())
        ' Message type 100 for the registration form, against 300 for the error notice.
        Assert.Equal("100", msg("MLTDiep").ToString())
        Dim tdiep As New XmlDocument
        tdiep.LoadXml(msg("xmlContent").ToString())
        Assert.Equal("CONG TY BAN HANG THU NGHIEM", tdiep.SelectSingleNode("//TDiep/DLieu/TKhai/DLTKhai/TTChung/TNNT").InnerText)
        Assert.Equal("5A0B", tdiep.SelectSingleNode("//TKhai/DLTKhai/NDTKhai/DSCTSSDung/CTS/Seri").InnerText)
        ' The seller's signature sits under the NNT holder of the form's DSCKS.
        Assert.Contains("MST:" & StandIns.SellerTaxCode, VerifiedSigner(msg("xmlContent").ToString(), "//TDiep/DLieu/TKhai/DSCKS/NNT"))
        ' The T-VAN database keeps the signed form and the message id; the invoice database queues the follow-up.
        Dim stored = StandIns.Query("NorsavanTVAN", "select xmlTDiepBase64, MST from TVAN_PublicInfo where Oid = @o", "@o", oid).Rows(0)
        Assert.Equal(StandIns.SellerTaxCode, stored("MST"))
        ' Decoding the stored UTF-8 can leave a U+FEFF mark before the root element. It is trimmed
        ' so LoadXml starts at the root. The stored form has TKhai as its root, without the TDiep
        ' wrapper.
        VerifiedSigner(System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(stored("xmlTDiepBase64").ToString())).TrimStart(ChrW(&HFEFF)), "/TKhai/DSCKS/NNT")
        Dim guidValue = StandIns.Query("NorsavanTVAN", "select Guid from TVAN_Declaration where OID = @o", "@o", oid).Rows(0)(0).ToString()
        ' The posted message id is "V" followed by the Guid column of the declaration row.
        Assert.Equal("V" & guidValue, msg("MTDiep").ToString())
        ' The follow-up row stores the bare Guid, without the "V", as its MTDiep.
        Assert.Equal(1, StandIns.Query("NorsavanNORVARIA", "select * from TVAN_Request_Integrate where OID = @o and MTDiep = @g and MLTDiep = '100'", "@o", oid, "@g", guidValue).Rows.Count)
    End Sub

    <Fact>
    Public Sub T11_bad_requests_end_without_posting_and_the_next_one_runs()
        Dim oid = "TK-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedDeclaration(oid)
        ' Nine fields: command, sign status, certificate selector, process name, form id, report
        ' URL, status field name, login and company. The cases below are built by trimming or
        ' replacing parts of this array.
        Dim fields = {"DKTD_HDDT_01", "1", "DN:" & StandIns.SellerTaxCode, "TK01-" & oid, oid, ReportURL, "sign_status", DbFields, Company}
        ' Eight fields (no company id), then a file under another key: both are dropped unreported.
        Dim request = StandIns.PutRequest("DKTD_HDDT_01_" & oid & ".log", "", fields.Take(8).ToArray())
        SignProcess("Sign_DKTD_HDDT_01")
        Assert.False(File.Exists(request))
        ' All nine fields are present, but the file is written under a key other than the empty
        ' one the job reads with.
        request = StandIns.PutRequest("DKTD_HDDT_01_" & oid & ".log", "other-key", fields)
        SignProcess("Sign_DKTD_HDDT_01")
        Assert.False(File.Exists(request))
        ' "" shows that neither dropped request produced a report.
        Assert.Equal("", StatusesOf("TK01-" & oid))
        ' A form the T-VAN database doesn't hold, and a tax code with no certificate.
        For Each c In {({"TK-NONE", "DN:" & StandIns.SellerTaxCode, "ERROR:DATA_OID_NOTFOUND"}), ({oid, "DN:0100000099", "ERROR:TOKEN_NOT_FOUND"})}
            request = StandIns.PutRequest("DKTD_HDDT_01_" & oid & ".log", "", "DKTD_HDDT_01", "1", c(1), "TK01-" & c(0), c(0), ReportURL, "sign_status", DbFields, Company)
            SignProcess("Sign_DKTD_HDDT_01")
            Assert.False(File.Exists(request))
            Assert.Equal("RECEIVE:OK|" & c(2), StatusesOf("TK01-" & c(0)))
        Next
        ' No message was posted for the seeded form: the missing certificate stopped the job
        ' before it posted anything.
        Assert.Null(TvanMessage(Function(t) t("OID").ToString() = oid))
        Assert.Equal(0, StandIns.Query("NorsavanTVAN", "select * from TVAN_PublicInfo where Oid = @o", "@o", oid).Rows.Count)
    End Sub

    <Fact>
    Public Sub T11_no_company_short_login_unknown_company_or_empty_status_do_not_stop_the_job()
        Dim oid = "TK-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedDeclaration(oid)
        Dim fields = {"DKTD_HDDT_01", "1", "DN:" & StandIns.SellerTaxCode, "TK01-" & oid, oid, ReportURL, "sign_status", DbFields, Company}
        ' An empty company id, or server, user and password not all given: removed without a report.
        For Each f In {fields.Take(8).Concat({""}).ToArray(), fields.Take(7).Concat({"127.0.0.1(-_-)!sa", Company}).ToArray()}
            Dim request = StandIns.PutRequest("DKTD_HDDT_01_" & oid & ".log", "", f)
            SignProcess("Sign_DKTD_HDDT_01")
            Assert.False(File.Exists(request))
        Next
        Assert.Equal("", StatusesOf("TK01-" & oid))
        ' A company without T-VAN settings: reported as an error.
        StandIns.PutRequest("DKTD_HDDT_01_" & oid & ".log", "", fields.Take(8).Concat({"TAXNONE"}).ToArray())
        SignProcess("Sign_DKTD_HDDT_01")
        Assert.Equal("RECEIVE:OK|ERROR:TVAN CONFIG Not FOUND> '" & oid & "|TAXNONE'", StatusesOf("TK01-" & oid))
        ' An empty sign status: signed as usual.
        StandIns.PutRequest("DKTD_HDDT_01_" & oid & ".log", "", {"DKTD_HDDT_01", ""}.Concat(fields.Skip(2)).ToArray())
        SignProcess("Sign_DKTD_HDDT_01")
        ' EndsWith is used because the TAXNONE reports come first in the same process, making the
        ' whole string "RECEIVE:OK|ERROR:...|RECEIVE:OK|SIGNED:OK".
        Assert.EndsWith("|RECEIVE:OK|SIGNED:OK", StatusesOf("TK01-" & oid))
    End Sub

    <Fact>
    Public Sub T12_signs_the_error_notice_posts_it_under_a_tvan_id_and_marks_it_signed()
        Dim id = "TB-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedNotice(id, "Sai tên người mua " & id)
        Dim request = StandIns.PutRequest("TB04_TBSS_" & id & ".log", "", "TB04_TBSS", "1", "DN:" & StandIns.SellerTaxCode, "TB04-" & id, id, ReportURL, "sign_status", DbFields, Company)

        SignProcess("Sign_TB04_TBSS")

        Assert.False(File.Exists(request))
        Assert.Equal("RECEIVE:OK|SIGNED:OK", StatusesOf("TB04-" & id))
        ' The notice is found by its reason text, because signing gives it a new id.
        Dim msg = TvanMessage(Function(t) t("xmlContent").ToString().Contains("Sai tên người mua " & id))
        Assert.Equal("postKBHoaDon_SaiSot", msg("route").ToString())
        Assert.Equal("300", msg("MLTDiep").ToString())
        Dim tdiep As New XmlDocument
        tdiep.LoadXml(msg("xmlContent").ToString())
        ' MSo carries the form number of the error notice.
        Assert.Equal("04/SS-HĐĐT", tdiep.SelectSingleNode("//TDiep/DLieu/TBao/DLTBao/MSo").InnerText)
        Assert.Equal("C26TAA", tdiep.SelectSingleNode("//TBao/DLTBao/DSHDon/HDon/KHHDon").InnerText)
        Assert.Contains("MST:" & StandIns.SellerTaxCode, VerifiedSigner(msg("xmlContent").ToString(), "//TDiep/DLieu/TBao/DSCKS/NNT"))
        ' The notice took a message id that starts with the T-VAN's tax code, in both tables, and is marked signed.
        Dim newId = msg("OID").ToString()
        Assert.StartsWith(TvanTaxCode, newId)
        Assert.Equal("V" & newId, msg("MTDiep").ToString())
        ' The notice and its detail row now sit under the new id, and the notice is flagged
        ' signed.
        Assert.True(CBool(StandIns.Query("NorsavanNORVARIA", "select IsSigned from TVAN_TBHDSaiSot where MaTDiep = @i", "@i", newId).Rows(0)(0)))
        Assert.Equal(1, StandIns.Query("NorsavanNORVARIA", "select * from TVAN_TBHDSaiSot_Details where MaTDiep = @i", "@i", newId).Rows.Count)
        ' No row is left under the seeded id: the notice was moved, not copied.
        Assert.Equal(0, StandIns.Query("NorsavanNORVARIA", "select * from TVAN_TBHDSaiSot where MaTDiep = @i", "@i", id).Rows.Count)
        ' Unlike T11, the follow-up row uses the new id for both OID and MTDiep.
        Assert.Equal(1, StandIns.Query("NorsavanNORVARIA", "select * from TVAN_Request_Integrate where OID = @i and MTDiep = @i and MLTDiep = '300'", "@i", newId).Rows.Count)
    End Sub

    <Fact>
    Public Sub T12_a_failed_send_leaves_the_notice_under_its_id()
        Dim id = "TB-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedNotice(id, "Sai số hóa đơn " & id)
        ' A T-VAN gateway that does not answer: an error, and the notice keeps its id.
        StandIns.Query("norsavanConfigure", "delete from norsavanCompanyInfo where CmpnID = 'TAX1DOWN'; insert into norsavanCompanyInfo (CmpnID, TaxCode, TvanCode, GvanSiteID, GvanTaxCode, TvanTaxCode, BaseLink, BaseLinkPortList) values ('TAX1DOWN', @t, 'W.VAN', 'SITE01', '0100000009', @v, 'http://127.0.0.1:1', '')",
                       "@t", StandIns.SellerTaxCode, "@v", TvanTaxCode)
        StandIns.Query("NorsavanNORVARIA", "delete from NorvaRia_CompanyInfo where MerchantID = 'TAX1DOWN'; insert into NorvaRia_CompanyInfo (MerchantID, MerchantName, TaxNumber) values ('TAX1DOWN', N'CONG TY BAN HANG THU NGHIEM', @t)", "@t", StandIns.SellerTaxCode)
        StandIns.PutRequest("TB04_TBSS_" & id & ".log", "", "TB04_TBSS", "1", "DN:" & StandIns.SellerTaxCode, "TB04-" & id, id, ReportURL, "sign_status", DbFields, "TAX1DOWN")
        SignProcess("Sign_TB04_TBSS")
        ' Only the prefix is checked, since the error text comes from the failed connection.
        Assert.StartsWith("RECEIVE:OK|ERROR:", StatusesOf("TB04-" & id))
        ' The notice and its detail row still sit under the seeded id; the move seen in the
        ' signing test did not happen.
        Assert.Equal(1, StandIns.Query("NorsavanNORVARIA", "select * from TVAN_TBHDSaiSot where MaTDiep = @i", "@i", id).Rows.Count)
        Assert.Equal(1, StandIns.Query("NorsavanNORVARIA", "select * from TVAN_TBHDSaiSot_Details where MaTDiep = @i", "@i", id).Rows.Count)
    End Sub

    <Fact>
    Public Sub T12_bad_requests_end_without_posting_and_leave_the_notice_unsigned()
        Dim id = "TB-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedNotice(id, "Sai địa chỉ " & id)
        ' Ten fields: the company id is missing.
        Dim request = StandIns.PutRequest("TB04_TBSS_" & id & ".log", "", "TB04_TBSS", "1", "DN:" & StandIns.SellerTaxCode, "TB04-" & id, id, ReportURL, "sign_status", DbFields)
        SignProcess("Sign_TB04_TBSS")
        Assert.False(File.Exists(request))
        ' This request is renamed with a ".done" extension rather than deleted.
        Assert.True(File.Exists(Path.ChangeExtension(request, ".done")))
        Assert.Equal("", StatusesOf("TB04-" & id))
        ' A notice the invoice database doesn't hold, and a tax code with no certificate.
        For Each c In {({"TB-NONE", "DN:" & StandIns.SellerTaxCode, "ERROR:NOT FOUND - TB-NONE - " & Company}), ({id, "DN:0100000099", "ERROR:NO_TOKEN_FOUND"})}
            request = StandIns.PutRequest("TB04_TBSS_" & id & ".log", "", "TB04_TBSS", "1", c(1), "TB04-" & c(0), c(0), ReportURL, "sign_status", DbFields, Company)
            SignProcess("Sign_TB04_TBSS")
            Assert.False(File.Exists(request))
            Assert.StartsWith("RECEIVE:OK|" & c(2), StatusesOf("TB04-" & c(0)))
        Next
        Assert.Null(TvanMessage(Function(t) t("xmlContent").ToString().Contains("Sai địa chỉ " & id)))
        ' The seeded notice is still unsigned under its own id.
        Assert.False(CBool(StandIns.Query("NorsavanNORVARIA", "select IsSigned from TVAN_TBHDSaiSot where MaTDiep = @i", "@i", id).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub T12_short_login_unknown_company_or_empty_adjust_type_do_not_stop_the_job()
        Dim id = "TB-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedNotice(id, "Sai mã số thuế " & id)
        Dim fields = {"TB04_TBSS", "1", "DN:" & StandIns.SellerTaxCode, "TB04-" & id, id, ReportURL, "sign_status", DbFields, Company}
        ' Server, user and password not all given: removed without a report.
        Dim request = StandIns.PutRequest("TB04_TBSS_" & id & ".log", "", fields.Take(7).Concat({"127.0.0.1(-_-)!sa", Company}).ToArray())
        SignProcess("Sign_TB04_TBSS")
        Assert.False(File.Exists(request))
        Assert.Equal("", StatusesOf("TB04-" & id))
        ' A company without T-VAN settings: reported as an error.
        StandIns.PutRequest("TB04_TBSS_" & id & ".log", "", fields.Take(8).Concat({"TAXNONE"}).ToArray())
        SignProcess("Sign_TB04_TBSS")
        Assert.Equal("RECEIVE:OK|ERROR:TVAN CONFIG Not FOUND> '" & id & "|TAXNONE'", StatusesOf("TB04-" & id))
        ' An empty adjust type: signed as usual.
        StandIns.PutRequest("TB04_TBSS_" & id & ".log", "", {"TB04_TBSS", ""}.Concat(fields.Skip(2)).ToArray())
        SignProcess("Sign_TB04_TBSS")
        ' Earlier reports of the same process come first, so only the end is checked.
        Assert.EndsWith("|SIGNED:OK", StatusesOf("TB04-" & id))
    End Sub
End Class
