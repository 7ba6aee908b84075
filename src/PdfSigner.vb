Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports iText.Kernel.Colors
Imports iText.Kernel.Font
Imports iText.Kernel.Pdf
Imports iText.Kernel.Pdf.Canvas
Imports iText.Layout.Element
Imports iText.Layout.Properties
Imports iText.Signatures
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp

''' <summary>
''' Signs one PDF e-contract for SignEContractService_PDF (post_econtract*.log). The caller sets the
''' public fields and calls ShowDialog; on Shown the form fetches the contract from the web service
''' at app.ini [api] baseURL (GET /api/WSDLFile/getFile?oid=contractOID gives "urlfile"), signs it
''' with the certificate of objTaxcode the way Frm_SignPdf.Sign_T2 does, posts it back to
''' /api/WSDLFile/UploadFiles as Frm_SignPdf.PostFileData and closes itself. OKpdf is True while
''' a contract is being signed.
''' </summary>
Public Class PdfSigner
    Public contractOID As String
    Public isLocalCert As Boolean
    Public objTaxcode As String
    Public dataPart As String()
    Public appDirectory As String

    Private Sub PdfSigner_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Funtion.OKpdf = True
        lblStatus.Text = "Đang ký hợp đồng " & contractOID & " - MST: " & objTaxcode
        Application.DoEvents()
        Try
            SignContract()
        Catch ex As Exception
            Util.WriteLogs(False, "PdfSigner", contractOID & ": " & Util.GetExMsg(ex), Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try
        Funtion.OKpdf = False
        Me.Close()
    End Sub

    Private Sub SignContract()
        ' Only a certificate on this machine (tax code info "DN:" or "CN:") can sign here.
        If Not isLocalCert Then
            Util.WriteLogs(False, "PdfSigner", "Not a local certificate: " & dataPart(2), Util.CreateLogFile(Util.LogType.ERROR), True)
            Exit Sub
        End If
        Dim sign_token = New SignTokenEx()
        If Not sign_token.SelectTokenForMerchant(objTaxcode, "", False, "") Then
            Util.WriteLogs(False, "PdfSigner", "Không xác định CKS: <" & objTaxcode & "> " & sign_token.message, Util.CreateLogFile(Util.LogType.ERROR), True)
            Exit Sub
        End If
        Dim iniFile As New MyINI.IniFile
        iniFile.Load(Path.Combine(appDirectory, "app.ini"))
        Dim client = New RestClient(iniFile.GetKeyValue("api", "baseURL"))

        Dim request = New RestRequest("/api/WSDLFile/getFile", Method.GET)
        request.AddQueryParameter("oid", contractOID)
        Dim response As IRestResponse = client.Execute(request)
        Dim str_url_file = JObject.Parse(response.Content).GetValue("urlfile").ToString
        Dim dir = Path.Combine(appDirectory, "files", Now.ToString("yyyyMMdd"))
        Directory.CreateDirectory(dir)
        Dim filePath = Path.Combine(dir, Path.GetFileName(New Uri(str_url_file).LocalPath))
        Dim wc = New System.Net.WebClient()
        wc.DownloadFile(New Uri(str_url_file), filePath)

        Dim path_pdf_file_dest = Path.ChangeExtension(filePath, Nothing) & String.Concat("_", Util.RandomString(5, True), ".pdf")
        ' Party "a" takes the left field, any other party the next field to the right.
        SignPdf(filePath, path_pdf_file_dest, sign_token, IIf(dataPart(1).Substring(0, 1).ToLower = "a", 0, 1))

        Dim postFile = New Frm_SignPdf.PostFileData()
        postFile.OID = contractOID
        postFile.files = File.ReadAllBytes(path_pdf_file_dest)
        request = New RestRequest("/api/WSDLFile/UploadFiles", Method.POST)
        request.AddHeader("Accept", "application/json")
        request.AddParameter("application/json", JsonConvert.SerializeObject(postFile), ParameterType.RequestBody)
        response = client.Execute(request)
        Util.WriteLogs(response.IsSuccessful, "PdfSigner/UploadFiles", contractOID & " > " & path_pdf_file_dest & " RS: " & response.Content, Util.CreateLogFile(IIf(response.IsSuccessful, Util.LogType.INFO, Util.LogType.ERROR)), True)
    End Sub

    ''' <summary>
    ''' The signing of Frm_SignPdf.Sign_T2 with its default field (20,20,150,40) on the last page:
    ''' append mode, approval signature, signer CN and date in blue when resource\tahoma.ttf exists.
    ''' </summary>
    Private Sub SignPdf(src As String, dest As String, sign_token As SignTokenEx, signIdent As Integer)
        Dim rdr = New PdfReader(src)
        Dim stProper = New StampingProperties()
        stProper.UseAppendMode()
        Dim ps As iText.Signatures.PdfSigner = New iText.Signatures.PdfSigner(rdr, New FileStream(dest, FileMode.Create), stProper)
        ps.SetCertificationLevel(iText.Signatures.PdfSigner.NOT_CERTIFIED)
        Dim signatureFieldRect = New iText.Kernel.Geom.Rectangle(20 + 155 * signIdent, 20, 150, 40)
        Dim appearance As PdfSignatureAppearance = ps.GetSignatureAppearance()
        appearance.SetReason("Ký hợp đồng điện tử").SetLocation("--").SetReuseAppearance(False)
        appearance.SetPageRect(signatureFieldRect).SetPageNumber(ps.GetDocument().GetNumberOfPages())

        Dim fontTiengVietPath = Path.Combine(appDirectory, "resource", "tahoma.ttf")
        If File.Exists(fontTiengVietPath) Then
            Dim font = PdfFontFactory.CreateFont(fontTiengVietPath, "Identity-H", PdfFontFactory.EmbeddingStrategy.FORCE_EMBEDDED)
            Dim textRect = New iText.Kernel.Geom.Rectangle(2, 2, 146, 36)
            Dim textCanvas As New iText.Layout.Canvas(New PdfCanvas(appearance.GetLayer2(), ps.GetDocument()), textRect)
            Dim textDiv = New Div().SetHeight(textRect.GetHeight()).SetWidth(textRect.GetWidth()).SetVerticalAlignment(VerticalAlignment.TOP)
            For Each line In New String() {"Ký bởi: " & sign_token.GetCNName(), "Ngày ký: " & Now.ToString("dd/MM/yyyy")}
                textDiv.Add(New Paragraph(line).SetFont(font).SetMargin(0).SetFontSize(8).SetFontColor(ColorConstants.BLUE))
            Next
            textCanvas.Add(textDiv)
        End If
        ps.SetFieldName("SigOf" & If(String.IsNullOrEmpty(sign_token.GetTaxCode()), "_" & Util.RandomString(5, True), sign_token.GetTaxCode()))

        Dim cert_cs As X509Certificate = sign_token.GetCert()
        Dim chain As Org.BouncyCastle.X509.X509Certificate = New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(cert_cs.GetRawCertData())
        Dim pks As IExternalSignature = New X509Certificate2Signature(New X509Certificate2(cert_cs), DigestAlgorithms.GetDigest(chain.SigAlgOid))
        ps.SignDetached(pks, New Org.BouncyCastle.X509.X509Certificate() {chain}, Nothing, Nothing, Nothing, 0, iText.Signatures.PdfSigner.CryptoStandard.CMS)
    End Sub
End Class
