' Tax reports: T13 (the invoice summary table, BTH, signed and sent to T-VAN) and T14 (the personal
' income tax withholding certificate, TNCN, signed, stored and published).
Imports System.Data
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports Newtonsoft.Json.Linq

<Collection("jobs")>
Public Class TaxReportTests
    Private Const Db As String = "NorsavanNORVARIA"
    Private Const Company As String = "TAXRPT"
    ''' <summary>
    ''' Server, user and password joined by "(-_-)!". The short-login tests drop the last part to
    ''' get only two.
    ''' </summary>
    Private Const Auth As String = "127.0.0.1(-_-)!sa(-_-)!sa"
    Private Const ReportURL As String = StandIns.BaseURL & "/api/"
    Private ReadOnly env As StandIns

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor resets shared state before
    ''' every test.
    ''' </summary>
    Public Sub New(env As StandIns)
        Me.env = env
        SyncLock env.Web.SyncRoot
            ' Clearing both lists lets each test assert the exact reports and T-VAN messages of
            ' its own run.
            env.Web.Reports.Clear() : env.Web.Tvan.Clear()
        End SyncLock
        Directory.CreateDirectory(Path.Combine(StandIns.AppDir, "DATA"))
        ' Leftover BTH_ and TNCN_ request files from an earlier failed test would otherwise be
        ' picked up by the next job run. Other .log files in DATA are left alone.
        For Each f In Directory.GetFiles(Path.Combine(StandIns.AppDir, "DATA"), "*.log").Where(Function(x) Path.GetFileName(x).StartsWith("BTH_") OrElse Path.GetFileName(x).StartsWith("TNCN_"))
            File.Delete(f)
        Next
        SeedCompany(Company, "W.VAN")
    End Sub

    ''' <summary>The company's T-VAN settings (gateway: the web stand-in) and its row in the invoice database.</summary>
    Private Shared Sub SeedCompany(id As String, tvanCode As String)
        StandIns.Query("norsavanConfigure", "delete from norsavanCompanyInfo where CmpnID = @c; insert into norsavanCompanyInfo (CmpnID, TaxCode, vname, TvanCode, GvanSiteID, GvanTaxCode, TvanTaxCode, BaseLink, BaseLinkPortList) values (@c, @t, N'CONG TY BAN HANG THU NGHIEM', @v, 'SITE1', '0100000009', '0100000008', 'http://127.0.0.1', '8196')",
                       "@c", id, "@t", StandIns.SellerTaxCode, "@v", tvanCode)
        ' The matching company row in the invoice database, under the same id.
        StandIns.Query(Db, "delete from NorvaRia_CompanyInfo where MerchantID = @c; insert into NorvaRia_CompanyInfo (MerchantID, TaxNumber, MerchantName, FullAddress, Tel, DDanh, CmpnKey) values (@c, @t, N'CONG TY BAN HANG THU NGHIEM', N'1 Phố Huế, Hà Nội', '0241234567', N'Hà Nội', 'KEY01')",
                       "@c", id, "@t", StandIns.SellerTaxCode)
    End Sub

    ''' <summary>A monthly summary table with one plain line and one line that adjusts an earlier invoice.</summary>
    Private Shared Sub SeedSummary(maTDiep As String)
        ' One header row and two detail rows under the same MaTDiep. Row 16 refers to invoice 12
        ' of C25TAA, 12/2024, which T13 expects to find as SHDCLQuan in the sent XML. The details
        ' count of 2 is asserted after the id change.
        StandIns.Query(Db, "insert into TVAN_DLBTongHop (MaTDiep, SBTHDLieu, LKDLieu, KDLieu, LDau, BSLThu, NTBao, HDDIn, LHHoa) values (@m, 1, 'T', '01/2025', 1, 0, '2025-02-05', 0, '1');" &
                       "insert into TVAN_DLBTongHop_Details (MaTDiep, SHDon, NLap, TNMua, MSTNMua, THHDVu, SLuong, TTCThue, TSuat, TgTThue, TgTTToan, TThai) values (@m, '15', '2025-01-20', N'NGUOI MUA', @b, N'Xăng RON 95', 10, 200000, '10%', 20000, 220000, '0');" &
                       "insert into TVAN_DLBTongHop_Details (MaTDiep, SHDon, NLap, TNMua, MSTNMua, THHDVu, SLuong, TTCThue, TSuat, TgTThue, TgTTToan, TThai, LHDCLQuan, KHMSHDCLQuan, KHHDCLQuan, SHDCLQuan, LKDLDChinh, KDLDChinh) values (@m, '16', '2025-01-25', N'NGUOI MUA', @b, N'Dầu DO', 5, 100000, '10%', 10000, 110000, '2', '1', '1', 'C25TAA', '12', 'T', '12/2024')",
                       "@m", maTDiep, "@b", StandIns.BuyerTaxCode)
    End Sub

    ''' <summary>A withholding certificate (number = its number in the sample's range, not yet used).</summary>
    Private Shared Sub SeedCertificate(oid As String, number As String)
        ' The sample is reset to TNCN01, which has one range row tying the number to the OID.
        ' PrivateCode equals the OID, so the published copy can be looked up by it. The e-mail
        ' address makes the job queue a mail request.
        StandIns.Query(Db, "delete from NorvaRia_Samples_ByCompanyinfo where SampleID = 'TNCN01'; insert into NorvaRia_Samples_ByCompanyinfo (SampleID, CmpnID, govSampleSign) values ('TNCN01', @c, 'CTT56');" &
                       "insert into CT_KT_Thue_TNCN (OID, CmpnID, SampleID, InvcSign, InvcCode, InvcDate, CustomerID, PaymObjcCsName, PaymTaxInfo, PaymNational, PaymIsResidentIndi, PaymObjcEmail, PaymAddress, PaymObjcTel, PaymCardNumber, PaymCardIssuer, PaymCardIssuerDate, TypeIncome, TimeOfIncome, TotalTaxable, TotalTaxCalc, TaxAmnt, PrivateCode) " &
                       "values (@o, @c, 'TNCN01', 'CT/25E', @n, '2025-03-10', 'NV01', N'NGUYỄN VĂN AN', '8000000001', N'Việt Nam', 1, 'an.nguyen@example.com', N'12 Lê Lợi', '0912345678', '001085000001', N'Cục CS QLHC', '2020-05-01', N'Tiền lương', N'Tháng 02/2025', 30000000, 15000000, 1250000, @o);" &
                       "insert into Norvaria_Sample_Range (SampleID, SampleNo, OID) values ('TNCN01', @n, @o)",
                       "@o", oid, "@c", Company, "@n", number)
    End Sub

    ''' <summary>Runs a job module's SignProcess as GarlaRen's timer callback does (the modules are Friend).</summary>
    Private Shared Sub RunJob(moduleName As String)
        Try
            ' The modules are Friend, so the module type is found by name in GarlaRen's assembly
            ' (throwOnError True). The shared SignProcess is then invoked with no target and no
            ' arguments.
            GetType(SignTokenEx).Assembly.GetType("GarlaRen." & moduleName, True).GetMethod("SignProcess").Invoke(Nothing, Nothing)
        Catch ex As TargetInvocationException
            ' Rethrowing the inner exception through ExceptionDispatchInfo shows the job's own
            ' exception and stack in the test output instead of the reflection wrapper.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
    End Sub

    Private Function Reports() As String()
        SyncLock env.Web.SyncRoot
            ' Each report becomes "status message", and the array is built inside the lock so
            ' server threads cannot change the list mid-read.
            Return env.Web.Reports.Select(Function(r) r("status").ToString() & " " & r("message").ToString()).ToArray()
        End SyncLock
    End Function

    Private Function TvanMessages() As List(Of JObject)
        SyncLock env.Web.SyncRoot
            ' ToList copies under the lock, so callers can enumerate the messages after the lock
            ' is released.
            Return env.Web.Tvan.ToList()
        End SyncLock
    End Function

    ''' <summary>Checks the signature under holderXPath with SignedXml; returns the signer's subject.</summary>
    Private Shared Function ValidSigner(xml As String, holderXPath As String) As String
        ' Whitespace is kept so the document is checked exactly as signed, because reformatting
        ' would change the digests.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(xml)
        Dim ns As New XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl)
        Dim sx As New SignedXml(doc)
        sx.LoadXml(CType(doc.SelectSingleNode(holderXPath & "/ds:Signature", ns), XmlElement))
        ' The certificate comes from the signature's own KeyInfo. CheckSignature with True checks
        ' only the signature and does not validate the certificate chain.
        Dim cert = CType(sx.KeyInfo.OfType(Of KeyInfoX509Data)().First().Certificates(0), X509Certificate2)
        Assert.True(sx.CheckSignature(cert, True), "signature under " & holderXPath & " does not verify")
        ' Callers look for "MST:" plus the tax code in this subject.
        Return cert.Subject
    End Function

    <Fact>
    Public Sub T13_signs_the_summary_table_sends_it_to_TVAN_and_marks_it_signed()
        ' Eight hex digits from a GUID keep each run's summary table id unique in the shared
        ' database.
        Dim id = "BTH-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedSummary(id)
        ' Fields in order: job, bill code, "DN:" plus tax code, tax code, table id, report base,
        ' report path, login, company. The empty key is the one the job decrypts with here.
        Dim request = StandIns.PutRequest("BTH_t13.log", "", "BTH", "B0", "DN:" & StandIns.SellerTaxCode, StandIns.SellerTaxCode, id, ReportURL, "report/status", Auth, Company)

        RunJob("Sign_BTH")

        ' A handled request file is removed from DATA.
        Assert.False(File.Exists(request))
        Assert.Equal({"RECEIVE OK", "SIGNED OK"}, Reports())
        Dim msg = TvanMessages().Single()
        Assert.Equal("400", msg("MLTDiep").ToString())
        Assert.Contains("MST:" & StandIns.SellerTaxCode, ValidSigner(msg("xmlContent").ToString(), "//TDiep/DLieu/BTHDLieu/DSCKS/NNT"))
        Dim sent As New XmlDocument
        sent.LoadXml(msg("xmlContent").ToString())
        ' The data Id keeps the id as requested, with a "bth-" prefix, even though the message's
        ' OID is the new id.
        Assert.Equal("bth-" & id, sent.SelectSingleNode("//BTHDLieu/DLBTHop/@Id").Value)
        Assert.Equal("12", sent.SelectSingleNode("//DSDLieu/DLieu[SHDon='16']/SHDCLQuan").InnerText)
        ' An ID that does not start with the T-VAN's tax code is replaced by one that does, rows included.
        Dim newId = msg("OID").ToString()
        ' The new id starts with the seeded T-VAN tax code. The header row, both details and the
        ' integration row must all follow it.
        Assert.StartsWith("0100000008", newId)
        Assert.True(CBool(StandIns.Query(Db, "select IsSigned from TVAN_DLBTongHop where MaTDiep = @m", "@m", newId).Rows(0)(0)))
        Assert.Equal(2, StandIns.Query(Db, "select * from TVAN_DLBTongHop_Details where MaTDiep = @m", "@m", newId).Rows.Count)
        Assert.Equal("400", StandIns.Query(Db, "select MLTDiep from TVAN_Request_Integrate where OID = @m", "@m", newId).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub T13_a_failed_send_leaves_the_summary_table_under_its_id_for_the_retry()
        Dim id = "BTH-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedSummary(id)
        ' A T-VAN gateway that does not answer: an error, and the table keeps its id.
        SeedCompany("TAXRPT3", "W.VAN")
        ' Port "1" gives a gateway that does not answer, so the send fails.
        StandIns.Query("norsavanConfigure", "update norsavanCompanyInfo set BaseLinkPortList = '1' where CmpnID = 'TAXRPT3'")
        StandIns.PutRequest("BTH_t13.log", "", "BTH", "B0", "DN:" & StandIns.SellerTaxCode, StandIns.SellerTaxCode, id, ReportURL, "report/status", Auth, "TAXRPT3")
        RunJob("Sign_BTH")
        Assert.StartsWith("ERROR ", Reports().Last())
        ' After the failure, header and details are still under the original id, so a new request
        ' with that id can find them.
        Assert.Equal(1, StandIns.Query(Db, "select * from TVAN_DLBTongHop where MaTDiep = @m", "@m", id).Rows.Count)
        Assert.Equal(2, StandIns.Query(Db, "select * from TVAN_DLBTongHop_Details where MaTDiep = @m", "@m", id).Rows.Count)
        ' The retry, once the gateway answers, is signed and sent.
        StandIns.Query("norsavanConfigure", "update norsavanCompanyInfo set BaseLinkPortList = '8196' where CmpnID = 'TAXRPT3'")
        ' The same id as before: the retry must find the table left by the failure.
        StandIns.PutRequest("BTH_t13.log", "", "BTH", "B0", "DN:" & StandIns.SellerTaxCode, StandIns.SellerTaxCode, id, ReportURL, "report/status", Auth, "TAXRPT3")
        RunJob("Sign_BTH")
        Assert.Equal("SIGNED OK", Reports().Last())
    End Sub

    <Fact>
    Public Sub T13_bad_requests_are_dropped_or_reported_and_the_job_goes_on()
        Dim id = "BTH-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedSummary(id)
        Dim full = {"BTH", "B0", "DN:" & StandIns.SellerTaxCode, StandIns.SellerTaxCode, id, ReportURL, "report/status", Auth, Company}
        ' Too few fields, another job's request, a request under another key: dropped without a report.
        For Each c In {({"", full.Take(8).ToArray()}), ({"", {"TNCN"}.Concat(full.Skip(1)).ToArray()}), ({"other-key", full})}
            Dim request = StandIns.PutRequest("BTH_t13.log", CStr(c(0)), CType(c(1), String()))
            RunJob("Sign_BTH")
            Assert.False(File.Exists(request))
        Next
        Assert.Empty(Reports())
        ' A tax code field without its "DN:" type: RECEIVE only, and the request is removed.
        Dim noType = StandIns.PutRequest("BTH_t13.log", "", full.Take(2).Concat({StandIns.SellerTaxCode}).Concat(full.Skip(3)).ToArray())
        RunJob("Sign_BTH")
        Assert.False(File.Exists(noType))
        Assert.Equal({"RECEIVE OK"}, Reports())
        ' A summary table that does not exist, and a tax code with no certificate: reported as errors.
        StandIns.PutRequest("BTH_t13.log", "", full.Take(4).Concat({"BTH-NONE"}).Concat(full.Skip(5)).ToArray())
        RunJob("Sign_BTH")
        StandIns.PutRequest("BTH_t13.log", "", full.Take(2).Concat({"DN:0109999999"}).Concat(full.Skip(3)).ToArray())
        RunJob("Sign_BTH")
        ' A company whose T-VAN is not W.VAN: signed but not sent.
        SeedCompany("TAXRPT2", "F.VAN")
        ' Company TAXRPT2 has T-VAN code F.VAN, which this job does not send to.
        StandIns.PutRequest("BTH_t13.log", "", full.Take(8).Concat({"TAXRPT2"}).ToArray())
        RunJob("Sign_BTH")

        Dim r = Reports()
        ' Seven reports from four runs: 0 is the "DN:"-less receive, 1–2 the missing table, 3–4
        ' the code with no certificate, 5–6 the F.VAN company. Errors therefore sit at 2, 4 and 6.
        Assert.Equal(7, r.Length)
        Assert.Equal("ERROR NOT FOUND - BTH-NONE - " & Company, r(2))
        Assert.StartsWith("ERROR NO_TOKEN_FOUND", r(4))
        Assert.Equal("ERROR TVAN CONFIG NOT FOUND> TvanCode:F.VAN", r(6))
        ' No case sends anything, not even the signed F.VAN one.
        Assert.Empty(TvanMessages())
        ' None of the failed or dropped requests touched the seeded table, which is still
        ' unsigned.
        Assert.False(CBool(StandIns.Query(Db, "select IsSigned from TVAN_DLBTongHop where MaTDiep = @m", "@m", id).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub T13_short_login_unknown_company_or_empty_bill_code_do_not_stop_the_job()
        Dim id = "BTH-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedSummary(id)
        Dim full = {"BTH", "B0", "DN:" & StandIns.SellerTaxCode, StandIns.SellerTaxCode, id, ReportURL, "report/status", Auth, Company}
        ' Server, user and password not all given: removed without a report.
        Dim request = StandIns.PutRequest("BTH_t13.log", "", full.Take(7).Concat({"127.0.0.1(-_-)!sa", Company}).ToArray())
        RunJob("Sign_BTH")
        Assert.False(File.Exists(request))
        Assert.Empty(Reports())
        ' A company without T-VAN settings: reported as an error.
        StandIns.PutRequest("BTH_t13.log", "", full.Take(8).Concat({"TAXNONE"}).ToArray())
        RunJob("Sign_BTH")
        ' The error names the table id and company joined by "|".
        Assert.Equal({"RECEIVE OK", "ERROR TVAN CONFIG Not FOUND> '" & id & "|TAXNONE'"}, Reports())
        ' An empty bill code: signed as usual.
        request = StandIns.PutRequest("BTH_t13.log", "", {"BTH", ""}.Concat(full.Skip(2)).ToArray())
        RunJob("Sign_BTH")
        Assert.False(File.Exists(request))
        Assert.Equal("SIGNED OK", Reports().Last())
    End Sub

    <Fact>
    Public Sub T14_signs_the_certificate_numbers_stores_and_publishes_it()
        Dim oid = "TNCN-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' A random seven-digit number, padded with zeros (42 becomes "0000042"). Repeated runs
        ' against the same database seldom reuse a number, and the seed does not delete old range
        ' rows.
        Dim number = New Random().Next(1, 9999999).ToString("0000000")
        SeedCertificate(oid, number)
        ' The fourth field is "tncn" here, not a tax code.
        Dim request = StandIns.PutRequest("TNCN_t14.log", "", "TNCN", "T1", "DN:" & StandIns.SellerTaxCode, "tncn", oid, ReportURL, "report/status", Auth, Company)

        RunJob("Sign_TNCN")

        Assert.False(File.Exists(request))
        Assert.Equal({"RECEIVE OK", "SIGNED OK"}, Reports())
        Dim row = StandIns.Query(Db, "select Invc_signed, SignUser, Invc_IsDelete from CT_KT_Thue_TNCN where OID = @o", "@o", oid).Rows(0)
        Assert.True(CBool(row("Invc_signed")))
        Assert.Equal("APPCLIENT", row("SignUser"))
        ' Signing marks the certificate's number in its range as used.
        Assert.True(CBool(StandIns.Query(Db, "select SampleActive from Norvaria_Sample_Range where SampleID = 'TNCN01' and SampleNo = @n", "@n", number).Rows(0)(0)))
        Dim stored = StandIns.Query(Db, "select InvcContent from Norvaria_SignedInvc where OID = @o", "@o", oid).Rows(0)(0).ToString()
        ' The signed copy is stored as Base64 of the UTF-8 XML.
        Dim xml = Text.Encoding.UTF8.GetString(Convert.FromBase64String(stored))
        Assert.Contains("MST:" & StandIns.SellerTaxCode, ValidSigner(xml, "//CTu/DSCKS/TCTTNhap"))
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        ' The signed XML carries the range number as SCTu, and TChat "0" for a normal certificate.
        Assert.Equal(number, doc.SelectSingleNode("//CTu/DLCTu/TTChung/SCTu").InnerText)
        Assert.Equal("0", doc.SelectSingleNode("//CTu/DLCTu/TTChung/TChat").InnerText)
        ' The public copy, found by PrivateCode (the OID), must be byte-for-byte the stored
        ' content.
        Assert.Equal(stored, StandIns.Query("NorsavanControlNORVARIA", "select InvcContent from Norvaria_PublicInvoice where PrivateCode = @o", "@o", oid).Rows(0)(0).ToString())
        ' The employee has an e-mail address: the mail request is queued.
        Assert.Equal(1, StandIns.Query(Db, "select ID from Norvaria_Request where OID = @o and ValuExc = '22'", "@o", oid).Rows.Count)
    End Sub

    <Fact>
    Public Sub T14_signs_certificates_whose_payee_has_no_address_or_no_phone()
        For Each column In {"PaymAddress", "PaymObjcTel"}
            Dim oid = "TNCN-" & Guid.NewGuid().ToString("N").Substring(0, 8)
            SeedCertificate(oid, New Random().Next(1, 9999999).ToString("0000000"))
            ' One column at a time is set to null, so each certificate lacks exactly one field.
            StandIns.Query(Db, "update CT_KT_Thue_TNCN set " & column & " = null where OID = @o", "@o", oid)
            StandIns.PutRequest("TNCN_t14.log", "", "TNCN", "T1", "DN:" & StandIns.SellerTaxCode, "tncn", oid, ReportURL, "report/status", Auth, Company)
            RunJob("Sign_TNCN")
        Next
        ' Two runs each give a receive and a signed report, in order.
        Assert.Equal({"RECEIVE OK", "SIGNED OK", "RECEIVE OK", "SIGNED OK"}, Reports())
    End Sub

    <Fact>
    Public Sub T14_cancel_request_marks_the_certificate_deleted_in_the_signed_copy_and_the_row()
        Dim oid = "TNCN-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedCertificate(oid, New Random().Next(1, 9999999).ToString("0000000"))
        ' A tenth field, "cancel", turns the request into a cancellation.
        StandIns.PutRequest("TNCN_t14.log", "", "TNCN", "T1", "DN:" & StandIns.SellerTaxCode, "tncn", oid, ReportURL, "report/status", Auth, Company, "cancel")

        RunJob("Sign_TNCN")

        Assert.Equal({"RECEIVE OK", "SIGNED OK"}, Reports())
        Dim row = StandIns.Query(Db, "select Invc_signed, Invc_IsDelete, Invc_CancelDate from CT_KT_Thue_TNCN where OID = @o", "@o", oid).Rows(0)
        Assert.True(CBool(row("Invc_signed")) AndAlso CBool(row("Invc_IsDelete")))
        Assert.IsType(Of DateTime)(row("Invc_CancelDate"))
        Dim xml = Text.Encoding.UTF8.GetString(Convert.FromBase64String(StandIns.Query(Db, "select InvcContent from Norvaria_SignedInvc where OID = @o", "@o", oid).Rows(0)(0).ToString()))
        ValidSigner(xml, "//CTu/DSCKS/TCTTNhap")
        ' The re-signed copy carries TChat 7 instead of the 0 of a normal signing.
        Assert.Contains("<TChat>7</TChat>", xml)
    End Sub

    <Fact>
    Public Sub T14_short_request_or_unknown_certificate_ends_without_signing_and_the_job_goes_on()
        ' Eight fields (no company): dropped without a report; the job returns for the next request.
        Dim request = StandIns.PutRequest("TNCN_t14.log", "", "TNCN", "T1", "DN:" & StandIns.SellerTaxCode, "tncn", "TNCN-X", ReportURL, "report/status", Auth)
        RunJob("Sign_TNCN")
        Assert.False(File.Exists(request))
        Assert.Empty(Reports())
        ' A certificate that does not exist: received, then an error.
        request = StandIns.PutRequest("TNCN_t14.log", "", "TNCN", "T1", "DN:" & StandIns.SellerTaxCode, "tncn", "TNCN-NONE", ReportURL, "report/status", Auth, Company)
        RunJob("Sign_TNCN")
        Assert.False(File.Exists(request))
        ' The unknown certificate gives an error report whose message is empty, hence "ERROR "
        ' with its trailing space.
        Assert.Equal({"RECEIVE OK", "ERROR "}, Reports())
        Assert.Equal(0, StandIns.Query(Db, "select OID from Norvaria_SignedInvc where OID = 'TNCN-NONE'").Rows.Count)
    End Sub

    <Fact>
    Public Sub T14_short_login_unknown_merchant_or_empty_template_do_not_stop_the_job()
        Dim oid = "TNCN-" & Guid.NewGuid().ToString("N").Substring(0, 8)
        SeedCertificate(oid, New Random().Next(1, 9999999).ToString("0000000"))
        Dim full = {"TNCN", "T1", "DN:" & StandIns.SellerTaxCode, "tncn", oid, ReportURL, "report/status", Auth, Company}
        ' Server, user and password not all given: removed without a report.
        Dim request = StandIns.PutRequest("TNCN_t14.log", "", full.Take(7).Concat({"127.0.0.1(-_-)!sa", Company}).ToArray())
        RunJob("Sign_TNCN")
        Assert.False(File.Exists(request))
        Assert.Empty(Reports())
        ' A merchant without T-VAN settings: reported as an error.
        StandIns.PutRequest("TNCN_t14.log", "", full.Take(8).Concat({"TAXNONE"}).ToArray())
        RunJob("Sign_TNCN")
        ' The error names the certificate OID and company joined by "|".
        Assert.Equal({"RECEIVE OK", "ERROR TVAN CONFIG Not FOUND> '" & oid & "|TAXNONE'"}, Reports())
        ' An empty template field: signed as usual.
        StandIns.PutRequest("TNCN_t14.log", "", {"TNCN", ""}.Concat(full.Skip(2)).ToArray())
        RunJob("Sign_TNCN")
        Assert.Equal("SIGNED OK", Reports().Last())
    End Sub
End Class
