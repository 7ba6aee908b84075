' Prepares and mails e-invoice content, with helpers for single-value SQL lookups, XML signing by
' token and listening rows. NORVARIA_MailSend drives the main path. It loads the invoice row
' through GetInforVAT and, for a signed invoice, calls NORVARIA_Content, which first has
' NORVARIA_TemplateExecute write the XSLT and then fills the invoice's XML and HTML, which become
' the mailed PDF. Unsigned invoices take a preview path under NORVARIA\Temp. Files live under the
' NORVARIA folder beside the executing assembly. The invoice is passed ByRef, so its XSLT, XML,
' HTML and zip fields carry results from one call to the next.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports UrlCombineLib
Imports GarlaRen.Funtion

Partial Module norsavanApplicationFunction
    ''' <summary>
    ''' Returns the Valu column of the first row of the first table the query gives, or Nothing when
    ''' there is no table, no row, or the value is DBNull. Callers must therefore alias their result
    ''' column as Valu. An empty strCn is passed to getDataDs unchanged.
    ''' </summary>
    Function dbGetValue_BySQLcommand(ByVal pstrSqlReturn_Valu As String, Optional ByVal strCn As String = "") As Object
        Dim _dsReturn_Valu As New DataSet
        _dsReturn_Valu = ConnectSQL_SR.getDataDs(pstrSqlReturn_Valu, strCn, True)
        If _dsReturn_Valu.Tables.Count > 0 Then
            If _dsReturn_Valu.Tables(0).DefaultView.Count > 0 Then
                If (IsDBNull(_dsReturn_Valu.Tables(0).DefaultView(0).Item("Valu")) = False) Then
                    Return _dsReturn_Valu.Tables(0).DefaultView(0).Item("Valu")
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Writes the invoice's XSLT to pXslfile with the background and logo placeholders filled in.
    ''' It uses the template text held on the invoice, or else the file under NORVARIA\Template,
    ''' downloading it if needed. If no template can be found, nothing is written and pXslfile keeps
    ''' whatever it held before.
    ''' </summary>
    Sub NORVARIA_TemplateExecute(ByRef invoice As EInvoiceEx, ByVal pXslfile As String)
        ' retString turns the invoice fields into strings. An empty tem selects the file-based
        ' branch below.
        Dim tem As String = Funtion.retString(invoice.Norvaria_InvoiceXslt)
        Dim IMAGE_BACKGROUND As String = Funtion.retString(invoice.Norvaria_BackgroundBase64)
        Dim COMPANY_LOGO As String = Funtion.retString(invoice.Norvaria_LogoBase64)
        If tem <> "" Then
            ' Single quotes are doubled so the SampleID stays inside the SQL literal. A result of
            ' 0 means no Norvaria_Sample_Content row exists yet for this sample, so the template data
            ' is stored first.
            If Funtion.retNumeric(dbGetValue_BySQLcommand("if exists(select 1 from Norvaria_Sample_Content with(nolock) where SampleID='" & Replace(invoice.Norvaria_SampleID, "'", "''") & "') select 1 as Valu else select 0 as Valu", strCn_PVAT)) = 0 Then
                ' chưa có xslt data -> update mới xslt data
                NORVARIA_TemplateDataUpdate(invoice, "")
            End If
            ' The placeholders are replaced only in the text written to disk.
            ' invoice.Norvaria_InvoiceXslt keeps the raw placeholders.
            If tem.Contains("@IMAGE_BACKGROUND@") Then
                ' An empty background value simply removes the placeholder, leaving nothing in its
                ' place.
                tem = tem.Replace("@IMAGE_BACKGROUND@", IMAGE_BACKGROUND)
            End If
            If tem.Contains("@COMPANY_LOGO@") Then
                tem = tem.Replace("@COMPANY_LOGO@", COMPANY_LOGO)
            End If
            File.WriteAllText(pXslfile, tem)
        Else
            ' The template folder sits beside the executing assembly, and Norvaria_XsltFile names
            ' the file within it.
            Dim pFolderTemplate = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\NORVARIA\Template"
            Dim pXslt = Funtion.retString(invoice.Norvaria_XsltFile)
            If Not File.Exists(pFolderTemplate & "\" & pXslt) Then
                ' get template trong thư mục merchant
                Dim strUpload As String = UrlCombineLib.UrlCombine.Combine(invoice.ftpConfig.Norvaria_UploadAddress, invoice.MerchantInfo.Norvaria_MerchantID, "Template")
                ' The merchant's own Template folder on the upload server is tried first. If that
                ' download throws, the shared Template folder at the upload root is tried instead.
                ' An exception from this second attempt is not caught here.
                Try
                    Download(pFolderTemplate, invoice.Norvaria_XsltFile, strUpload, invoice.ftpConfig.Norvaria_UserUpload, invoice.ftpConfig.Norvaria_PassUpload)
                Catch ex As Exception
                    strUpload = UrlCombineLib.UrlCombine.Combine(invoice.ftpConfig.Norvaria_UploadAddress, "Template")
                    Download(pFolderTemplate, invoice.Norvaria_XsltFile, strUpload, invoice.ftpConfig.Norvaria_UserUpload, invoice.ftpConfig.Norvaria_PassUpload)
                End Try
            End If
            ' Checked again because a download may finish without producing the file.
            If File.Exists(pFolderTemplate & "\" & pXslt) Then
                ' Storing the text on the invoice means a later call with the same invoice object
                ' takes the tem <> "" branch rather than reading the file again.
                invoice.Norvaria_InvoiceXslt = File.ReadAllText(pFolderTemplate & "\" & pXslt)
                NORVARIA_TemplateDataUpdate(invoice, "")

                ' thay thế link ảnh background và ảnh logo
                tem = invoice.Norvaria_InvoiceXslt
                If tem.Contains("@IMAGE_BACKGROUND@") Then
                    tem = tem.Replace("@IMAGE_BACKGROUND@", IMAGE_BACKGROUND)
                End If
                If tem.Contains("@COMPANY_LOGO@") Then
                    tem = tem.Replace("@COMPANY_LOGO@", COMPANY_LOGO)
                End If
                File.WriteAllText(pXslfile, tem)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fills the invoice's XML and HTML in one of three ways. With zip bytes held and no XML text,
    ''' it unzips the bytes and transforms the XML with the XSLT. With XML text held, it writes the
    ''' XML and HTML to disk, rezips them and publishes. For a signed invoice with neither, it reads
    ''' the files from disk or downloads them from the upload server. NORVARIA_TemplateExecute runs
    ''' first in every case.
    ''' </summary>
    Sub NORVARIA_Content(ByVal pXslfile As String, ByVal pXlmfile As String, ByRef _pInvoice As EInvoiceEx)
        Dim norvaria_InvcContent As String = ""
        ' The zip path comes from the XML path, e.g. ...\Asigned.xml becomes ...\Asigned.zip.
        Dim pzip = pXlmfile.Replace("xml", "zip")
        NORVARIA_TemplateExecute(_pInvoice, pXslfile)
        ' In VB, a string that is Nothing compares equal to "", so an unset Norvaria_InvoiceXml
        ' also counts as empty here.
        If Not IsDBNull(_pInvoice.Norvaria_InvcContent) AndAlso _pInvoice.Norvaria_InvcContent IsNot Nothing AndAlso _pInvoice.Norvaria_InvoiceXml = "" Then
            Dim fs As New FileStream(pzip, FileMode.Create, FileAccess.Write)
            fs.Write(_pInvoice.Norvaria_InvcContent, 0, Convert.ToInt32(_pInvoice.Norvaria_InvcContent.Length))
            fs.Close()
            ' The extracted XML is expected at pXlmfile. That is checked next, and nothing further
            ' happens if it is absent.
            ExtractZipFile(pzip, "")
            If File.Exists(pXlmfile) Then
                _pInvoice.Norvaria_InvoiceXml = File.ReadAllText(pXlmfile)
                ' The temporary zip is deleted only when the XML was found, so a failed extraction
                ' leaves it on disk.
                My.Computer.FileSystem.DeleteFile(pzip)
                Dim xslt As New Xsl.XslCompiledTransform
                Dim xslarg As New Xsl.XsltArgumentList
                ' Loads the XSLT that NORVARIA_TemplateExecute wrote to pXslfile just above.
                xslt.Load(pXslfile)

                Dim outputXml As New StringBuilder
                Dim writer As New StringWriter(outputXml)

                Dim reader As XmlReader = XmlReader.Create(pXlmfile)
                xslt.Transform(reader, xslarg, writer)
                _pInvoice.Norvaria_InvoiceHtml = outputXml.ToString
                ' The HTML is written next to the XML with the same base name. NORVARIA_MailSend
                ' later checks for that file.
                File.WriteAllText(pXlmfile.Replace(".xml", ".html"), _pInvoice.Norvaria_InvoiceHtml)
                writer.Close()
                outputXml.Clear()

                reader.Close()
            End If
        Else
            ' The zip is rebuilt from the XML just written, so Norvaria_InvcContent holds the same XML
            ' that is published.
            If _pInvoice.Norvaria_InvoiceXml.Trim <> "" Then
                ' hóa đơn đã sign
                File.WriteAllText(pXlmfile, _pInvoice.Norvaria_InvoiceXml)
                ' The HTML written is whatever the invoice already holds; it is not regenerated
                ' from the XML.
                File.WriteAllText(pXlmfile.Replace(".xml", ".html"), _pInvoice.Norvaria_InvoiceHtml)
                CompressFile(pXlmfile, pXlmfile.Replace(".xml", ".zip"), "")
                _pInvoice.Norvaria_InvcContent = File.ReadAllBytes(pXlmfile.Replace(".xml", ".zip"))
                My.Computer.FileSystem.DeleteFile(pXlmfile.Replace(".xml", ".zip"))
                ' Publishes the refreshed content with SignType.SIGN, so the stored zip matches
                ' the files just written.
                NORVARIA_ContentPublic(_pInvoice, "", "", SignType.SIGN)
            Else
                ' Reached only when no XML text is held, so a signed invoice must recover its XML
                ' and HTML from storage.
                If _pInvoice.IsSigned Then
                    Dim strFilePath As String = _pInvoice.CreateStoreName()
                    ' Local store folder, laid out as NORVARIA\MerchantID\SampleID\store name
                    ' beside the assembly.
                    Dim pRootxml As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA", _pInvoice.MerchantInfo.Norvaria_MerchantID, _pInvoice.Norvaria_SampleID, strFilePath)
                    If File.Exists(pXlmfile.Replace(".xml", ".html")) AndAlso File.Exists(pXlmfile) Then
                        _pInvoice.Norvaria_InvoiceHtml = File.ReadAllText(pXlmfile.Replace(".xml", ".html"))
                        _pInvoice.Norvaria_InvoiceXml = File.ReadAllText(pXlmfile)
                    Else
                        'file chua ton taj
                        Dim pCompany As String = UrlCombineLib.UrlCombine.Combine(_pInvoice.ftpConfig.Norvaria_UploadAddress, _pInvoice.MerchantInfo.Norvaria_MerchantID, _pInvoice.Norvaria_SampleID, strFilePath)
                        ' Downloading is skipped when no upload address is configured, which
                        ' leaves the invoice's XML and HTML empty.
                        If _pInvoice.ftpConfig.Norvaria_UploadAddress <> "" Then
                            ' DownloadAll fills pRootxml, and the reads then use pXlmfile. In
                            ' NORVARIA_MailSend, pXlmfile lies in that same folder.
                            If DownloadAll(_pInvoice.ftpConfig.Norvaria_UserUpload, _pInvoice.ftpConfig.Norvaria_PassUpload, pCompany, pRootxml) Then
                                _pInvoice.Norvaria_InvoiceHtml = File.ReadAllText(pXlmfile.Replace(".xml", ".html"))
                                _pInvoice.Norvaria_InvoiceXml = File.ReadAllText(pXlmfile)
                            End If
                        End If
                    End If
                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns True once a send has been attempted, either for a signed invoice with XML and HTML
    ''' content or for any preview. The result does not depend on whether SendMail_System succeeded.
    ''' It returns False for an empty OID, no data row, an invalid mail server, a buyer email that
    ''' fails the check, a missing HTML file or empty content.
    ''' </summary>
    Function NORVARIA_MailSend(ByVal _OID As String, _Email As String, Optional _isWarning As Boolean = False, Optional ByVal pStrCn_NORVARIA As String = "", Optional ByVal pStrCn_PVAT As String = "") As Boolean
        If _OID = "" Then
            Return False
        End If
        Dim SampleID As String = ""
        Dim invcCode As String = ""
        Dim invcSign As String = ""
        Dim CourseType As String = ""
        Dim CmpnId As String = ""
        Dim mailTitle As String = ""
        Dim PaymObjcName As String = ""
        Dim closeDate As String = ""
        Dim IsJob As Boolean = False
        Dim IsEtax_MTT As Boolean = False
        Dim issend As Boolean = False
        Dim IsMoblie As Boolean = False
        ' The single GetInforVAT row both fills the locals below and is handed to LoadInvoice.
        Dim _dsInforAtt As DataSet = ConnectSQL_SR.getDataDs("exec GetInforVAT '" & _OID.Replace("'", "''") & "'", pStrCn_NORVARIA, True)
        If _dsInforAtt Is Nothing OrElse _dsInforAtt.Tables.Count = 0 OrElse _dsInforAtt.Tables(0).Rows.Count = 0 Then Return False
        SampleID = Funtion.retString(_dsInforAtt.Tables(0).Rows(0).Item("SampleID"))
        invcCode = Funtion.retString(_dsInforAtt.Tables(0).Rows(0).Item("invcCode"))
        invcSign = Funtion.retString(_dsInforAtt.Tables(0).Rows(0).Item("InvcSign"))
        CourseType = Funtion.retString(_dsInforAtt.Tables(0).Rows(0).Item("CourseType"))
        CmpnId = Funtion.retString(_dsInforAtt.Tables(0).Rows(0).Item("CmpnID"))
        PaymObjcName = Funtion.retString(_dsInforAtt.Tables(0).Rows(0).Item("PaymObjcName"))
        ' These assignments change shared Funtion state, which the signed check below reads.
        Funtion.Norvaria_IsSigned = Funtion.retBoolean(_dsInforAtt.Tables(0).Rows(0).Item("Invc_signed"))
        Funtion.Norvaria_MerchantName = Funtion.retString(_dsInforAtt.Tables(0).Rows(0).Item("MerchantName"))
        mailTitle = Funtion.retString(_dsInforAtt.Tables(0).Rows(0).Item("Title"))
        Dim rootStoreFolder As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA", CmpnId, SampleID)
        Dim invoice As New EInvoiceEx
        invoice.LoadInvoice(_dsInforAtt)
        invoice.rootStoreFolder = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA")
        Dim sendMailConfig = invoice.sendMailConfig
        ' Without a valid mail server the failure is logged with the company ID and OID before
        ' returning.
        If sendMailConfig.IsValidMailServer() = False Then
            NORVARIA_WriteSQLLogs(-1, "NORVARIA_MailSend", CmpnId, "Chưa cấu hình mail server", _OID)
            Return False ' must stop here
        End If

        If invoice.Norvaria_buyerEmail.Contains("@") And invoice.Norvaria_buyerEmail.Contains(".") And invoice.Norvaria_buyerEmail.Length >= 5 Then
            _Email = invoice.Norvaria_buyerEmail
            If Norvaria_IsSigned Then
                Dim strFilePath As String = invoice.CreateStoreName()
                Dim pRootxml As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA", CmpnId, SampleID, strFilePath)
                DirExistsFolder(pRootxml)
                ' Every file uses the store name plus a "signed" suffix, e.g. store name X gives
                ' X\Xsigned.xml and X\Xsigned.html.
                Dim pXmlfile = Path.Combine(pRootxml, strFilePath + "signed.xml")
                Dim pXslfile = Path.Combine(pRootxml, strFilePath + "signed.xslt")
                Dim pPDFfile = Path.Combine(pRootxml, strFilePath + "signed.pdf")
                Dim pHtmlfile = Path.Combine(pRootxml, strFilePath + "signed.html")
                NORVARIA_Content(pXslfile, pXmlfile, invoice)

                ' The HTML file comes from NORVARIA_Content, by transform, by rewrite or by
                ' download. Without it no mail is sent.
                If Not File.Exists(pHtmlfile) Then
                    Return False
                End If

                If invoice.Norvaria_InvoiceHtml <> "" AndAlso invoice.Norvaria_InvoiceXml <> "" Then
                    Dim pStrTitleInvoice = Funtion.retString(mailTitle)

                    ' The stored title may hold @Cong_ty_Ban and @So_Hoa_Don placeholders, which
                    ' become the merchant name and the invoice code.
                    pStrTitleInvoice = pStrTitleInvoice.Replace("@Cong_ty_Ban", invoice.MerchantInfo.Norvaria_MerchantName)
                    pStrTitleInvoice = pStrTitleInvoice.Replace("@So_Hoa_Don", invoice.Norvaria_InvcCode)
                    ' A blank title falls back to one built from the invoice code and the merchant
                    ' name.
                    If pStrTitleInvoice.Trim = "" Then pStrTitleInvoice = "HĐĐT:" & invoice.Norvaria_InvcCode & " - " & invoice.MerchantInfo.Norvaria_MerchantName
                    ' Canceled and deleted invoices get a prefix, so the buyer can tell from the
                    ' subject.
                    If invoice.status = EInvoiceEx.InvStatus.CANCELED Or invoice.status = EInvoiceEx.InvStatus.DELETED Then
                        pStrTitleInvoice = "HÓA ĐƠN XÓA - " & pStrTitleInvoice
                    End If

                    Dim sqlCmd As String
                    '--Create PDF --                     
                    Dim pdfBytes As Object = Nothing

                    ' If the PDF cannot be built, clearing the path sends the mail without an
                    ' attachment.
                    If Not NORVARIA_PdfFileOfInnerHtml(pPDFfile, pdfBytes, invoice.Norvaria_InvoiceHtml, False) Then
                        pPDFfile = ""
                    End If

                    '--Send emai --                  
                    If pPDFfile <> "" AndAlso File.Exists(pPDFfile) Then
                        ' In this branch pPDFfile is never empty, so IIf always yields the
                        ' one-element attachment array.
                        If Funtion.SendMail_System(invoice.Norvaria_buyerEmail, invoice.Norvaria_buyerDisplayName & " " & invoice.Norvaria_buyerLegalName, invoice.MerchantInfo.Norvaria_MerchantName, pStrTitleInvoice, "", invoice.sendMailConfig.Norvaria_UserEmail, invoice.sendMailConfig.Norvaria_PassEmail, invoice.sendMailConfig.Norvaria_IsSSLEmail, invoice.sendMailConfig.Norvaria_PortEmail, invoice.sendMailConfig.Norvaria_ServerMail, False, pRootxml,
                                              IIf(pPDFfile <> "", New String() {pPDFfile}, Nothing),
                                              _OID, sendMailConfig.Norvaria_SenderEmail, sendMailConfig.Norvaria_CCMail, sendMailConfig.Norvaria_BCCMail, pStrCn_NORVARIA) Then
                            '-Ghi sql
                            sqlCmd = "Update Norvaria_Invoices set IsMail = 1 WHERE OID ='" & _OID.Replace("'", "''") & "' and IsMail = 0"
                            ' The IsMail = 0 condition means the flag changes only on the first
                            ' successful send. It is not set when sending fails.
                            ConnectSQL_SR.setData(sqlCmd, pStrCn_NORVARIA, True, 0)


                        End If
                    Else
                        ' Same send without an attachment. The mail still goes out and IsMail is
                        ' still set on success.
                        If Funtion.SendMail_System(invoice.Norvaria_buyerEmail, invoice.Norvaria_buyerDisplayName & " " & invoice.Norvaria_buyerLegalName, invoice.MerchantInfo.Norvaria_MerchantName, pStrTitleInvoice, "", invoice.sendMailConfig.Norvaria_UserEmail, invoice.sendMailConfig.Norvaria_PassEmail, invoice.sendMailConfig.Norvaria_IsSSLEmail, invoice.sendMailConfig.Norvaria_PortEmail, invoice.sendMailConfig.Norvaria_ServerMail, False, pRootxml,
                                             Nothing,
                                            _OID, sendMailConfig.Norvaria_SenderEmail, sendMailConfig.Norvaria_CCMail, sendMailConfig.Norvaria_BCCMail, pStrCn_NORVARIA) Then
                            '-Ghi sql
                            sqlCmd = "Update Norvaria_Invoices set IsMail = 1 WHERE OID ='" & _OID.Replace("'", "''") & "' and IsMail = 0"
                            ConnectSQL_SR.setData(sqlCmd, pStrCn_NORVARIA, True, 0)

                        End If
                    End If
                    Return True
                Else
                    Return False
                End If

            Else
                ' untoken
                Dim pXmlfile As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA", "Temp", "preview.xml")
                ' Preview files share fixed names in NORVARIA\Temp, so each preview overwrites the
                ' last.
                Dim pHtmlfile As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA", "Temp", "preview.html")
                Dim pXslfile As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA", "Temp", "preview.xslt")

                ' The preview PDF is named after the invoice code.
                Dim pPDFfile As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA", "Temp", invoice.Norvaria_InvcCode + "_preview_mail.pdf")
                Dim pRootxsl As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA", "Template")
                Dim pXslt As String = Path.Combine(pRootxsl, invoice.Norvaria_XsltFile)
                ' When the template file is missing locally, NORVARIA_TemplateExecute writes
                ' preview.xslt from the held template text or a download. Otherwise the local file
                ' is copied over any earlier preview.xslt.
                If Not File.Exists(pXslt) Then
                    NORVARIA_TemplateExecute(invoice, pXslfile)
                Else
                    '-----Create xml - xsl - Html
                    File.Copy(Path.Combine(pRootxsl, invoice.Norvaria_XsltFile), pXslfile, True)
                End If

                ' The preview subject replaces the title loaded from the database.
                mailTitle = "HÓA ĐƠN XEM TRƯỚC - " & invoice.MerchantInfo.Norvaria_MerchantName
                ' The XML is generated with RAW status rather than read from the signed store.
                invoice.CreateXMLData(pXmlfile, pRootxsl, EInvoiceEx.InvStatus.RAW, "")
                invoice.GenHtml(pXmlfile, pXslfile, pHtmlfile, invoice.Norvaria_InvoiceHtml, invoice.Norvaria_InvoiceXslt, invoice.Norvaria_InvoiceXml)
                ''----- Create Pdf
                Dim pdfBytes As Object = Nothing
                ' The HTML produced by GenHtml is rendered to the PDF. If that fails, the preview
                ' is mailed without an attachment.
                If Not NORVARIA_PdfFileOfInnerHtml(pPDFfile, pdfBytes, invoice.Norvaria_InvoiceHtml, False) Then
                    pPDFfile = ""
                End If
                ' The send result is ignored on this path, and no IsMail flag is written for
                ' previews.
                If pPDFfile <> "" AndAlso File.Exists(pPDFfile) Then
                    '-----Send mail
                    If Funtion.SendMail_System(invoice.Norvaria_buyerEmail, invoice.Norvaria_buyerDisplayName & " " & invoice.Norvaria_buyerLegalName, invoice.MerchantInfo.Norvaria_MerchantName, mailTitle, "", invoice.sendMailConfig.Norvaria_UserEmail, invoice.sendMailConfig.Norvaria_PassEmail, invoice.sendMailConfig.Norvaria_IsSSLEmail, invoice.sendMailConfig.Norvaria_PortEmail, invoice.sendMailConfig.Norvaria_ServerMail, False, "",
                                                 IIf(pPDFfile <> "", New String() {pPDFfile}, Nothing),
                                                 _OID, sendMailConfig.Norvaria_SenderEmail, sendMailConfig.Norvaria_CCMail, sendMailConfig.Norvaria_BCCMail, pStrCn_NORVARIA) Then

                    Else

                    End If
                Else
                    If Funtion.SendMail_System(invoice.Norvaria_buyerEmail, invoice.Norvaria_buyerDisplayName & " " & invoice.Norvaria_buyerLegalName, invoice.MerchantInfo.Norvaria_MerchantName, mailTitle, "", invoice.sendMailConfig.Norvaria_UserEmail, invoice.sendMailConfig.Norvaria_PassEmail, invoice.sendMailConfig.Norvaria_IsSSLEmail, invoice.sendMailConfig.Norvaria_PortEmail, invoice.sendMailConfig.Norvaria_ServerMail, False, "",
                                                Nothing,
                                                 _OID, sendMailConfig.Norvaria_SenderEmail, sendMailConfig.Norvaria_CCMail, sendMailConfig.Norvaria_BCCMail, pStrCn_NORVARIA) Then

                    Else

                    End If
                End If
                Return True


            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' For an invoice referenced inside this system, it re-signs that invoice through
    ''' NORVARIA_ReSign with code 4 and a cancellation description, and returns that result. An
    ''' outer reference returns True with no action.
    ''' </summary>
    Function NORVARIA_Replace(_RefInvcOID As String, _RefInvcCode As String, _RefInvcSign As String, _RefInvcDate As Date, _RefInvcSampleID As String,
                          _descripChange As String, _IsRefInvcOuter As Boolean, IsTypeToken As Boolean, Optional signerToken As SignTokenEx = Nothing, Optional ByRef htmlFileSigned As String = "") As Boolean
        Dim _ErrTokenSerial As String = ""
        Dim _ErrToken As String = ""
        Dim _ErrTokenPass As String = ""
        If _IsRefInvcOuter = False Then
            If NORVARIA_ReSign(_RefInvcOID, _ErrTokenSerial, _ErrTokenPass, _ErrToken, 4, "Hủy hóa đơn này, do bị thay thế bởi hóa đơn khác", IsTypeToken, "", signerToken, htmlFileSigned) Then
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Signs xmlContent by writing it to temp\invName.xml beside the assembly, signing the loaded
    ''' document with the token and reading the saved text back. It returns "OK" with xmlContent
    ''' replaced by the signed text. If CheckSignDigital rejects the token for the tax code, it
    ''' returns a message and sets xmlContent to Nothing.
    ''' </summary>
    Public Function CONT_SignXml(ByRef signerToken As SignTokenEx, ByRef xmlContent As String, customerTaxCode As String, invName As String, Optional signID As String = "buyer") As String
        invName = Util.CreateSafeStr(invName)
        ' If CreateSafeStr leaves nothing, a 14-digit timestamp in yyyyMMddHHmmss form becomes the
        ' file name.
        If invName = "" Then invName = Date.Now.ToString("yyyyMMddHHmmss")
        If Not signerToken.CheckSignDigital(customerTaxCode) Then
            xmlContent = Nothing
            Return "Không thể ký số bằng token này, vui lòng kiểm tra token."
        End If


        ' The temp folder is created if needed; CreateDirectory does nothing when it already
        ' exists.
        Dim fileName As String = Path.Combine(Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "temp")
        Directory.CreateDirectory(fileName)
        fileName = Path.Combine(fileName, invName + ".xml")
        File.WriteAllText(fileName, xmlContent)
        Dim fileDoc As New XmlDocument()
        ' Whitespace is preserved so the saved text keeps the exact layout that was signed;
        ' reformatting after signing would break the signature.
        fileDoc.PreserveWhitespace = True

        fileDoc.Load(fileName)
        ' The signID parameter names the signature and defaults to "buyer".
        signerToken.SignXmlFile(fileDoc, signID, True, Nothing)

        fileDoc.Save(fileName)
        xmlContent = File.ReadAllText(fileName)
        Return "OK"

    End Function

    ''' <summary>
    ''' Replaces the W_Listening row for an invoice code and company in one batch against
    ''' strCn_NORVARIA. It deletes rows whose Data2 equals invcCode for the same CmpnID, then
    ''' inserts a fresh row.
    ''' </summary>
    Sub InsW_Listen(ByVal sessionID As String, ByVal type As String, status As String, ByVal cmpnId As String,
                    Optional ByVal sampleID As String = "", Optional ByVal invcCode As String = "", Optional ByVal data3 As String = "")
        ' Single quotes are doubled in every value. Data2 and Data3 use N literals so Unicode
        ' invoice codes and data are kept.
        Dim strSQL = " DELETE W_Listening Where Data2='" & invcCode.Replace("'", "''") & "' AND CmpnID='" & cmpnId.Replace("'", "''") & "'; " & vbNewLine &
            " INSERT INTO W_Listening(SessionID, CmpnID, Type, Status, Data1, Data2, Data3)    VALUES ('" & sessionID.Replace("'", "''") & "', '" & cmpnId.Replace("'", "''") & "', '" & type.Replace("'", "''") & "', '" & status.Replace("'", "''") & "', '" & sampleID.Replace("'", "''") & "', N'" & invcCode.Replace("'", "''") & "', N'" & data3.Replace("'", "''") & "')"
        ConnectSQL_SR.setData(strSQL, Funtion.strCn_NORVARIA, True, 0)
    End Sub
End Module
