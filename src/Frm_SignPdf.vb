' Lets a user pick a PDF, preview it in the embedded browser and put a visible digital signature
' on page 1, using a certificate from a token the user chooses. In demo mode the file is fetched
' from a contract service by _oid, and the signed result is posted back to that service; otherwise
' a local file dialog is used. _filePath is the source the next signing reads, and _initFilePath
' remembers the last opened file. Sign_T2 reads the geometry string, draws the name, icon and date
' on the signature's layer 2, and signs in append mode to a new file beside the source.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports iText.IO.Image
Imports iText.Kernel.Colors
Imports iText.Kernel.Font
Imports iText.Kernel.Pdf
Imports iText.Kernel.Pdf.Canvas
Imports iText.Kernel.Pdf.Xobject
Imports iText.Layout.Element
Imports iText.Layout.Properties
Imports iText.Signatures
Imports Newtonsoft.Json
Imports RestSharp

Public Class Frm_SignPdf
    ''' <summary>
    ''' Source PDF for the next signing; it becomes the signed output when reuse is checked, so
    ''' further signatures stack on it.
    ''' </summary>
    Dim _filePath As String
    ''' <summary>
    ''' Last file opened; it is copied back into _filePath after signing when reuse is unchecked.
    ''' </summary>
    Dim _initFilePath As String
    Dim _appPath As String
    Dim _resourcePath As String

    ''' <summary>
    ''' True switches opening to a download by _oid and adds an upload after signing; False uses the
    ''' local file dialog.
    ''' </summary>
    Dim _isDemoContractPDF As Boolean = False
    Dim _oid As String = "Y00751/210807:022953943"
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        _appPath = Application.StartupPath
        _resourcePath = Path.Combine(_appPath, "resource")
        ' Add any initialization after the InitializeComponent() call.
        txtPosition.Text = "20,20,150,40,45,20"
        numFontSize.Value = 8
        _initFilePath = "C:\Users\demo\Desktop\samples\0000000.pdf"
        ' The preview loads only if this sample exists; otherwise _filePath stays Nothing until a
        ' file is opened.
        If File.Exists(_initFilePath) Then
            webViewer.Navigate(_initFilePath)
            _filePath = _initFilePath
        End If


    End Sub
    Private Sub btnOpenFile_Click(sender As Object, e As EventArgs) Handles btnOpenFile.Click
        Dim isDebug As Boolean = True
        If _isDemoContractPDF Then


            Dim BaseUrl = "http://api.contract-service.example:8184/api/WSDLFile/"
            Dim action = "getFile"
            Dim client = New RestSharp.RestClient(BaseUrl)
            Dim request = New RestRequest(action, Method.GET)
            request.AddQueryParameter("oid", _oid)
            Dim response As IRestResponse = client.Execute(request)
            Dim str_res = response.Content
            ' Execution continues after this message, so JObject.Parse then throws on the empty
            ' content and the catch below reports it.
            If String.IsNullOrEmpty(str_res) Then
                Util.ShowMessage(Util.MessageType.Error, "RES Null or EMpty", "")
            End If
            Try
                Dim jsonObject As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(str_res)
                If (jsonObject Is Nothing) Then
                    Util.ShowMessage(Util.MessageType.Error, "RES JOBJECT Nothing", "")
                End If
                ' If the reply has no "urlfile" key, GetValue returns Nothing and ToString throws,
                ' which the catch shows as a message.
                Dim str_url_file = jsonObject.GetValue("urlfile").ToString
                Dim uri = New Uri(str_url_file)

                ' isDebug is set True above, so this branch downloads for any URI, not only file
                ' URIs.
                If uri.IsFile Or isDebug Then
                    Dim fileName = Path.GetFileName(uri.LocalPath)
                    ' Downloads go to files\yyyyMMdd under the app folder; a file with the same
                    ' name downloaded on the same day is overwritten.
                    Dim dir = Path.Combine(Application.StartupPath, "files", Now.ToString("yyyyMMdd"))
                    Directory.CreateDirectory(dir)
                    dir = Path.Combine(dir, fileName)
                    Dim wc = New System.Net.WebClient()
                    wc.DownloadFile(New Uri(str_url_file), dir)
                    webViewer.Navigate(dir)
                    _filePath = dir
                    _initFilePath = _filePath

                Else
                    Util.ShowMessage(Util.MessageType.Error, "Link Not file", "")
                End If
            Catch ex As Exception
                Util.ShowMessage(Util.MessageType.Error, ex.Message, "")

            End Try


        Else
            Dim ofile As New OpenFileDialog
            ofile.Title = "Chọn file"
            ofile.Filter = "PDF files (*.pdf)|*.pdf"

            ofile.Multiselect = False
            If ofile.ShowDialog = DialogResult.OK Then
                _filePath = ofile.FileName
                _initFilePath = _filePath
                webViewer.Navigate(_filePath)
            End If
            ofile = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Upload body; Json.NET writes the Byte() as a Base64 string beside OID.
    ''' </summary>
    Public Class PostFileData
        Public OID As String = ""
        Public files As Byte() = Nothing
    End Class
    Private Sub btnSign_Click(sender As Object, e As EventArgs) Handles btnSign.Click
        ' Signs with a fixed reason and a placeholder location; signIdent defaults to 0, so the
        ' field sits exactly at the configured position.
        Sign_T2("Ký hợp đồng điện tử", "--")
    End Sub
    Private Sub btnSign_Ex1_Click(sender As Object, e As EventArgs) Handles btnSign_Ex1.Click

    End Sub

    Private Sub Sign_T1()
        Funtion.selectedTokenSerialNumber = ""
        Dim picker = New Norvaria_TokenSelect()
        picker.ShowDialog()
        picker.Dispose()
        picker = Nothing
        If (Funtion.selectedTokenSerialNumber = "") Then
            Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn chữ ký số để ký", "")

            Return
        End If
        Dim sign_token = New SignTokenEx()
        sign_token.GetToken_BySerialNumber(Funtion.selectedTokenSerialNumber, sign_token.GetAllTokenOfMerchant("", True), String.Empty, False)
        Dim path_pdf_file_dest = _filePath.Replace(".pdf", "_" & Util.RandomString(5, True) & ".pdf")
        Cursor.Current = Cursors.Default
    End Sub
    ''' <summary>
    ''' signIdent shifts the field to the right: 1 moves it by one field width plus 5, and any value
    ''' above 1 moves it by two widths plus 10.
    ''' </summary>
    Private Sub Sign_T2(reason As String, location As String, Optional signIdent As Single = 0)
        ' Cleared first so that an empty value after the picker closes means no token was chosen.
        Funtion.selectedTokenSerialNumber = ""
        Dim picker = New Norvaria_TokenSelect()
        picker.ShowDialog()
        picker.Dispose()
        picker = Nothing
        If (Funtion.selectedTokenSerialNumber = "") Then
            Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn chữ ký số để ký", "")

            Return
        End If
        Dim sign_token = New SignTokenEx()
        ' Later calls to GetCNName, GetTaxCode and GetCert read from this sign_token instance, so
        ' it must be filled here first.
        Dim flagSuccessGetToken = sign_token.GetToken_BySerialNumber(Funtion.selectedTokenSerialNumber, sign_token.GetAllTokenOfMerchant("", True), String.Empty, False)
        ' Example: C:\docs\a.pdf becomes C:\docs\a_ plus five random characters plus .pdf, so the
        ' source is not overwritten.
        Dim path_pdf_file_dest = Path.ChangeExtension(_filePath, Nothing) & String.Concat("_", Util.RandomString(5, True), ".pdf")
        Cursor.Current = Cursors.WaitCursor

        ' Needs at least six comma-separated numbers, parsed with the current culture; a short or
        ' non-numeric string throws here, before the Try.
        Dim arrPos = txtPosition.Text.Split(","c)
        Dim x = Single.Parse(arrPos(0))
        Dim y = Single.Parse(arrPos(1))
        Dim w = Single.Parse(arrPos(2))
        Dim h = Single.Parse(arrPos(3))
        Dim paddingText = Single.Parse(arrPos(4))
        Dim heightRectText = Single.Parse(arrPos(5))

        Dim signatureFieldRect = New iText.Kernel.Geom.Rectangle(x, y, w, h)
        ' With the default x=20 and w=150, signIdent 1 puts the field at x=175 and 2 or more at
        ' x=330.
        If signIdent = 1 Then
            signatureFieldRect = New iText.Kernel.Geom.Rectangle(x + w + 5, y, w, h)
        ElseIf signIdent > 1 Then
            signatureFieldRect = New iText.Kernel.Geom.Rectangle(x + (w + 5) * 2, y, w, h)
        End If
        Dim fontTiengVietPath = Path.Combine(_resourcePath, "tahoma.ttf")
        ' Tahoma is force-embedded with Identity-H so the Vietnamese labels render; a missing font
        ' file throws outside the Try.
        Dim font = PdfFontFactory.CreateFont(fontTiengVietPath, "Identity-H", PdfFontFactory.EmbeddingStrategy.FORCE_EMBEDDED)
        Try


            Dim signText = "Ký bởi: " & sign_token.GetCNName()
            ' A typed name overrides the certificate's common name.
            If (txtSignName.Text.Trim() <> "") Then
                signText = "Ký bởi: " & txtSignName.Text.Trim()
            End If
            Dim dateSignText = Now.ToString("dd/MM/yyyy")
            Dim imageIcon = Path.Combine(_resourcePath, "sign_icon.png")
            Dim signIconImage As ImageData = ImageDataFactory.Create(imageIcon)
            ' A path picked through txtSignIcon replaces the bundled icon.
            If (Not txtSignIcon.Text = "") Then
                signIconImage = ImageDataFactory.Create(txtSignIcon.Text)
            End If
            Dim rdr = New iText.Kernel.Pdf.PdfReader(_filePath)
            Dim stProper = New StampingProperties()
            ' Append mode writes the signature as an incremental update, leaving earlier
            ' signatures valid; this is what lets reuse stack signatures.
            stProper.UseAppendMode()
            Dim ps As iText.Signatures.PdfSigner = New iText.Signatures.PdfSigner(rdr, New FileStream(path_pdf_file_dest, FileMode.Create), stProper)


            ps.SetCertificationLevel(iText.Signatures.PdfSigner.NOT_CERTIFIED)


            Dim appearance As PdfSignatureAppearance = ps.GetSignatureAppearance()


            With appearance
                ' With reuse off, the field gets the appearance drawn on layer 2 below.
                .SetReason(reason).SetLocation(location).SetReuseAppearance(False)
                .SetPageRect(signatureFieldRect).SetPageNumber(1)

            End With
            ' Layer 2 holds the visible content; coordinates below are relative to the field's
            ' lower-left corner.
            Dim layer2 As PdfFormXObject = appearance.GetLayer2()
            Dim pdfCanvas As PdfCanvas = New PdfCanvas(layer2, ps.GetDocument())
            Dim padding = 2.0
            ' With the defaults w=150, h=40, paddingText=45 and heightRectText=20: icon at (2,22)
            ' sized 43x20, date at (2,2) sized 43x20, name at (49,2) sized 101x36.
            Dim iconRect As iText.Kernel.Geom.Rectangle = New iText.Kernel.Geom.Rectangle(padding, heightRectText + padding, paddingText - padding, signatureFieldRect.GetHeight() - heightRectText)
            Dim dateRect As iText.Kernel.Geom.Rectangle = New iText.Kernel.Geom.Rectangle(padding, padding, paddingText - padding, heightRectText)
            Dim nameRect As iText.Kernel.Geom.Rectangle = New iText.Kernel.Geom.Rectangle(paddingText + padding * 2, padding, signatureFieldRect.GetWidth() - paddingText - 2 * padding, signatureFieldRect.GetHeight() - 2 * padding)

            ' Layout errors only show a message, and signing then goes on with whatever was drawn.
            Try
                Dim nameCanvas As iText.Layout.Canvas = New iText.Layout.Canvas(pdfCanvas, nameRect)
                Dim signPargaph = New Paragraph(signText) _
            .SetFont(font) _
            .SetMargin(0) _
            .SetMultipliedLeading(0.9F) _
            .SetFontSize(Convert.ToSingle(numFontSize.Value)) _
            .SetFontColor(ColorConstants.BLUE)
                Dim nameTextDiv = New Div() _
                    .SetHeight(nameRect.GetHeight()) _
                    .SetWidth(nameRect.GetWidth()) _
                    .SetVerticalAlignment(VerticalAlignment.TOP) _
                    .SetHorizontalAlignment(HorizontalAlignment.CENTER)

                nameTextDiv.Add(signPargaph)
                nameCanvas.Add(nameTextDiv)
                Dim imageCanvas As iText.Layout.Canvas = New iText.Layout.Canvas(pdfCanvas, iconRect)
                'Icon Image
                Dim iconImage As iText.Layout.Element.Image = New iText.Layout.Element.Image(signIconImage)
                ' AutoScale fits the image inside the icon div whatever its pixel size.
                iconImage.SetAutoScale(True)
                Dim iconImageDiv = New Div() _
                    .SetHeight(iconRect.GetHeight()) _
                    .SetWidth(iconRect.GetWidth()) _
                    .SetVerticalAlignment(VerticalAlignment.MIDDLE) _
                    .SetHorizontalAlignment(HorizontalAlignment.CENTER)

                iconImageDiv.Add(iconImage)
                iconImageDiv.SetTextAlignment(TextAlignment.CENTER)
                imageCanvas.Add(iconImageDiv)

                ' The date font is two points smaller than the name, so the default 8 gives 6.
                Dim textImageCanvas As iText.Layout.Canvas = New iText.Layout.Canvas(pdfCanvas, dateRect)
                'Text Image
                Dim text_date_sign = New Paragraph(dateSignText) _
            .SetFont(font) _
            .SetMargin(0) _
            .SetMultipliedLeading(0.9F) _
            .SetFontSize(Convert.ToSingle(numFontSize.Value - 2)) _
            .SetFontColor(ColorConstants.BLUE)
                text_date_sign.SetTextAlignment(TextAlignment.CENTER)

                Dim textImageDiv = New Div() _
                    .SetHeight(dateRect.GetHeight()) _
                    .SetWidth(dateRect.GetWidth()) _
                    .SetVerticalAlignment(VerticalAlignment.TOP) _
                    .SetHorizontalAlignment(HorizontalAlignment.CENTER)

                textImageDiv.Add(text_date_sign)
                textImageCanvas.Add(textImageDiv)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try

            ' Field name is SigOf plus the certificate's tax code, or SigOf_ plus five random
            ' characters when no tax code is found.
            ps.SetFieldName("SigOf" & If(String.IsNullOrEmpty(sign_token.GetTaxCode()), "_" & Util.RandomString(5, True), sign_token.GetTaxCode()))


            Dim cert_cs As System.Security.Cryptography.X509Certificates.X509Certificate = sign_token.GetCert()
            Dim cert_2 = New X509Certificate2(cert_cs)
            ' iText takes the chain as BouncyCastle certificates, so the raw bytes are reparsed;
            ' the chain holds only the signer's certificate.
            Dim chain As Org.BouncyCastle.X509.X509Certificate = New Org.BouncyCastle.X509.X509CertificateParser().ReadCertificate(cert_cs.GetRawCertData())
            Dim chains = New Org.BouncyCastle.X509.X509Certificate() {chain}

            ' The digest follows the certificate's own signature algorithm OID, e.g. sha256WithRSA
            ' gives SHA-256.
            Dim hashAlgorithm = DigestAlgorithms.GetDigest(chain.SigAlgOid)
            ' Signs the digest with the private key behind cert_2, so the token's key must be
            ' reachable through that certificate.
            Dim pks As IExternalSignature = New X509Certificate2Signature(cert_2, hashAlgorithm)
            ' No CRL, OCSP or timestamp clients are passed, and size 0 lets iText estimate the
            ' space it reserves; CMS gives a detached PKCS#7 signature.
            ps.SignDetached(pks, chains, Nothing, Nothing, Nothing, 0,
                    iText.Signatures.PdfSigner.CryptoStandard.CMS)

            webViewer.Navigate(path_pdf_file_dest)
            ' Checked: the next signing builds on this output; unchecked: it restarts from the
            ' last opened file.
            If chkReuseSignedFile.Checked Then
                _filePath = path_pdf_file_dest

            Else
                _filePath = _initFilePath
            End If

            If _isDemoContractPDF Then
                Dim postFile = New PostFileData()
                postFile.OID = _oid
                postFile.files = File.ReadAllBytes(path_pdf_file_dest)
                Dim postFie_Req = JsonConvert.SerializeObject(postFile)
                Dim BaseUrl = "http://api.contract-service.example:8184/api/WSDLFile"
                Dim action = "UploadFiles"
                Dim client = New RestSharp.RestClient(BaseUrl)
                Dim request = New RestRequest(action, Method.POST)
                request.AddHeader("Accept", "application/json")
                request.AddParameter("application/json", postFie_Req, ParameterType.RequestBody)
                Dim response As IRestResponse = client.Execute(request)
                Dim str_res = response.Content

            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try


        ' Restores the cursor after both success and caught failures inside the Try.
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub txtSignIcon_DoubleClick(sender As Object, e As EventArgs) Handles txtSignIcon.DoubleClick
        Dim ofile As New OpenFileDialog
        ' The first filter entry, PNG, is preselected; the second accepts JPG and GIF icons.
        ofile.Filter = "PNG Image|*.png|Image File|*.jpg;*.gif"

        ofile.Multiselect = False
        If ofile.ShowDialog = DialogResult.OK Then
            txtSignIcon.Text = ofile.FileName
        End If
        ofile = Nothing
    End Sub


End Class
