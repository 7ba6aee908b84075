Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports MyINI

''' <summary>
''' Form that opens an XML invoice, contract or voucher, verifies the seller and buyer XML
''' signatures, reports the results in labels and group boxes, and renders the file through an XSLT
''' into html/invoice.html under the startup folder for the web viewer. btnView hands the chosen
''' paths to ProcessType, which picks one show routine by document layout. Each show routine resets
''' the shared fields, checks signatures, then calls GenHTMLFile and navigates. The certificates
''' kept in _cert_Saler and _cert_Buyer feed the link labels and clicks on the rendered signature
''' blocks, and webViewer.Tag carries the rendered page path to the PDF export.
''' </summary>
Public Class Norvaria_Check

    ''' <summary>
    ''' Results of the last seller and buyer checks. In ShowInvoice the buyer result stays Nothing
    ''' when the seller signature fails, and every show routine then passes False for the buyer to
    ''' GenHTMLFile.
    ''' </summary>
    Dim _sellSignInfo As SignTokenEx.MySignInfo = Nothing
    Dim _buyerSignInfo As SignTokenEx.MySignInfo = Nothing

    ''' <summary>
    ''' Signer certificates shown by the link labels and by clicks on the signature blocks.
    ''' CheckSignInfo stores them as soon as it reads the key info, before the tax-code comparison,
    ''' while the HDon and CTu paths store them only for valid signatures.
    ''' </summary>
    Dim _cert_Saler As X509Certificate2 = Nothing
    Dim _cert_Buyer As X509Certificate2 = Nothing

    ''' <summary>
    ''' Tax codes read from the file; the legacy and contract paths pass them to CheckSignInfo,
    ''' which marks a signature invalid when the certificate's tax number differs.
    ''' </summary>
    Dim _sellerTaxCode As String = ""
    Dim _buyerTaxCode As String = ""
    Dim _xmlFile As String = ""
    Dim _xsltFile As String = ""
    Dim _invFullName As String = ""
    Dim _merchantID As String = ""
    Dim _sampleID As String = ""
    Dim _oid As String = ""
    Dim _privateCode As String = ""
    Dim _invcode As String = ""
    Dim _suffixName As String = ""
    Dim _noAllowSignMsg As String = ""
    Dim _fileTypeView As String = ""
    ''' <summary>
    ''' Set by ProcessType for the Invoice/Content layout and read by TranformXsl to choose the
    ''' bundled template when no XSLT path is given.
    ''' </summary>
    Dim _isDCV_OldSys As Boolean = False
    ''' <summary>
    ''' File name offered by the PDF save dialog: "HD" or "CT" for the two newer layouts, an
    ''' upper-cased slug for the Invoice/Content layout, and empty for the legacy invoice and
    ''' contract layouts because ProcessType clears it first.
    ''' </summary>
    Dim _invName As String = ""

    ''' <summary>
    ''' Declared WithEvents so IEDoc_Click receives clicks inside the rendered page; it is
    ''' reassigned after every navigation.
    ''' </summary>
    Private WithEvents IEDoc As HtmlDocument = Nothing
    ''' <summary>
    ''' One position shared by both buyer group boxes, so whichever box is made visible appears in
    ''' the same place and the two swap in place.
    ''' </summary>
    Dim _groupBuyerLocation As System.Drawing.Point = New System.Drawing.Point(16, 320)
    ''' <summary>
    ''' Selects which signature CheckSignInfo looks up; BUYER and SELLER map to the ID values
    ''' "buyer" and "seller" that GetSignatureElement searches for.
    ''' </summary>
    Enum SignOf
        BUYER
        SELLER
    End Enum

    ''' <summary>
    ''' Loaded from app.ini in the Load handler; btnPDF later reads the converter URL from the same
    ''' object, so PDF export depends on Load having found that file.
    ''' </summary>
    Dim iniCfg As IniFile = New IniFile()

    ''' <summary>
    ''' Shows the file picker modally; its OK delegate calls ProcessType with the chosen XML and
    ''' XSLT paths, and the dialog is disposed once ShowDialog returns.
    ''' </summary>
    Private Sub btnView_Click(sender As Object, e As EventArgs) Handles btnView.Click
        Dim fOpen As New Norvaria_OpenFile()
        fOpen.delegOK = New Norvaria_OpenFile.TriggerOKClick(AddressOf ProcessType)
        fOpen.ShowDialog()
        fOpen.Dispose()
        fOpen = Nothing

    End Sub
    ''Tạo file html sau khi gt
    ''Nếu CA ng bán ko tin cậy thì ko cho xem
    Private Sub GenHTMLFile(xmlFile As String, xsltFile As String,
                            sellerSignValid As Boolean, buyerSignValid As Boolean,
                            htmlFile As String)
        ' Renders the XML through the XSLT into a string, then hides signature blocks by editing
        ' the markup text. Worked cases: seller invalid hides both kysoban and kysomua and injects
        ' both .seller-sign and .buyer-sign rules; seller valid and buyer invalid hides only
        ' kysomua and .buyer-sign; both valid leaves the page untouched. The replacements match
        ' exact tag text, so a template that writes these divs with other attributes or in another
        ' attribute order is left unchanged.
        Dim xslt As New XslCompiledTransform()
        Dim argsOut As XsltArgumentList = New XsltArgumentList()
        Dim rs As StringBuilder = New StringBuilder()
        Dim writer As New StringWriter(rs)

        Dim reader As XmlReader = XmlReader.Create(xmlFile)

        xslt.Load(xsltFile)
        ''Chuyển đổi xml thành html
        xslt.Transform(reader, argsOut, writer)
        ' Output is collected in a StringBuilder so the markup can be edited before it reaches
        ' disk.
        Dim htmlString As String = rs.ToString
        writer.Close()
        rs.Clear()
        reader.Close()
        ' String.Replace acts on every occurrence, so each "</style>" in the page receives the
        ' injected rules.
        If Not sellerSignValid Then
            Dim htmlRep As String = ""
            htmlString = htmlString.Replace("<div id=""kysoban"">", htmlRep & "<div id=""kysoban"" style=""display:none"">")
            htmlString = htmlString.Replace("<div class=""sign"" id=""kysoban"">", htmlRep & "<div id=""kysoban"" style=""display:none"">")
            htmlString = htmlString.Replace("</style>", ".seller-sign{display:none!important} </style>")

            htmlString = htmlString.Replace("<div id=""kysomua"">", htmlRep & "<div id=""kysomua"" style=""display:none"">")
            htmlString = htmlString.Replace("<div class=""sign"" id=""kysomua"">", htmlRep & "<div class=""sign"" id=""kysomua"" style=""display:none"">")
            htmlString = htmlString.Replace("</style>", ".buyer-sign{display:none!important} </style>")

        End If

        If sellerSignValid And Not buyerSignValid Then
            Dim htmlRep As String = ""
            htmlString = htmlString.Replace("<div id=""kysomua"">", htmlRep & "<div id=""kysomua"" style=""display:none"">")
            htmlString = htmlString.Replace("<div class=""sign"" id=""kysomua"">", htmlRep & "<div class=""sign"" id=""kysomua"" style=""display:none"">")
            htmlString = htmlString.Replace("</style>", ".buyer-sign{display:none!important} </style>")
        End If
        ''Ghi chuỗi html sang UTF8 File html

        File.WriteAllText(htmlFile, htmlString)

    End Sub

    ''' <summary>
    ''' Dispatches on document layout by probing XPaths in a fixed order: HDon/DLHDon goes to
    ''' ShowInvoice_NewXML, CTu/DLCTu to ShowCT_KTT, and Invoice/Content is rendered without
    ''' signature checks. Anything else is treated as the inv:invoice/invoice layout, whose first
    ''' child's element names decide between invoice and contract. A document that matches several
    ''' probes takes the first matching branch.
    ''' </summary>
    Private Sub ProcessType(xmlFile As String, xsltFile As String)

        ' Cleared first so that a layout which sets no name, or a failed slug, leaves it empty
        ' rather than keeping the previous file's name.
        _invName = ""
        Dim doc As New XmlDocument()

        doc.PreserveWhitespace = False
        ' A file that is not well-formed XML throws here, before any branch runs, and this method
        ' does not catch it.
        doc.Load(xmlFile)

        If doc.SelectSingleNode("//HDon/DLHDon") IsNot Nothing Then
            _fileTypeView = "invoice"
            _invName = "HD"
            Me.ShowInvoice_NewXML(xmlFile, xsltFile)
        ElseIf doc.SelectSingleNode("//CTu/DLCTu") IsNot Nothing Then
            _fileTypeView = "ct_ktt"
            _invName = "CT"
            Me.ShowCT_KTT(xmlFile, xsltFile)
        ElseIf doc.SelectSingleNode("//Invoice/Content") IsNot Nothing Then
            ' No signature checks on this branch. The slug joins SerialNo, InvoicePattern and
            ' InvoiceNo (passed through Util.AddZero with 7) using "-". If any of those nodes is
            ' missing, the resulting NullReferenceException is swallowed and _invName stays empty.
            _isDCV_OldSys = True
            Try
                _invName = Util.CreateSlug(String.Join("-", {doc.SelectSingleNode("//Invoice/Content/SerialNo").InnerText,
                                            doc.SelectSingleNode("//Invoice/Content/InvoicePattern").InnerText, Util.AddZero(doc.SelectSingleNode("//Invoice/Content/InvoiceNo").InnerText, 7, True)}), "-", 32).ToUpper()
            Catch ex As Exception

            End Try
            Me.TranformXsl(xmlFile, xsltFile)
        Else
            ' Only this branch demands an XSLT path up front; the other branches check the path
            ' inside their show routines, and Invoice/Content falls back to the bundled template.
            If String.IsNullOrEmpty(xsltFile) Then
                Util.ShowMessage(Util.MessageType.Warning, "Không tìm thấy mẫu định dạng hỗ trợ (xslt).", "")
                Return
            End If


            ' GetElementsByTagName matches the qualified name, so the prefixed form requires the
            ' literal prefix "inv"; the unprefixed "invoice" is the fallback. Only the first child
            ' of the first match is inspected.
            Dim invElements As XmlNodeList = doc.GetElementsByTagName("inv:invoice")
            Dim invElement As XmlNode = Nothing


            If (invElements.Count = 0) Then
                invElements = doc.GetElementsByTagName("invoice")
                If invElements.Count > 0 Then
                    invElement = invElements.Item(0).ChildNodes(0)
                End If
            Else
                invElement = invElements.Item(0).ChildNodes(0)
            End If


            ' Reached when neither element name is present, or when the matched element has no
            ' child nodes.
            If invElements Is Nothing Or invElement Is Nothing Then
                Util.ShowMessage(Util.MessageType.Warning, "Định dạng file không đúng.", "")
                Return
            End If
            ' The invoice loop returns as soon as it finds a match, so invoice markers take
            ' precedence over contract markers. If no child name appears in either list, nothing
            ' is rendered and no message is shown.
            Dim checkInvoices = New String() {"inv:sellerAppRecordId", "inv:originalInvoice", "inv:invoiceIssuedDate"}
            Dim checkContracts = New String() {"ChiCuc", "CmpnPosition_BySign", "CusPosition_BySign"}
            If invElement.HasChildNodes Then
                Dim i As Int16
                For i = 0 To invElement.ChildNodes.Count - 1
                    If checkInvoices.Contains(invElement.ChildNodes(i).Name) Then
                        ShowInvoice(xmlFile, xsltFile)
                        _fileTypeView = "invoice"
                        Return
                    End If
                Next

                For i = 0 To invElement.ChildNodes.Count - 1
                    If checkContracts.Contains(invElement.ChildNodes(i).Name) Then
                        ShowContract(xmlFile, xsltFile)
                        _fileTypeView = "contract"
                        Exit For
                    End If
                Next

            End If


        End If
    End Sub


    ''' <summary>
    ''' Renders the Invoice/Content layout without any signature check. An empty template path falls
    ''' back to the bundled DCV template only when _isDCV_OldSys is set; otherwise File.Exists on
    ''' the empty path is False and the warning is shown.
    ''' </summary>
    Private Sub TranformXsl(xmlFile As String, Optional xsltFile As String = "")
        If String.IsNullOrEmpty(xsltFile) Then
            'Kiem tra tung loai hoa don, ca hoa don dien tu voi hoa don GTGT cu
            If _isDCV_OldSys Then
                xsltFile = Path.Combine(Application.StartupPath, "NORVARIA", "Template", "dcv_einvoice_template.xslt")
            End If
        End If
        If Not File.Exists(xsltFile) Then
            Util.ShowMessage(Util.MessageType.Warning, "Không tìm thấy file mẫu xsl: " & xsltFile, "")
            Return
        End If
        Dim xslt As New XslCompiledTransform()
        Dim argsOut As XsltArgumentList = New XsltArgumentList()
        Dim rs As StringBuilder = New StringBuilder()
        Dim writer As New StringWriter(rs)

        Dim reader As XmlReader = XmlReader.Create(xmlFile)
        xslt.Load(xsltFile)
        ''Chuyển đổi xml thành html
        xslt.Transform(reader, argsOut, writer)
        Dim htmlString As String = rs.ToString

        Dim imageStr As String = "data:image/png;base64,iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAABGdBTUEAALGPC/xhBQAAAAlwSFlzAAAOwwAADsMBx2+oZAAAAAxJREFUGFdj+P//PwAF/gL+pzWBhAAAAABJRU5ErkJggg=="
        ' The template emits "@SSSSS" where an image source belongs. Every occurrence is replaced
        ' with an embedded PNG data URI, so the page needs no separate image file.
        htmlString = htmlString.Replace("@SSSSS", imageStr)

        ''Nạp dữ liệu vào trình xem ở đây là trình xem của IE
        writer.Close()
        rs.Clear()
        reader.Close()
        ' Same output path as the show routines, so each render replaces the previous one; the Tag
        ' assignment below lets btnPDF find the page.
        Dim htmlFolder As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "html")
        Directory.CreateDirectory(htmlFolder)
        Dim htmlFile As String = System.IO.Path.Combine(htmlFolder, "invoice.html")
        File.WriteAllText(htmlFile, htmlString)
        Me.webViewer.Navigate(htmlFile)
        webViewer.Tag = htmlFile
        IEDoc = webViewer.Document

    End Sub

    ''' <summary>
    ''' Handles the legacy inv:invoice layout. It clears every per-file field first so that nothing
    ''' from the previous file survives an early return, then reads tax codes and identifiers. It
    ''' verifies the seller signature and, only when that is valid, the buyer signature, and finally
    ''' renders the page.
    ''' </summary>
    Private Sub ShowInvoice(xmlFile As String, xsltFile As String)
        _noAllowSignMsg = ""
        _sellSignInfo = Nothing
        _buyerSignInfo = Nothing

        _cert_Saler = Nothing
        _cert_Buyer = Nothing
        Me._sellerTaxCode = ""
        Me._buyerTaxCode = ""
        Me._xmlFile = xmlFile
        Me._xsltFile = xsltFile
        Me._merchantID = ""
        Me._sampleID = ""
        Me._oid = ""
        Me._privateCode = ""
        Me._invcode = ""

        Try
            ' These path checks run after the reset, so a rejected path still clears the previous
            ' state while the previously rendered page stays in the viewer.
            If String.IsNullOrWhiteSpace(xmlFile) OrElse Not File.Exists(xmlFile) Then
                Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file dữ liệu hóa đơn hoặc file không tồn tại.", "")
                Return
            End If

            If String.IsNullOrWhiteSpace(xsltFile) OrElse Not File.Exists(xsltFile) Then
                Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file mẫu hóa đơn hoặc file không tồn tại.", "")
                Return
            End If
            Me.lblSellerSignRaw.Visible = True

            Try
                Dim doc As New XmlDocument()
                doc.PreserveWhitespace = False
                doc.Load(xmlFile)


                Dim invElements As XmlNodeList = doc.GetElementsByTagName("inv:invoice")
                ' Any missing element, including the absence of inv:invoice itself, raises a
                ' NullReferenceException that the catch below turns into the format message.
                Dim invElement As XmlNode = invElements.Item(0).ChildNodes(0)
                Me._sellerTaxCode = invElement.Item("inv:sellerTaxCode").InnerText
                Me._buyerTaxCode = invElement.Item("inv:buyerTaxCode").InnerText

                Me._invFullName = invElement.Item("inv:invoiceSeries").InnerText.Replace("/", "_").Replace("\", "_") & "_" & invElement.Item("inv:invoiceNumber").InnerText & _suffixName
                Dim invtype As String = invElement.Item("inv:invoiceType").InnerText
                ' The part before the first "|" goes to _merchantID and the second part to
                ' _sampleID; for example "A|B|C" gives "A" and "B". Without a "|" both stay empty
                ' and _noAllowSignMsg records that the file lacks the data needed for buyer
                ' signing.
                If invtype.Contains("|") Then
                    Me._merchantID = invtype.Split("|")(0)
                    Me._sampleID = invtype.Split("|")(1)
                Else
                    _noAllowSignMsg = "File hóa đơn phát sinh thuộc phiên bản cũ của hệ thống, không đủ thông tin để khách hàng ký số."
                End If
                Me._oid = invElement.Item("inv:invoiceAppRecordId").InnerText
                Me._invcode = invElement.Item("inv:invoiceNumber").InnerText
                Me._privateCode = invElement.Item("inv:privateCode").InnerText
            Catch ex As Exception
                Util.ShowMessage(Util.MessageType.Error, "FILE DỮ LIỆU KHÔNG ĐÚNG ĐỊNH DẠNG | HOẶC KHÔNG PHẢI CỦA HỆ THỐNG WELMENO BOSEVAT PHÁT HÀNH", "")
                Return
            End Try

            _sellSignInfo = New SignTokenEx.MySignInfo
            ' The first check keeps whitespace and the retry strips it, because whitespace text
            ' nodes are part of the signed content and change the digest. The retry result
            ' replaces the first one even when its error kind differs.
            _sellSignInfo = CheckSignInfo(xmlFile, SignOf.SELLER, Me._sellerTaxCode, True)
            If Not _sellSignInfo.isValidSign Then
                _sellSignInfo = CheckSignInfo(xmlFile, SignOf.SELLER, Me._sellerTaxCode, False)
            End If

            If _sellSignInfo.isValidSign Then
                ''Check xong tất cả
                With lblSignSellerStatus
                    .Text = "CHỮ KÝ HỢP LỆ"
                    .ForeColor = System.Drawing.Color.DarkGreen
                    .BackColor = Color.White
                End With
                lblSellerSignInfo.Text = _sellSignInfo.signCompanyName & vbCrLf & "MST: " & _sellSignInfo.signTaxNumber


                ' The buyer is checked only after the seller signature is valid; otherwise
                ' _buyerSignInfo stays Nothing.
                _buyerSignInfo = New SignTokenEx.MySignInfo
                _buyerSignInfo = CheckSignInfo(xmlFile, SignOf.BUYER, Me._buyerTaxCode, True)
                If Not _buyerSignInfo.isValidSign Then
                    _buyerSignInfo = CheckSignInfo(xmlFile, SignOf.BUYER, Me._buyerTaxCode, False)
                End If
                ' There are three buyer outcomes. A valid signature or INVALIDSIGN/INVALIDCONTENT
                ' shows GroupBoxBuyerSign2 with green or red status, and NOSIGN swaps in
                ' GroupBoxBuyerSign1 at the shared location. Any other signErr leaves the group
                ' boxes as they were.
                If _buyerSignInfo.isValidSign Then
                    Me.GroupBoxBuyerSign1.Visible = False
                    Me.GroupBoxBuyerSign2.Visible = True
                    Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation
                    With lblSignBuyerStatus
                        .Text = "CHỮ KÝ HỢP LỆ"
                        .ForeColor = System.Drawing.Color.DarkGreen
                        .BackColor = Color.Honeydew
                    End With
                    lblBuyerSignInfo.Text = _buyerSignInfo.signCompanyName & vbCrLf & "MST: " & _buyerSignInfo.signTaxNumber
                    lblBuyerSignRaw.Visible = True

                ElseIf _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDSIGN Or
                    _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDCONTENT Then
                    Me.GroupBoxBuyerSign1.Visible = False
                    Me.GroupBoxBuyerSign2.Visible = True
                    Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation
                    With lblSignBuyerStatus
                        .Text = "CHỮ KÝ KHÔNG HỢP LỆ"
                        .ForeColor = System.Drawing.Color.OrangeRed
                        .BackColor = Color.Cornsilk
                    End With
                    lblBuyerSignInfo.Text = _buyerSignInfo.message
                ElseIf _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.NOSIGN Then
                    Me.GroupBoxBuyerSign2.Visible = False
                    Me.GroupBoxBuyerSign1.Visible = True
                    Me.GroupBoxBuyerSign1.Location = Me._groupBuyerLocation
                    ''Chưa kí còn phải kí phần dưới
                End If


            Else
                With lblSignSellerStatus
                    .Text = "CHỮ KÝ KHÔNG HỢP LỆ"
                    .ForeColor = System.Drawing.Color.OrangeRed
                    .BackColor = Color.GhostWhite
                End With
                ' IIf evaluates both arguments and returns Object; the fallback text is used only
                ' when the check produced no message.
                lblSellerSignInfo.Text = IIf(String.IsNullOrWhiteSpace(_sellSignInfo.message), "Hoá đơn có thể bị chỉnh sửa hoặc sai dữ liệu", _sellSignInfo.message)
                Me.GroupBoxBuyerSign1.Visible = False
                Me.GroupBoxBuyerSign2.Visible = True
                Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation
                ''Seller chua kí không check đc nên buyer cũng chưa thể ký
                With lblSignBuyerStatus
                    .Text = "---"
                    .ForeColor = System.Drawing.Color.OrangeRed
                    .BackColor = Color.Cornsilk
                End With
                lblBuyerSignInfo.Text = ""

            End If

            Dim htmlFolder As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "html")
            Directory.CreateDirectory(htmlFolder)
            Dim htmlFile As String = System.IO.Path.Combine(htmlFolder, "invoice.html")
            ' _buyerSignInfo is Nothing here when the seller check failed, so the buyer flag
            ' passed is False; with an invalid seller GenHTMLFile hides both blocks anyway.
            If Not _buyerSignInfo Is Nothing Then
                GenHTMLFile(xmlFile, xsltFile, _sellSignInfo.isValidSign, _buyerSignInfo.isValidSign, htmlFile)
            Else

                GenHTMLFile(xmlFile, xsltFile, _sellSignInfo.isValidSign, False, htmlFile)

            End If
            Me.webViewer.Navigate(htmlFile)
            webViewer.Tag = htmlFile
            IEDoc = webViewer.Document
        Catch ex As Exception

            ' Reports errors from rendering, file writing or UI updates after parsing, including
            ' the exception text.
            Util.ShowMessage(Util.MessageType.Error, "LỖI KHI XEM HÓA ĐƠN, VUI LÒNG LIÊN HỆ WELMENO SUPPORT " &
                             vbCrLf & "ERRDETAIL:" & ex.Message, "")


        End Try


    End Sub

    ''' <summary>
    ''' Contract counterpart of ShowInvoice. It reads TaxCode, CusTax and OID from the first child
    ''' of the unprefixed invoice element, verifies the seller, then verifies the buyer whatever the
    ''' seller result, and renders. Unlike ShowInvoice, path errors return before any field is
    ''' reset, and _noAllowSignMsg, _merchantID and _sampleID are left untouched.
    ''' </summary>
    Private Sub ShowContract(xmlFile As String, xsltFile As String)
        Dim isCheck As Boolean = True
        If String.IsNullOrWhiteSpace(xmlFile) OrElse Not File.Exists(xmlFile) Then
            Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file dữ liệu hợp đồng hoặc file không tồn tại.", "")
            Return
        End If

        If String.IsNullOrWhiteSpace(xsltFile) OrElse Not File.Exists(xsltFile) Then
            Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file mẫu hợp đồng hoặc file không tồn tại.", "")
            Return
        End If

        _sellSignInfo = Nothing
        _buyerSignInfo = Nothing

        _cert_Saler = Nothing
        _cert_Buyer = Nothing

        Me._sellerTaxCode = ""
        Me._buyerTaxCode = ""

        Me._xmlFile = xmlFile
        Me._xsltFile = xsltFile

        Try
            Dim doc As New XmlDocument()
            doc.PreserveWhitespace = False
            doc.Load(xmlFile)

            Dim invElements As XmlNodeList = doc.GetElementsByTagName("invoice")
            Dim invElement As XmlNode = invElements.Item(0).ChildNodes(0)
            Me._sellerTaxCode = invElement.Item("TaxCode").InnerText
            Me._buyerTaxCode = invElement.Item("CusTax").InnerText
            ' Cleared because the contract layout carries no series, invoice number or private
            ' code.
            Me._invFullName = ""
            Me._oid = invElement.Item("OID").InnerText
            Me._invcode = ""
            Me._privateCode = ""



        Catch ex As Exception
            Util.ShowMessage(Util.MessageType.Error, "FILE DỮ LIỆU KHÔNG ĐÚNG ĐỊNH DẠNG | HOẶC KHÔNG PHẢI CỦA HỆ THỐNG WELMENO BOSEVAT PHÁT HÀNH", "")
            Return
        End Try

        _sellSignInfo = New SignTokenEx.MySignInfo
        _sellSignInfo = CheckSignInfo(xmlFile, SignOf.SELLER, Me._sellerTaxCode, True)
        If Not _sellSignInfo.isValidSign Then
            _sellSignInfo = CheckSignInfo(xmlFile, SignOf.SELLER, Me._sellerTaxCode, False)
        End If

        Me.lblSellerSignRaw.Visible = True

        If _sellSignInfo.isValidSign Then
            With Me.lblSignSellerStatus
                .Text = "CHỮ KÝ HỢP LỆ"
                .ForeColor = System.Drawing.Color.DarkGreen
                .BackColor = Color.White
            End With
            lblSellerSignInfo.Text = _sellSignInfo.signCompanyName & vbCrLf & "MST: " & _sellSignInfo.signTaxNumber
        Else
            With lblSignSellerStatus
                .Text = "CHỮ KÝ KHÔNG HỢP LỆ"
                .ForeColor = System.Drawing.Color.OrangeRed
                .BackColor = Color.GhostWhite
            End With
            lblSellerSignInfo.Text = IIf(String.IsNullOrWhiteSpace(_sellSignInfo.message), "Hoá đơn có thể bị chỉnh sửa hoặc sai dữ liệu", _sellSignInfo.message)
            Me.GroupBoxBuyerSign1.Visible = False
            Me.GroupBoxBuyerSign2.Visible = True
            Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation

            ''Seller chua kí không check đc nên buyer cũng chưa thể ký
            With lblSignBuyerStatus
                .Text = "---"
                .ForeColor = System.Drawing.Color.OrangeRed
                .BackColor = Color.Cornsilk
            End With
            lblBuyerSignInfo.Text = ""

        End If

        ' isCheck is never changed from True, so this branch always runs and the buyer UI below
        ' overwrites the "---" status that was set for an invalid seller.
        If _sellSignInfo.isValidSign Or isCheck Then

            ''Buyer
            _buyerSignInfo = New SignTokenEx.MySignInfo
            _buyerSignInfo = CheckSignInfo(xmlFile, SignOf.BUYER, Me._buyerTaxCode, True)
            If Not _buyerSignInfo.isValidSign Then
                _buyerSignInfo = CheckSignInfo(xmlFile, SignOf.BUYER, Me._buyerTaxCode, False)
            End If


            If _buyerSignInfo.isValidSign Then
                Me.GroupBoxBuyerSign1.Visible = False
                Me.GroupBoxBuyerSign2.Visible = True
                Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation

                With lblSignBuyerStatus
                    .Text = "CHỮ KÝ HỢP LỆ"
                    .ForeColor = System.Drawing.Color.DarkGreen
                    .BackColor = Color.Honeydew
                End With
                lblBuyerSignInfo.Text = _buyerSignInfo.signCompanyName & vbCrLf & "MST: " & _buyerSignInfo.signTaxNumber
                lblBuyerSignRaw.Visible = True
            ElseIf _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDSIGN Or
                    _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDCONTENT Then
                Me.GroupBoxBuyerSign1.Visible = False
                Me.GroupBoxBuyerSign2.Visible = True
                Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation

                With lblSignBuyerStatus
                    .Text = "CHỮ KÝ KHÔNG HỢP LỆ"
                    .ForeColor = System.Drawing.Color.OrangeRed
                    .BackColor = Color.Cornsilk
                End With
                lblBuyerSignInfo.Text = _buyerSignInfo.message


            ElseIf _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.NOSIGN Then
                ''Chưa kí còn phải kí phần dưới
                Me.GroupBoxBuyerSign2.Visible = False
                Me.GroupBoxBuyerSign1.Visible = True
                Me.GroupBoxBuyerSign1.Location = Me._groupBuyerLocation
            End If
        End If


        Dim htmlFolder As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "html")
        Directory.CreateDirectory(htmlFolder)
        Dim htmlFile As String = System.IO.Path.Combine(htmlFolder, "invoice.html")
        ' CheckSignInfo always returns an object and the buyer branch always runs, so
        ' _buyerSignInfo is set by this point.
        If Not _buyerSignInfo Is Nothing Then
            GenHTMLFile(xmlFile, xsltFile, _sellSignInfo.isValidSign, _buyerSignInfo.isValidSign, htmlFile)
        Else

            GenHTMLFile(xmlFile, xsltFile, _sellSignInfo.isValidSign, False, htmlFile)

        End If
        Me.webViewer.Navigate(htmlFile)
        webViewer.Tag = htmlFile
        IEDoc = webViewer.Document
    End Sub

    ''' <summary>
    ''' Handles the HDon/DLHDon layout with the same reset and path checks as ShowInvoice.
    ''' Signatures are verified by SignTokenEx.VerifyXMLSignFile_NewXml on the file text rather than
    ''' by CheckSignInfo. Both parties are always verified, and certificates are stored only for
    ''' valid signatures.
    ''' </summary>
    Private Sub ShowInvoice_NewXML(xmlFile As String, xsltFile As String)
        _noAllowSignMsg = ""
        _sellSignInfo = Nothing
        _buyerSignInfo = Nothing

        _cert_Saler = Nothing
        _cert_Buyer = Nothing
        Me._sellerTaxCode = ""
        Me._buyerTaxCode = ""
        Me._xmlFile = xmlFile
        Me._xsltFile = xsltFile
        Me._merchantID = ""
        Me._sampleID = ""
        Me._oid = ""
        Me._privateCode = ""
        Me._invcode = ""

        Try
            If String.IsNullOrWhiteSpace(xmlFile) OrElse Not File.Exists(xmlFile) Then
                Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file dữ liệu hóa đơn hoặc file không tồn tại.", "")
                Return
            End If

            If String.IsNullOrWhiteSpace(xsltFile) OrElse Not File.Exists(xsltFile) Then
                Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file mẫu hóa đơn hoặc file không tồn tại.", "")
                Return
            End If
            Me.lblSellerSignRaw.Visible = True

            Try
                Dim doc As New XmlDocument()
                doc.Load(xmlFile)

                ' Tax codes are optional here, and a missing MST node leaves the code empty. The
                ' three TTChung nodes are required: "K", "AB" and "123" give "K AB 123", and a
                ' missing node throws and aborts with the format message.
                Dim tmpNode As XmlNode = doc.SelectSingleNode("//HDon/DLHDon/NDHDon/NBan/MST")
                If tmpNode Is Nothing Then
                    Me._sellerTaxCode = ""
                Else
                    Me._sellerTaxCode = tmpNode.InnerText
                End If


                tmpNode = doc.SelectSingleNode("//HDon/DLHDon/NDHDon/NMua/MST")
                If tmpNode Is Nothing Then
                    Me._buyerTaxCode = ""
                Else
                    Me._buyerTaxCode = tmpNode.InnerText
                End If

                Me._invFullName = doc.SelectSingleNode("//HDon/DLHDon/TTChung/KHMSHDon").InnerText & " " & doc.SelectSingleNode("//HDon/DLHDon/TTChung/KHHDon").InnerText & " " & doc.SelectSingleNode("//HDon/DLHDon/TTChung/SHDon").InnerText


            Catch ex As Exception
                Util.ShowMessage(Util.MessageType.Error, "FILE DỮ LIỆU KHÔNG ĐÚNG ĐỊNH DẠNG | HOẶC KHÔNG PHẢI CỦA HỆ THỐNG WELMENO BOSEVAT PHÁT HÀNH" & vbCrLf &
                                 "ERRDETAIL: " & ex.Message, "")
                Return
            End Try

            ' The file is read again as text because the verifier takes XML content rather than a
            ' path.
            Dim xmlContent As String = System.IO.File.ReadAllText(xmlFile)
            Dim signInfo As SignTokenEx.MySignInfo = New SignTokenEx.MySignInfo


            Dim svXmlSign As SignTokenEx = New SignTokenEx

            ' The whitespace-stripped retry runs only when the first attempt failed for a reason
            ' other than NOSIGN. A missing signature stays missing whatever the whitespace
            ' setting, so that result is kept.
            signInfo = svXmlSign.VerifyXMLSignFile_NewXml(xmlContent, SignTokenEx.SignParty.SELLER, True)
            If Not signInfo.isValidSign And signInfo.signErr <> SignTokenEx.MySignInfo.ErrType.NOSIGN Then
                signInfo = svXmlSign.VerifyXMLSignFile_NewXml(xmlContent, SignTokenEx.SignParty.SELLER, False)
            End If

            If signInfo.isValidSign Then
                _cert_Saler = signInfo.cert
            End If
            ' The result is kept whether or not it is valid, but _cert_Saler, cleared at the
            ' start, is filled only for a valid signature, so the seller link shows nothing
            ' otherwise.
            _sellSignInfo = signInfo


            ' The buyer is verified even when the seller failed. The UI below then ignores the
            ' buyer result and shows "---", and GenHTMLFile hides both blocks.
            signInfo = svXmlSign.VerifyXMLSignFile_NewXml(xmlContent, SignTokenEx.SignParty.BUYER, True)
            If Not signInfo.isValidSign And signInfo.signErr <> SignTokenEx.MySignInfo.ErrType.NOSIGN Then
                signInfo = svXmlSign.VerifyXMLSignFile_NewXml(xmlContent, SignTokenEx.SignParty.BUYER, False)
            End If
            If signInfo.isValidSign Then
                _cert_Buyer = signInfo.cert
            End If
            _buyerSignInfo = signInfo


            If _sellSignInfo.isValidSign Then
                ''Check xong tất cả
                With lblSignSellerStatus
                    .Text = "CHỮ KÝ HỢP LỆ"
                    .ForeColor = System.Drawing.Color.DarkGreen
                    .BackColor = Color.White
                End With
                lblSellerSignInfo.Text = _sellSignInfo.signCompanyName & vbCrLf & "MST: " & _sellSignInfo.signTaxNumber

                If _buyerSignInfo.isValidSign Then
                    Me.GroupBoxBuyerSign1.Visible = False
                    Me.GroupBoxBuyerSign2.Visible = True
                    Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation
                    With lblSignBuyerStatus
                        .Text = "CHỮ KÝ HỢP LỆ"
                        .ForeColor = System.Drawing.Color.DarkGreen
                        .BackColor = Color.Honeydew
                    End With
                    lblBuyerSignInfo.Text = _buyerSignInfo.signCompanyName & vbCrLf & "MST: " & _buyerSignInfo.signTaxNumber
                    lblBuyerSignRaw.Visible = True

                ElseIf _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDSIGN Or
                    _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDCONTENT Then
                    Me.GroupBoxBuyerSign1.Visible = False
                    Me.GroupBoxBuyerSign2.Visible = True
                    Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation
                    With lblSignBuyerStatus
                        .Text = "CHỮ KÝ KHÔNG HỢP LỆ"
                        .ForeColor = System.Drawing.Color.OrangeRed
                        .BackColor = Color.Cornsilk
                    End With
                    lblBuyerSignInfo.Text = _buyerSignInfo.message
                ElseIf _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.NOSIGN Then
                    Me.GroupBoxBuyerSign2.Visible = False
                    Me.GroupBoxBuyerSign1.Visible = True
                    Me.GroupBoxBuyerSign1.Location = Me._groupBuyerLocation
                    ''Chưa kí còn phải kí phần dưới
                End If


            Else
                With lblSignSellerStatus
                    .Text = "CHỮ KÝ KHÔNG HỢP LỆ"
                    .ForeColor = System.Drawing.Color.OrangeRed
                    .BackColor = Color.GhostWhite
                End With
                lblSellerSignInfo.Text = IIf(String.IsNullOrWhiteSpace(_sellSignInfo.message), "Hoá đơn có thể bị chỉnh sửa hoặc sai dữ liệu", _sellSignInfo.message)
                Me.GroupBoxBuyerSign1.Visible = False
                Me.GroupBoxBuyerSign2.Visible = True
                Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation
                ''Seller chua kí không check đc nên buyer cũng chưa thể ký
                With lblSignBuyerStatus
                    .Text = "---"
                    .ForeColor = System.Drawing.Color.OrangeRed
                    .BackColor = Color.Cornsilk
                End With
                lblBuyerSignInfo.Text = ""

            End If

            Dim htmlFolder As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "html")
            Directory.CreateDirectory(htmlFolder)
            Dim htmlFile As String = System.IO.Path.Combine(htmlFolder, "invoice.html")
            ' _buyerSignInfo is always assigned above on this path, so its validity is passed
            ' directly.
            If Not _buyerSignInfo Is Nothing Then
                GenHTMLFile(xmlFile, xsltFile, _sellSignInfo.isValidSign, _buyerSignInfo.isValidSign, htmlFile)
            Else

                GenHTMLFile(xmlFile, xsltFile, _sellSignInfo.isValidSign, False, htmlFile)

            End If
            Me.webViewer.Navigate(htmlFile)
            webViewer.Tag = htmlFile
            IEDoc = webViewer.Document
        Catch ex As Exception

            Util.ShowMessage(Util.MessageType.Error, "LỖI KHI XEM HÓA ĐƠN, VUI LÒNG LIÊN HỆ WELMENO SUPPORT " &
                             vbCrLf & "ERRDETAIL:" & ex.Message, "")


        End Try


    End Sub

    ''' <summary>
    ''' Voucher counterpart of ShowInvoice_NewXML for the CTu/DLCTu layout, with identical
    ''' verification and UI steps. The party tax codes come from TCTTNhap and NNThue and are
    ''' required rather than optional, and the messages use voucher wording.
    ''' </summary>
    Private Sub ShowCT_KTT(xmlFile As String, xsltFile As String)
        _noAllowSignMsg = ""
        _sellSignInfo = Nothing
        _buyerSignInfo = Nothing

        _cert_Saler = Nothing
        _cert_Buyer = Nothing
        Me._sellerTaxCode = ""
        Me._buyerTaxCode = ""
        Me._xmlFile = xmlFile
        Me._xsltFile = xsltFile
        Me._merchantID = ""
        Me._sampleID = ""
        Me._oid = ""
        Me._privateCode = ""
        Me._invcode = ""

        Try
            If String.IsNullOrWhiteSpace(xmlFile) OrElse Not File.Exists(xmlFile) Then
                Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file dữ liệu hóa đơn hoặc file không tồn tại.", "")
                Return
            End If

            If String.IsNullOrWhiteSpace(xsltFile) OrElse Not File.Exists(xsltFile) Then
                Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file mẫu hóa đơn hoặc file không tồn tại.", "")
                Return
            End If
            Me.lblSellerSignRaw.Visible = True

            Try
                Dim doc As New XmlDocument()
                doc.Load(xmlFile)

                ' Every node read here is required; a missing one raises a NullReferenceException,
                ' caught below, which ends the view with the format message.
                Me._sellerTaxCode = doc.SelectSingleNode("//CTu/DLCTu/NDCTu/TCTTNhap/MST").InnerText
                Me._buyerTaxCode = doc.SelectSingleNode("//CTu/DLCTu/NDCTu/NNThue/MST").InnerText
                Me._invFullName = doc.SelectSingleNode("//CTu/DLCTu/TTChung/KHMSHDon").InnerText & " " & doc.SelectSingleNode("//CTu/DLCTu/TTChung/KHHDon").InnerText & " " & doc.SelectSingleNode("//CTu/DLCTu/TTChung/SHDon").InnerText


            Catch ex As Exception
                Util.ShowMessage(Util.MessageType.Error, "FILE DỮ LIỆU KHÔNG ĐÚNG ĐỊNH DẠNG | HOẶC KHÔNG PHẢI CỦA HỆ THỐNG WELMENO BOSEVAT PHÁT HÀNH" & vbCrLf &
                                 "ERRDETAIL: " & ex.Message, "")
                Return
            End Try

            Dim xmlContent As String = System.IO.File.ReadAllText(xmlFile)
            Dim signInfo As SignTokenEx.MySignInfo = New SignTokenEx.MySignInfo


            Dim svXmlSign As SignTokenEx = New SignTokenEx

            signInfo = svXmlSign.VerifyXMLSignFile_NewXml(xmlContent, SignTokenEx.SignParty.SELLER, True)
            If Not signInfo.isValidSign And signInfo.signErr <> SignTokenEx.MySignInfo.ErrType.NOSIGN Then
                signInfo = svXmlSign.VerifyXMLSignFile_NewXml(xmlContent, SignTokenEx.SignParty.SELLER, False)
            End If

            If signInfo.isValidSign Then
                _cert_Saler = signInfo.cert
            End If
            _sellSignInfo = signInfo


            signInfo = svXmlSign.VerifyXMLSignFile_NewXml(xmlContent, SignTokenEx.SignParty.BUYER, True)
            If Not signInfo.isValidSign And signInfo.signErr <> SignTokenEx.MySignInfo.ErrType.NOSIGN Then
                signInfo = svXmlSign.VerifyXMLSignFile_NewXml(xmlContent, SignTokenEx.SignParty.BUYER, False)
            End If
            If signInfo.isValidSign Then
                _cert_Buyer = signInfo.cert
            End If
            _buyerSignInfo = signInfo


            If _sellSignInfo.isValidSign Then
                ''Check xong tất cả
                With lblSignSellerStatus
                    .Text = "CHỮ KÝ HỢP LỆ"
                    .ForeColor = System.Drawing.Color.DarkGreen
                    .BackColor = Color.White
                End With
                lblSellerSignInfo.Text = _sellSignInfo.signCompanyName & vbCrLf & "MST: " & _sellSignInfo.signTaxNumber

                If _buyerSignInfo.isValidSign Then
                    Me.GroupBoxBuyerSign1.Visible = False
                    Me.GroupBoxBuyerSign2.Visible = True
                    Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation
                    With lblSignBuyerStatus
                        .Text = "CHỮ KÝ HỢP LỆ"
                        .ForeColor = System.Drawing.Color.DarkGreen
                        .BackColor = Color.Honeydew
                    End With
                    lblBuyerSignInfo.Text = _buyerSignInfo.signCompanyName & vbCrLf & "MST: " & _buyerSignInfo.signTaxNumber
                    lblBuyerSignRaw.Visible = True

                ElseIf _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDSIGN Or
                    _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDCONTENT Then
                    Me.GroupBoxBuyerSign1.Visible = False
                    Me.GroupBoxBuyerSign2.Visible = True
                    Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation
                    With lblSignBuyerStatus
                        .Text = "CHỮ KÝ KHÔNG HỢP LỆ"
                        .ForeColor = System.Drawing.Color.OrangeRed
                        .BackColor = Color.Cornsilk
                    End With
                    lblBuyerSignInfo.Text = _buyerSignInfo.message
                ElseIf _buyerSignInfo.signErr = SignTokenEx.MySignInfo.ErrType.NOSIGN Then
                    Me.GroupBoxBuyerSign2.Visible = False
                    Me.GroupBoxBuyerSign1.Visible = True
                    Me.GroupBoxBuyerSign1.Location = Me._groupBuyerLocation
                    ''Chưa kí còn phải kí phần dưới
                End If


            Else
                With lblSignSellerStatus
                    .Text = "CHỮ KÝ KHÔNG HỢP LỆ"
                    .ForeColor = System.Drawing.Color.OrangeRed
                    .BackColor = Color.GhostWhite
                End With
                lblSellerSignInfo.Text = IIf(String.IsNullOrWhiteSpace(_sellSignInfo.message), "Chứng từ có thể bị chỉnh sửa hoặc sai dữ liệu", _sellSignInfo.message)
                Me.GroupBoxBuyerSign1.Visible = False
                Me.GroupBoxBuyerSign2.Visible = True
                Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation
                ''Seller chua kí không check đc nên buyer cũng chưa thể ký
                With lblSignBuyerStatus
                    .Text = "---"
                    .ForeColor = System.Drawing.Color.OrangeRed
                    .BackColor = Color.Cornsilk
                End With
                lblBuyerSignInfo.Text = ""

            End If

            Dim htmlFolder As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "html")
            Directory.CreateDirectory(htmlFolder)
            Dim htmlFile As String = System.IO.Path.Combine(htmlFolder, "invoice.html")
            If Not _buyerSignInfo Is Nothing Then
                GenHTMLFile(xmlFile, xsltFile, _sellSignInfo.isValidSign, _buyerSignInfo.isValidSign, htmlFile)
            Else

                GenHTMLFile(xmlFile, xsltFile, _sellSignInfo.isValidSign, False, htmlFile)

            End If
            Me.webViewer.Navigate(htmlFile)
            webViewer.Tag = htmlFile
            IEDoc = webViewer.Document
        Catch ex As Exception

            Util.ShowMessage(Util.MessageType.Error, "LỖI KHI XEM CHỨNG TỪ, VUI LÒNG LIÊN HỆ WELMENO SUPPORT " &
                             vbCrLf & "ERRDETAIL:" & ex.Message, "")


        End Try

    End Sub

    ''' <summary>
    ''' Kiểm tra chữ kí dựa theo bên kí và trả về thông tin người kí và TTKD
    ''' </summary>
    ''' <param name="xmlSignFile"></param>
    ''' <param name="checkSignFor">Chữ kí của ai? "buyer" hay "seller"</param>
    ''' <returns></returns>
    Private Function CheckSignInfo(xmlSignFile As String, checkSignFor As SignOf, Optional checkTaxCode As String = "",
                                   Optional preserveWhitespace As Boolean = False) As SignTokenEx.MySignInfo

        ' Verifies one party's XML signature against the file. It returns NOSIGN when no Signature
        ' carries that party's ID. It returns INVALIDCONTENT when loading, certificate access or
        ' subject parsing throws. It returns INVALIDSIGN when checkTaxCode is given and differs
        ' from the tax number in the certificate subject. When CheckSignature simply returns
        ' False, signErr keeps whatever value the MySignInfo constructor gives it.
        Dim _signInfo As SignTokenEx.MySignInfo = New SignTokenEx.MySignInfo()
        _signInfo.data = ""
        Try
            Dim doc As New XmlDocument()
            doc.PreserveWhitespace = preserveWhitespace
            doc.Load(xmlSignFile)

            ' GetSignatureElement loads its own copy of the file, so signElement belongs to a
            ' different XmlDocument than doc, and edits to one do not affect the other.
            Dim signElement As XmlElement = Me.GetSignatureElement(xmlSignFile, IIf(checkSignFor = SignOf.BUYER, "buyer", "seller"), preserveWhitespace)

            If signElement Is Nothing Then
                _signInfo.isValidSign = False
                _signInfo.message = "Node <Signature> Not Found"
                _signInfo.signErr = SignTokenEx.MySignInfo.ErrType.NOSIGN
                Return _signInfo
            End If

            Dim xmlSigned As SignedXml


            ''Neu la kiem tra seller thi remove chu ky buyer ra
            If checkSignFor = SignOf.SELLER Then
                ' The buyer signature is located in doc so that the seller's digest is computed
                ' without it. Any failure while removing it is ignored, and the check continues on
                ' the unmodified document.
                Dim buyerSignElement As XmlElement = Me.GetSignatureElement(xmlSignFile, "buyer", preserveWhitespace)
                If Not buyerSignElement Is Nothing Then
                    Try
                        Dim signElements As XmlNodeList = doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
                        For i = 0 To signElements.Count - 1
                            ' The markup comparison can match across the two copies because both
                            ' were loaded with the same preserveWhitespace setting; only the first
                            ' match is removed.
                            If signElements(i).OuterXml.Contains(buyerSignElement.OuterXml) Then
                                signElements(i).ParentNode.RemoveChild(signElements(i))
                                Exit For
                            End If
                        Next
                    Catch ex As Exception

                    End Try
                End If
            End If


            ' This removes signDate only from the separate copy returned by GetSignatureElement,
            ' before SignedXml reads it; doc itself keeps the attribute.
            signElement.RemoveAttribute("signDate")
            xmlSigned = New SignedXml(doc)
            xmlSigned.LoadXml(signElement)
            ' The signer's certificate must chain to a trusted root: an untrusted signer is not valid.
            _signInfo.isValidSign = xmlSigned.CheckSignature(xmlSigned.KeyInfo(2).Certificates(0), False)

            ' The certificate is stored in the form field before the tax-code comparison, so the
            ' link labels can show it even when this check ends invalid.
            Try
                If checkSignFor = SignOf.SELLER Then
                    Me._cert_Saler = xmlSigned.KeyInfo(2).Certificates(0)
                Else
                    Me._cert_Buyer = xmlSigned.KeyInfo(2).Certificates(0)
                End If


                _signInfo.data = "Issuer: " & xmlSigned.KeyInfo(2).Certificates(0).Issuer.ToString() & vbCrLf
                _signInfo.data &= "Sign info: " & xmlSigned.KeyInfo(2).Certificates(0).Subject.ToString()

                Dim signInfoStr As String = xmlSigned.KeyInfo(2).Certificates(0).Subject.ToString()
                ' The subject is split on commas. For "CN=ABC Co, UID=MST:0101234567", the "CN="
                ' piece gives "ABC Co", and the second piece, which keeps its leading space, gives
                ' "0101234567" from the text after "MST:". A later piece containing "CN=" or
                ' "MST:" overwrites an earlier one.
                Dim signInfoArray() As String = signInfoStr.Split(",")
                For Each item In signInfoArray
                    If item.Contains("CN=") Then
                        _signInfo.signCompanyName = item.Replace("CN=", "")
                    End If
                    If item.Contains("MST:") Then
                        _signInfo.signTaxNumber = item.Substring(item.IndexOf("MST:")).Replace("MST:", "")
                    End If
                Next

                ' Exact string comparison, so "0101234567" against "0101234567-001" counts as a
                ' mismatch; a blank checkTaxCode skips the comparison.
                If Not String.IsNullOrWhiteSpace(checkTaxCode) Then
                    If Not _signInfo.signTaxNumber = checkTaxCode Then
                        _signInfo.isValidSign = False
                        _signInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDSIGN
                        _signInfo.message = "MST trên chữ ký KHÁC MST người bán trên file"
                    End If
                End If
            Catch ex As Exception
                _signInfo.isValidSign = False
                _signInfo.message = "Can not get sign info, Err: " & vbCrLf & ex.Message
                _signInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDCONTENT
            End Try

        Catch ex As Exception
            ' Catches loading failures and exceptions from reading the key info or from
            ' CheckSignature itself, all reported as INVALIDCONTENT.
            _signInfo.isValidSign = False
            _signInfo.message = "Hóa đơn có thể bị chỉnh sửa, chữ ký số không hợp lệ. " & vbCrLf & ex.Message
            _signInfo.signErr = SignTokenEx.MySignInfo.ErrType.INVALIDCONTENT
        End Try


        Return _signInfo
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the certificate window for the stored seller certificate; a click does nothing when no
    ''' certificate was read.
    ''' </summary>
    Private Sub lblSellerSignRaw_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblSellerSignRaw.LinkClicked
        If Me._cert_Saler IsNot Nothing Then
            ShowDetail_Certificate(Me._cert_Saler)
        End If
    End Sub

    ''' <summary>
    ''' Loads a fresh copy of the file and returns the first Signature element in the XML-DSig
    ''' namespace whose ID attribute equals signatureID, ignoring case; for example Id="seller"
    ''' matches "SELLER". Returns Nothing when the file has no such signature.
    ''' </summary>
    Private Function GetSignatureElement(xmlFile As String, signatureID As String, preserveWhitespace As Boolean) As XmlElement
        signatureID = signatureID.ToUpper()
        Dim doc As New XmlDocument()
        doc.PreserveWhitespace = preserveWhitespace
        doc.Load(xmlFile)

        Dim signElements As XmlNodeList = doc.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)
        If signElements Is Nothing OrElse signElements.Count = 0 Then
            Return Nothing
        End If
        Dim signEleIndex As Integer = -1

        For i = 0 To signElements.Count - 1
            Dim tmpNode As XmlElement = CType(signElements(i), XmlElement)
            ' Attribute lookup by name is case-sensitive, hence the four spellings. Or evaluates
            ' all four, and each is guarded by AndAlso so that a missing attribute is never
            ' dereferenced.
            If (Not tmpNode.Attributes("ID") Is Nothing AndAlso tmpNode.Attributes("ID").Value.ToUpper = signatureID) Or
                (Not tmpNode.Attributes("Id") Is Nothing AndAlso tmpNode.Attributes("Id").Value.ToUpper = signatureID) Or
                (Not tmpNode.Attributes("id") Is Nothing AndAlso tmpNode.Attributes("id").Value.ToUpper = signatureID) Or
                (Not tmpNode.Attributes("iD") Is Nothing AndAlso tmpNode.Attributes("iD").Value.ToUpper = signatureID) Then
                signEleIndex = i
                Exit For
            End If
        Next

        If signEleIndex = -1 Then
            Return Nothing
        End If

        Return CType(signElements(signEleIndex), XmlElement)
    End Function


    Private Sub btnBuyerSign_Click(sender As Object, e As EventArgs)

    End Sub
    ''' <summary>
    ''' Puts GroupBoxBuyerSign2 at the shared position as the initial state. It reads the system
    ''' name and window title only when app.ini exists, and ignores a missing or unreadable icon.
    ''' </summary>
    Private Sub Norvaria_Check_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.GroupBoxBuyerSign1.Visible = False
        Me.GroupBoxBuyerSign2.Visible = True
        Me.GroupBoxBuyerSign2.Location = Me._groupBuyerLocation

        Dim appIniFile As String = System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "app.ini")
        If System.IO.File.Exists(appIniFile) Then
            iniCfg.Load(appIniFile)
            Dim appSystemName As String = iniCfg.GetKeyValue("checkEinvoice", "systemName")
            Me.LblSystemName.Text = appSystemName
            Me.Text = iniCfg.GetKeyValue("about", "appShortName")
        End If
        Try

            Me.Icon = New Icon(System.IO.Path.Combine(System.Windows.Forms.Application.StartupPath, "applogo.ico"))

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Exports the last rendered page by posting its HTML as {"Html": ...} JSON to the converter at
    ''' pdfURL from app.ini. It expects a JSON object with a base64 "bytes" value, writes the
    ''' decoded bytes where the user chooses, then opens that folder.
    ''' </summary>
    Private Sub btnPDF_Click(sender As Object, e As EventArgs) Handles btnPDF.Click
        ' Tag is set only after a render, so Nothing means no file has been shown yet.
        If webViewer.Tag Is Nothing Then
            Util.ShowMessage(Util.MessageType.Warning, "Vui lòng click Chọn File để xem/kiểm tra trước", "")
            Return
        End If

        Dim viewFile As String = webViewer.Tag.ToString()
        If Not File.Exists(viewFile) Then
            Util.ShowMessage(Util.MessageType.Warning, "Lỗi: Không tìm thấy file.", "")
            Return
        End If


        Dim contentHtml As String = System.IO.File.ReadAllText(viewFile)
        ' Building the body with JObject handles escaping of quotes and line breaks in the HTML.
        Dim requestObj As New JObject
        requestObj.Add("Html", contentHtml)

        Dim requestStr As String = requestObj.ToString()


        Dim request As New RestRequest()
        request.Method = Method.Post
        request.Resource = "/api/Invoices/ConvertHtmlToPDF"
        request.RequestFormat = DataFormat.Json
        request.AddParameter("application/json; charset=utf-8", requestStr, ParameterType.RequestBody)

        ' The base URL comes from key pdfURL in section checkEinvoice, and the request resource
        ' path is appended to it.
        Dim client As New RestClient(New Uri(iniCfg.GetKeyValue("checkEinvoice", "pdfURL")))
        'Lưu ý token sẽ bị hết hạn
        client.Authenticator = New Authenticators.JwtAuthenticator("YOUR_API_TOKEN")
        Dim response As IRestResponse = client.Execute(request)

        ' Only the response content is used and the status code is not inspected, so success is
        ' judged solely by a "bytes" value in the body.
        Dim resContent As String = response.Content

        Try
            ' Empty content makes DeserializeObject return Nothing, and the GetValue call then
            ' throws, which the catch reports.
            Dim rsJson As JObject = JsonConvert.DeserializeObject(resContent)
            If rsJson.GetValue("bytes") Is Nothing Then
                Util.ShowMessage(Util.MessageType.Error, "Lỗi chuyển đổi PDF, vui lòng thử lại sau", "")
                Return
            End If
            Dim bytesStr As String = rsJson.GetValue("bytes")
            Dim bytes() As Byte = Convert.FromBase64String(bytesStr)
            Dim saveDialog As SaveFileDialog = New SaveFileDialog()
            saveDialog.Title = "Chọn nơi lưu file PDF"
            saveDialog.Filter = "PDF File|*.pdf"
            saveDialog.FileName = _invName

            If saveDialog.ShowDialog() = DialogResult.OK Then
                File.WriteAllBytes(saveDialog.FileName, bytes)
                Dim targetDir As String = (New FileInfo(saveDialog.FileName)).DirectoryName

                ' Passing a directory path to Process.Start opens it in the shell's file browser.
                Process.Start(targetDir)
            End If
            saveDialog = Nothing
        Catch ex As Exception
            Util.ShowMessage(Util.MessageType.Error, ex.Message, "")
        End Try


    End Sub
    ''mặ định cho click map toolitp cho element có id KYSOBAN, KYSOMUA
    ''ID này nằm trong file xslt
    Private Sub IEDoc_Click(sender As Object, e As HtmlElementEventArgs) Handles IEDoc.Click
        ' Maps clicks in the rendered page to certificate windows by comparing the document's
        ' active element id, ignoring case, with KYSOBAN for the seller and KYSOMUA for the buyer.
        ' These are the same ids that GenHTMLFile edits. sender is late-bound, and any exception
        ' in this handler is swallowed.
        Try
            Dim activeID As String = sender.ActiveElement.Id
            If activeID IsNot Nothing Then
                If activeID.ToUpper() = "KYSOBAN" Then
                    If Me._cert_Saler IsNot Nothing Then
                        Me.ShowDetail_Certificate(Me._cert_Saler)
                    End If
                    Return
                End If
                If activeID.ToUpper() = "KYSOMUA" Then
                    If Me._cert_Buyer IsNot Nothing Then
                        Me.ShowDetail_Certificate(Me._cert_Buyer)
                    End If
                    Return
                End If
            End If
        Catch

        End Try


    End Sub

    ' Navigate is asynchronous: the click handler is bound to the page once it has loaded.
    Private Sub webViewer_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles webViewer.DocumentCompleted
        IEDoc = webViewer.Document
    End Sub

    Public Sub ShowDetail_Certificate(cert As System.Security.Cryptography.X509Certificates.X509Certificate)
        ' Copying into an X509Certificate2 lets callers pass either certificate type, since the
        ' certificate window and the name lookup need the derived class.
        Dim certX509 As X509Certificate2 = New X509Certificate2(cert)
        Try
            X509Certificate2UI.DisplayCertificate(certX509)
        Catch ex As NotImplementedException
            ' Mono has no certificate window: the certificate is shown as text.
            MessageBox.Show(certX509.ToString(True), certX509.GetNameInfo(X509NameType.SimpleName, False))
        End Try
    End Sub

    Private Sub lblBuyerSignRaw_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lblBuyerSignRaw.LinkClicked
        ' Opens the certificate window for the stored buyer certificate; a click does nothing when
        ' no certificate was read.
        If Me._cert_Buyer IsNot Nothing Then
            ShowDetail_Certificate(Me._cert_Buyer)
        End If
    End Sub

    Private Function UpdateToServer(xmlFileSignedPath As String, oid As String, sampleID As String, invcode As String,
                                    cmpnid As String, privateCode As String)
        Return False
    End Function


End Class
