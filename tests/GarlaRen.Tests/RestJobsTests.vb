' Jobs that talk to the web service only: T10 (PDF e-contract signed through the PdfSigner form),
' T15 (invoice files exported through the web service) and T16 (certificate check).
Imports Newtonsoft.Json.Linq

''' <summary>
''' Each test seeds env.Web (contract PDFs, XSLTs, invoice files), drops a request file with
''' StandIns.PutRequest, runs one pass of the job, then checks that the file was consumed and
''' inspects what was uploaded, written to disk or reported. Bad requests (too few fields, another
''' key, an unknown tax code or prefix) must be deleted with nothing changed and no report sent.
''' Reports are read back per processName through ReportsOf while holding env.Web.SyncRoot.
''' </summary>
<Collection("jobs")>
Public Class RestJobsTests
    Private ReadOnly env As StandIns

    Public Sub New(env As StandIns)
        Me.env = env
    End Sub

    Private Function ReportsOf(processName As String) As List(Of JObject)
        SyncLock env.Web.SyncRoot
            ' Reports without a processName are skipped by the ?. operator.
            Return env.Web.Reports.Where(Function(r) r("processName")?.ToString() = processName).ToList()
        End SyncLock
    End Function

    Private Function SeedContract(oid As String) As Byte()
        ' A one-page PDF made from HTML, named after the contract OID.
        Dim pdf = WebServiceStub.TextPdf.FromHtml("<h1>HOP DONG " & oid & "</h1><p>Ben A - Ben B</p>")
        SyncLock env.Web.SyncRoot
            env.Web.Contracts(oid) = pdf
        End SyncLock
        ' The stored bytes are returned so a test can compare them with what the web service holds
        ' later.
        Return pdf
    End Function

    ''' <summary>Signature field name -> signer subject, for the signatures that verify.</summary>
    Private Shared Function ValidSignatures(pdf As Byte()) As Dictionary(Of String, String)
        Dim rd As New iTextSharp.text.pdf.PdfReader(pdf)
        ' Only signatures whose Verify passes are kept, keyed by field name; ToDictionary builds
        ' the result before the reader is closed.
        Dim result = rd.AcroFields.GetSignatureNames().Select(Function(n) New With {n, .pk = rd.AcroFields.VerifySignature(n)}).
            Where(Function(s) s.pk.Verify()).ToDictionary(Function(s) s.n, Function(s) s.pk.SigningCertificate.SubjectDN.ToString())
        rd.Close()
        Return result
    End Function

    <Fact>
    Public Sub T10_each_party_signs_the_contract_pdf_and_uploads_it()
        SeedContract("HD10")
        ' Fields are kind, party, a "DN:" tax code, a number, contract OID and three empty fields;
        ' party b uses "CN:" with the buyer tax code.
        Dim request = StandIns.PutRequest("post_econtract_t10.log", "", "ECONTRACT", "a", "DN:" & StandIns.SellerTaxCode, "1", "HD10", "", "", "")
        Call New SignEContractService_PDF().SignEContractService()
        Assert.False(File.Exists(request))
        Assert.False(Funtion.OKpdf)
        ' Party b signs the file party a uploaded, in append mode: both signatures still hold.
        StandIns.PutRequest("post_econtract_t10.log", "", "ECONTRACT", "b", "CN:" & StandIns.BuyerTaxCode, "2", "HD10", "", "", "")
        Call New SignEContractService_PDF().SignEContractService()

        ' The job names each signature field "SigOf" followed by the signer's tax code.
        Dim sigs = ValidSignatures(env.Web.Contracts("HD10"))
        Assert.Equal(2, sigs.Count)
        Assert.Contains("MST:" & StandIns.SellerTaxCode, sigs("SigOf" & StandIns.SellerTaxCode))
        Assert.Contains("MST:" & StandIns.BuyerTaxCode, sigs("SigOf" & StandIns.BuyerTaxCode))
    End Sub

    <Fact>
    Public Sub T10_bad_requests_leave_the_contract_unsigned()
        Dim original = SeedContract("HD10X")
        ' Each case gives the key first and then the fields: eight fields, another key, an unknown
        ' tax code, a "TC:" prefix, and no prefix.
        Dim cases = {({"", "ECONTRACT", "a", "DN:" & StandIns.SellerTaxCode, "1", "HD10X", "", ""}),
                     ({"other-key", "ECONTRACT", "a", "DN:" & StandIns.SellerTaxCode, "1", "HD10X", "", "", ""}),
                     ({"", "ECONTRACT", "a", "DN:0999999999", "1", "HD10X", "", "", ""}),
                     ({"", "ECONTRACT", "a", "TC:" & StandIns.SellerTaxCode, "1", "HD10X", "", "", ""}),
                     ({"", "ECONTRACT", "a", StandIns.SellerTaxCode, "1", "HD10X", "", "", ""})}
        For Each c In cases
            Dim request = StandIns.PutRequest("post_econtract_t10x.log", c(0), c.Skip(1).ToArray())
            Call New SignEContractService_PDF().SignEContractService()
            Assert.False(File.Exists(request), String.Join(";", c))
            ' The contract bytes must equal the seeded ones.
            Assert.Equal(original, env.Web.Contracts("HD10X"))
        Next
    End Sub

    Private Sub SeedInvoiceFiles()
        ' The XSLT prints SHDon and TgTTTBSo, so the HTML shows each invoice's number and amount.
        Dim xslt = "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:output method=""html""/>" &
            "<xsl:template match=""/""><html><body><h1>HOA DON <xsl:value-of select=""//TTChung/SHDon""/></h1><p>" &
            "<xsl:value-of select=""//TToan/TgTTTBSo""/></p></body></html></xsl:template></xsl:stylesheet>"
        SyncLock env.Web.SyncRoot
            env.Web.Xslts("S15") = xslt
            ' Earlier S15 files are removed before the four are added.
            env.Web.InvFiles.RemoveAll(Function(f) f("sampleID").ToString() = "S15")
            For Each n In {"11", "12", "13", "14"}
                ' Invoice n has amount n & "000", for example 13 gives 13000.
                Dim xml = InvoiceSigningTests.TT78Invoice(n, n & "000")
                ' The service may hand out the invoice inside its T-VAN envelope.
                If n = "12" Then xml = "<TDiep><TTChung><MTDiep>V12</MTDiep></TTChung><DLieu>" & xml & "</DLieu></TDiep>"
                env.Web.InvFiles.Add(New JObject From {{"sampleID", "S15"}, {"invcCode", n}, {"sampleName", "1C25TAA"}, {"xml", xml}})
            Next
        End SyncLock
    End Sub

    <Fact>
    Public Sub T15_exports_each_invoice_and_merges_the_pdfs_in_order()
        ' Four invoices or more are shared out over four tasks.
        SeedInvoiceFiles()
        Dim store = Path.Combine(env.Work, "t15")
        ' The list is given as 13,11,14,12, yet the merged PDF must come out in the order 11 to
        ' 14.
        Dim request = StandIns.PutRequest("api_download_invfiles_t15.log", "", "api_download_inv", "P15", "RUN15", "13|S15,11|S15,14|S15,12|S15",
                                          StandIns.BaseURL, "api/inv/get_signed_xml", "api/inv/get_xslt", "api/process/update", "api/process/insert")
        Dim job As New DownloadInvFiles_API With {._storeDownloadPath = store}
        job.DownloadInvFile()

        Assert.False(File.Exists(request))
        ' Each run writes into one new folder under the store.
        Dim run = Directory.GetDirectories(store).Single()
        Dim pdfs As New List(Of String)
        For Each n In {"11", "12", "13", "14"}
            ' Sample name plus the number padded to eight digits, for example 11 gives
            ' 1C25TAA_00000011.
            Dim name = "1C25TAA_000000" & n
            Dim xml As New Xml.XmlDocument
            xml.Load(Path.Combine(run, name, name & "signed.xml"))
            ' Invoice 12's envelope must be unwrapped, so every saved file has HDon as its root.
            Assert.Equal("HDon", xml.DocumentElement.Name)
            Assert.Contains("HOA DON " & n, File.ReadAllText(Path.Combine(run, name, name & "signed.html")))
            pdfs.Add(Path.Combine(run, name, name & "signed.pdf"))
        Next
        Dim merged As New iTextSharp.text.pdf.PdfReader(Directory.GetFiles(run, "All_Invoice_*.pdf").Single())
        Dim pages = pdfs.SelectMany(Function(p)
                                        Dim rd As New iTextSharp.text.pdf.PdfReader(p)
                                        Return Enumerable.Range(1, rd.NumberOfPages).Select(Function(i) rd.GetPageContent(i)).ToList()
                                    End Function).ToList()
        ' All page contents differ, so the page-by-page comparison proves order and not just
        ' count.
        Assert.Equal(pages.Count, pages.Select(AddressOf Convert.ToBase64String).Distinct().Count())
        Assert.Equal(pages.Count, merged.NumberOfPages)
        For i = 1 To pages.Count
            Assert.Equal(pages(i - 1), merged.GetPageContent(i))
        Next
        Dim reports = ReportsOf("RUN15")
        ' One DOWNLOAD FILE insert per invoice, then updates DOWNLOAD DONE and COMPLETE.
        Assert.Equal(4, reports.Where(Function(r) r("path").ToString() = "/api/process/insert" AndAlso r("status").ToString() = "DOWNLOAD FILE").Count())
        Assert.Equal({"DOWNLOAD DONE", "COMPLETE"}, reports.Where(Function(r) r("path").ToString() = "/api/process/update").Select(Function(r) r("status").ToString()))
    End Sub

    <Fact>
    Public Sub T15_an_invoice_that_cannot_be_rendered_skips_only_itself()
        ' Of five invoices the first and the fifth fall to the same task; the first is cut short.
        SeedInvoiceFiles()
        SyncLock env.Web.SyncRoot
            ' Invoice 10 has truncated XML and cannot be rendered.
            env.Web.InvFiles.Add(New JObject From {{"sampleID", "S15"}, {"invcCode", "10"}, {"sampleName", "1C25TAA"}, {"xml", "<HDon><DLHDon>"}})
        End SyncLock
        Dim store = Path.Combine(env.Work, "t15b")
        StandIns.PutRequest("api_download_invfiles_t15b.log", "", "api_download_inv", "P15B", "RUN15B", "10|S15,11|S15,12|S15,13|S15,14|S15",
                            StandIns.BaseURL, "api/inv/get_signed_xml", "api/inv/get_xslt", "api/process/update", "api/process/insert")
        Call New DownloadInvFiles_API With {._storeDownloadPath = store}.DownloadInvFile()

        Dim run = Directory.GetDirectories(store).Single()
        ' Invoice 14, handled by the same task after invoice 10, is still rendered.
        Assert.Contains("HOA DON 14", File.ReadAllText(Path.Combine(run, "1C25TAA_00000014", "1C25TAA_00000014signed.html")))
        ' Four of the five invoices are reported.
        Assert.Equal(4, ReportsOf("RUN15B").Where(Function(r) r("status").ToString() = "DOWNLOAD FILE").Count())
    End Sub

    <Fact>
    Public Sub T15_unknown_invoices_and_bad_requests_export_nothing()
        SeedInvoiceFiles()
        Dim store = Path.Combine(env.Work, "t15x")
        ' "99|S15" is an unknown number and "11|S99" an unknown sample.
        Dim fields = {"api_download_inv", "P15X", "RUN15X", "99|S15,11|S99", StandIns.BaseURL, "api/inv/get_signed_xml", "api/inv/get_xslt", "api/process/update", "api/process/insert"}
        Dim request = StandIns.PutRequest("api_download_invfiles_t15x.log", "", fields)
        Dim job As New DownloadInvFiles_API With {._storeDownloadPath = store}
        job.DownloadInvFile()
        Assert.False(File.Exists(request))
        ' The run folder is created but left empty.
        Assert.Empty(Directory.GetFileSystemEntries(Directory.GetDirectories(store).Single()))
        Assert.Equal({"DOWNLOAD DONE", "COMPLETE"}, ReportsOf("RUN15X").Select(Function(r) r("status").ToString()))

        ' Too few fields, or a request made with another key: dropped before anything is asked.
        For Each bad In {New With {.key = "", .f = fields.Take(8).ToArray()}, New With {.key = "other-key", .f = fields}}
            ' Both bad cases use RUN15Y, so any report sent for them would show up below.
            bad.f(2) = "RUN15Y"
            request = StandIns.PutRequest("api_download_invfiles_t15y.log", bad.key, bad.f)
            job = New DownloadInvFiles_API With {._storeDownloadPath = Path.Combine(env.Work, "t15y")}
            job.DownloadInvFile()
            Assert.False(File.Exists(request))
        Next
        Assert.Empty(ReportsOf("RUN15Y"))
        ' No store folder is created for a dropped request.
        Assert.False(Directory.Exists(Path.Combine(env.Work, "t15y")))
    End Sub

    <Fact>
    Public Sub T16_checks_the_certificate_and_reports_the_result()
        ' Signed files go into a folder named by today's date; files already there are excluded
        ' from the check below.
        Dim signedDir = Path.Combine(StandIns.AppDir, "NORVARIA", Now.ToString("ddMMyyyy"))
        Dim before = If(Directory.Exists(signedDir), Directory.GetFiles(signedDir, "*__signed_*.xml"), {})
        ' Fields are kind, "1", tax code, unit, request id, base URL and report path.
        StandIns.PutRequest("valid_bytoken_t16.log", "", "valid_bytoken", "1", StandIns.SellerTaxCode, "UNIT16", "REQ16", StandIns.BaseURL, "api/token/valid_result")
        Call New Valid_ByToken().Exec()
        StandIns.PutRequest("valid_bytoken_t16.log", "", "valid_bytoken", "1", "0999999999", "UNIT16X", "REQ16X", StandIns.BaseURL, "api/token/valid_result")
        Call New Valid_ByToken().Exec()

        Dim ok = ReportsOf("UNIT16").Single()
        Assert.Equal("/api/token/valid_result", ok("path").ToString())
        Assert.Equal("OK", ok("status").ToString())
        ' Only the file this run added is taken.
        Dim signed = Directory.GetFiles(signedDir, StandIns.SellerTaxCode & "_*__signed_*.xml").Except(before).Single()
        Dim info = New SignTokenEx().VerifyXMLSignFile_NewXml(File.ReadAllText(signed), SignTokenEx.SignParty.SELLER, True)
        Assert.True(info.isValidSign, info.message)
        Assert.Equal(StandIns.SellerTaxCode, info.signTaxNumber)

        Dim unknown = ReportsOf("UNIT16X").Single()
        Assert.Equal("ERROR", unknown("status").ToString())
        ' The unknown tax code is reported as ERROR with NO_TOKEN_FOUND in its message.
        Assert.Contains("NO_TOKEN_FOUND", unknown("message").ToString())

        ' Too few fields, or a request made with another key: dropped without a report.
        For Each bad In {New With {.key = "", .f = {"valid_bytoken", "1", StandIns.SellerTaxCode, "UNIT16Y", "REQ16Y", StandIns.BaseURL}},
                         New With {.key = "other-key", .f = {"valid_bytoken", "1", StandIns.SellerTaxCode, "UNIT16Y", "REQ16Y", StandIns.BaseURL, "api/token/valid_result"}}}
            ' Each file is deleted and no report is sent for it.
            Dim request = StandIns.PutRequest("valid_bytoken_t16y.log", bad.key, bad.f)
            Call New Valid_ByToken().Exec()
            Assert.False(File.Exists(request))
        Next
        Assert.Empty(ReportsOf("UNIT16Y"))
    End Sub
End Class
