' Builds, signs and stores electronic invoice content in two SQL Server databases, reached through
' strCn_NORVARIA and strCn_PVAT, and adds a few small numeric and text helpers. Queries are built
' as text with single quotes doubled and run through Funtion.ConnectSQL_SR. Norvaria_CancelTemp
' drives the main flow. For each unsigned invoice row it loads the invoice and reads the sample
' settings to choose server or local signing. On the local path it writes cancelled-status XML,
' signs it with NORVARIA_SignXMLFile, zips it and saves the bytes. NORVARIA_ContentPublic and
' NORVARIA_ContentPublic_v22 write signed content to both databases. Each write has its own Try,
' so a failure in the first does not stop the second. Module-level values such as
' Norvaria_TaxNumber and signatureVersion are read or written here.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Text
Imports System.Net.Mail
Imports System.IO
Imports System.Net.Mime
Imports System.Drawing.Imaging
Imports System.Web

Partial Module norsavanApplicationFunction
    ''' <summary>
    ''' Returns the MCCQT column only when the first row's ResultMessage equals OK, ignoring case.
    ''' In every other case it logs either that message or "RS Empty" and returns Nothing, so
    ''' callers must handle Nothing.
    ''' </summary>
    Function Create_MTT_MCCQT(cmpnID As String, MaMTT As String, invSampleName As String, sampleID As String, invcDate As Date) As String
        Dim _strSQl As String = "Exec Norvaria_Sample_RangeMTT_GetOne '" & Replace(cmpnID, "'", "''") & "','" & Replace(MaMTT, "'", "''") & "', '" & invcDate.ToString("yyyy/MM/dd") & "', '" & Replace(invSampleName, "'", "''") & "','" & Replace(sampleID, "'", "''") & "';"
        Dim _dtb As DataTable = Funtion.ConnectSQL_SR.getDataDs(_strSQl, Funtion.strCn_NORVARIA, True).Tables(0)
        If _dtb.Rows.Count > 0 Then
            If Funtion.retString(_dtb.Rows(0).Item("ResultMessage")).ToUpper = "OK" Then
                Return Funtion.retString(_dtb.Rows(0).Item("MCCQT"))
            Else
                Util.WriteLogs(False, "Norvaria_Sample_RangeMTT_GetOne", Funtion.retString(_dtb.Rows(0).Item("ResultMessage")), Util.CreateLogFile(Util.LogType.ERROR), False)
            End If
        Else
            Util.WriteLogs(False, "Norvaria_Sample_RangeMTT_GetOne", "RS Empty", Util.CreateLogFile(Util.LogType.ERROR), False)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' With no row for the sample the result is False. Otherwise it is the IsCustomSendMail value,
    ''' read through the alias Valu and converted by retBoolean.
    ''' </summary>
    Function IsNoAutoSendMail(sampleId As String) As Boolean
        Dim _strSql As String = "Select IsCustomSendMail Valu from NorvaRia_Samples_ByCompanyinfo with(nolock) where SampleID='" & Replace(sampleId, "'", "''") & "'"
        Dim _dtb As DataTable = Funtion.ConnectSQL_SR.getDataDs(_strSql, Funtion.strCn_NORVARIA, True).Tables(0)
        If _dtb.Rows.Count = 0 Then Return False
        Return Funtion.retBoolean(_dtb.Rows(0).Item("Valu"))
    End Function


    ''' <summary>
    ''' Runs as a batch over the merchant's invoices that GetNoSignedInv returns. An invoice whose
    ''' data or sample row is missing, or whose signing fails, is logged and skipped. An exception
    ''' anywhere ends the whole batch at the outer Catch.
    ''' </summary>
    Sub Norvaria_CancelTemp(cmpnID As String, signerToken As SignTokenEx)
        Try
            Dim dtbNoSignInv As DataTable = Funtion.ConnectSQL_SR.getDataDs("exec GetNoSignedInv '" & Replace(cmpnID, "'", "''") & "'", Funtion.strCn_NORVARIA, True).Tables(0)

            ' With nothing pending, the method returns before loading any sample information.
            If dtbNoSignInv.Rows.Count = 0 Then
                Return
            End If

            ' Sample settings are loaded once per merchant and then narrowed per invoice through
            ' DefaultView.RowFilter, so the database is not queried again for each invoice.
            Dim dtbInfoSample As DataTable = NORVARIA_CheckInfoSample(cmpnID)
            If dtbInfoSample Is Nothing Then
                Util.WriteLogs(False, "norsavanApplication|Norvaria_CancelTemp", "KHÔNG THỂ KIỂM TRA THÔNG TIN MẪU HÓA ĐƠN, Merchant: " & cmpnID, Util.CreateLogFile(Util.LogType.ERROR), False)
                Return
            End If
            Dim EInvoice As EInvoiceEx = New EInvoiceEx
            Dim cmpnID_SELLER As String = ""
            Dim Norvaria_SampleID As String = ""
            Dim Norvaria_InvcContentBase64 As String = ""
            Dim IsSignServer As Boolean = False
            Dim IsMailServer As Boolean = False
            Dim IsPriceBeforeVAT As Boolean = False
            Dim IsGetCodeAfter = False
            Dim st_Date = Date.Now

            For Each rowInv As DataRow In dtbNoSignInv.Rows()
                Dim newOID As String = rowInv("OID").ToString()
                ' A fresh EInvoiceEx for each row keeps data loaded for one invoice out of the
                ' next.
                EInvoice = New EInvoiceEx
                Dim dtbNewInv As DataSet = Funtion.ConnectSQL_SR.getDataDs("exec getInforVAT '" & Replace(newOID, "'", "''") & "'", Funtion.strCn_NORVARIA, True)
                If dtbNewInv Is Nothing OrElse dtbNewInv.Tables.Count = 0 OrElse dtbNewInv.Tables(0).Rows.Count = 0 Then
                    Util.WriteLogs(False, "norsavanApplication|Norvaria_CancelTemp", "Không tìm thấy hóa đơn có oid: " & newOID, Util.CreateLogFile(Util.LogType.ERROR), False)
                    Continue For
                End If

                EInvoice.LoadInvoice(dtbNewInv)
                EInvoice.rootStoreFolder = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location), "NORVARIA")
                cmpnID_SELLER = dtbNewInv.Tables(0).Rows(0).Item("CmpnID")
                Norvaria_SampleID = dtbNewInv.Tables(0).Rows(0).Item("sampleID")
                ' Any TypeToken other than "default", compared in lower case, marks the invoice as
                ' token-typed; an empty value also counts as token-typed.
                Dim IsInvoiceTypeToken As Boolean = Funtion.retString(dtbNewInv.Tables(0).Rows(0).Item("TypeToken")).ToLower <> "default"
                Dim isDateTest As Boolean = False
                dtbInfoSample.DefaultView.RowFilter = "SampleID = '" & Norvaria_SampleID & "'"
                ' The flags are declared outside the loop but set here for every invoice that goes
                ' on, because a missing sample row leads to Continue For before they are used.
                If dtbInfoSample.DefaultView.Count > 0 Then
                    IsSignServer = Funtion.retBoolean(dtbInfoSample.DefaultView(0)("IsSignServer"))
                    IsMailServer = Funtion.retBoolean(dtbInfoSample.DefaultView(0)("IsMailServer"))
                    IsPriceBeforeVAT = Funtion.retBoolean(dtbInfoSample.DefaultView(0)("IsPriceBeforVAT"))
                    IsGetCodeAfter = Funtion.retBoolean(dtbInfoSample.DefaultView(0)("IsGetCodeAfter"))
                    ' True only when the current time lies inside the inclusive SystemTest_Frm to
                    ' SystemTest_End window. The result is passed to signing as IsSystemTest,
                    ' which affects token selection there.
                    isDateTest = IIf(dtbInfoSample.DefaultView(0)("SystemTest_Frm") <= Now And Now <= dtbInfoSample.DefaultView(0)("SystemTest_End"), True, False)
                Else
                    Util.WriteLogs(False, "norsavanApplication|Norvaria_CancelTemp", "KHÔNG THỂ KIỂM TRA THÔNG TIN MẪU HÓA ĐƠN: " & Norvaria_SampleID, Util.CreateLogFile(Util.LogType.ERROR), False)
                    Continue For
                End If
                If IsSignServer Then
                    ' The server path hands only the OID and fixed arguments to
                    ' SignInvoice.RequestToServer. No local XML, zip or database insert is
                    ' produced here.
                    Call New SignInvoice With {.norvariaConnectionStr = strCn_NORVARIA}.RequestToServer(newOID, 44, True, cmpnID_SELLER, Norvaria_SampleID, "21025")
                Else
                    ' Sets the module-level Norvaria_TaxNumber, which the signing-error log below
                    ' reports.
                    Norvaria_TaxNumber = EInvoice.MerchantInfo.Norvaria_TaxNumber
                    Dim folderTemplate As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA", "Template")
                    DirExistsFolder(folderTemplate)
                    Dim numberInvoice As String = EInvoice.CreateStoreName()
                    ' Files go under the assembly folder in NORVARIA, then merchant ID, sample
                    ' code and store name. A store name N gives N.xml for the unsigned file and
                    ' Nsigned.xml for the signed one.
                    Dim fld As String = System.IO.Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "NORVARIA", EInvoice.MerchantInfo.Norvaria_MerchantID, EInvoice.Norvaria_SampleCode, numberInvoice)
                    DirExistsFolder(fld)
                    Dim pathXML As String = Path.Combine(fld, numberInvoice & ".xml")
                    Dim pathSigned As String = System.IO.Path.Combine(fld, numberInvoice & "signed.xml")
                    Dim pathXSLT As String = System.IO.Path.Combine(fld, numberInvoice & "signed.xslt")
                    Dim pathPDF As String = System.IO.Path.Combine(fld, numberInvoice & "convert_signed.pdf")
                    Dim pathHTML As String = System.IO.Path.Combine(fld, numberInvoice & "signed.html")
                    ' Writes the invoice XML with CANCELED status from the shared Template folder.
                    Call EInvoice.CreateXMLData(pathXML, folderTemplate, EInvoiceEx.InvStatus.CANCELED, "")
                    Dim errContent As String = ""
                    Dim newDate = EInvoice.Norvaria_InvcDate
                    ' The signature time keeps the invoice's calendar day but takes hour, minute
                    ' and second from the current clock.
                    Dim dateSignatureApply = New Date(newDate.Year, newDate.Month, newDate.Day, Now.Hour, Now.Minute, Now.Second)
                    Dim warningMsg As String = ""
                    ' NORVARIA_SignXMLFile takes signerToken by reference. When it is Nothing, the
                    ' token selected inside the call is the one whose serial is stored below.
                    If Not NORVARIA_SignXMLFile(EInvoice.MerchantInfo.Norvaria_TaxNumber, pathXML, pathSigned, cmpnID_SELLER, isDateTest, IsInvoiceTypeToken, warningMsg, errContent, EInvoice.isNewTaxTemplate, signerToken, dateSignatureApply) Then
                        Util.WriteLogs(False, "norsavanApplication|Norvaria_CancelTemp", "KÝ SỐ LỖI: " & Norvaria_TaxNumber & "|" & newOID, Util.CreateLogFile(Util.LogType.ERROR), False)
                        Continue For
                    Else
                        ' The zip path comes from replacing ".xml" in the signed path, so
                        ' Nsigned.xml becomes Nsigned.zip beside it.
                        CompressFile(pathSigned, pathSigned.Replace(".xml", ".zip"), "")
                        EInvoice.Norvaria_InvcContent = File.ReadAllBytes(pathSigned.Replace(".xml", ".zip"))
                        Try
                            ' The zip exists only to be read into Norvaria_InvcContent. A failed
                            ' delete is ignored so it cannot stop the database insert.
                            My.Computer.FileSystem.DeleteFile(pathSigned.Replace(".xml", ".zip"))
                        Catch
                        End Try

                        Dim _strSql As String = ""
                        ' Only the zipped content is stored. XML and HTML are sent empty and XSLT
                        ' as null, matching the publish routines below.
                        _strSql &= vbNewLine & " Exec Make_Invoices_Content_CancelTemp @CmpnID='" & Replace(EInvoice.MerchantInfo.Norvaria_MerchantID, "'", "''") & "',@SampleID='" & Replace(EInvoice.Norvaria_SampleID, "'", "''") & "', @OID='" & Replace(EInvoice.OID, "'", "''") & "',@InvcCode='" & Replace(EInvoice.Norvaria_InvcCode, "'", "''") & "', @InvcSign='" & Replace(EInvoice.Norvaria_InvcSign, "'", "''") & "', @InvcDate='" & Format(EInvoice.Norvaria_InvcDate, "yyyy-MM-dd") & "', @ReferenceID='" & Replace(EInvoice.Norvaria_ReferenNo, "'", "''") & "', @CustomerID='" & Replace(EInvoice.buyerCsID, "'", "''") & "',"
                        _strSql &= vbNewLine & " @InvcXml =N'',"
                        _strSql &= vbNewLine & " @InvcXslt=null,"
                        _strSql &= vbNewLine & " @InvcHtml=N'',"
                        _strSql &= vbNewLine & " @InvcContent=@InvcContent, "
                        _strSql &= vbNewLine & " @TokenSerial='" & Replace(signerToken.GetSerialNumber(), "'", "''") & "'"

                        ' The zipped bytes are bound as the binary parameter @InvcContent rather
                        ' than placed in the SQL text. This write goes to the NORVARIA database
                        ' only.
                        Funtion.ConnectSQL_SR.setDataEx(_strSql, "", "", "", True, True, "@InvcContent", EInvoice.Norvaria_InvcContent, "", Nothing, "", Nothing, strCn_NORVARIA)
                    End If


                End If
            Next


        Catch ex As Exception
            ' The catch wraps the whole loop, so one exception leaves the remaining invoices
            ' unprocessed until the next run.
            Util.WriteLogs(False, "norsavanApplication|Norvaria_CancelTemp", "Exception: " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
    End Sub


    ''' <summary>
    ''' Gives True only when the name is not blank, the row exists and the row's table has that
    ''' column. Any other case falls through to False.
    ''' </summary>
    Function norsavanCheck_ExistDataField_FormDataRow(ByVal pdataRow As DataRow, ByVal pstrColmName As String) As Boolean
        'kiem tra source có ton tai khong
        If pstrColmName.Trim <> "" Then
            If pdataRow IsNot Nothing Then
                'dong nay se kiem tra su ton tai cua tieu de cot truoc
                Return pdataRow.Table.Columns.Contains(pstrColmName)
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' The raw XSLT, with placeholders intact, goes to NORVARIA. Then a copy with the background
    ''' and logo base64 filled in goes to PVAT through InsertNorvariaSampleContent. Any
    ''' caller-supplied _strSql prefix runs in the same batch as the first update only.
    ''' </summary>
    Sub NORVARIA_TemplateDataUpdate(invoice As EInvoiceEx, Optional ByVal _strSql As String = "")
        'update cho Norvaria_VatCompanyinfo - xslt
        _strSql &= vbNewLine & " update NorvaRia_Samples_ByCompanyinfo SET "
        ' The raw XSLT, with its placeholders, is stored in the NORVARIA database.
        _strSql &= vbNewLine & " XsltContent =N'" & invoice.Norvaria_InvoiceXslt.Replace("'", "''") & "'"
        ' Limits the update to the one merchant and sample pair.
        _strSql &= vbNewLine & " where CmpnID='" & Replace(invoice.MerchantInfo.Norvaria_MerchantID, "'", "''") & "'and SampleID='" & Replace(invoice.Norvaria_SampleID, "'", "''") & "'"

        Funtion.ConnectSQL_SR.setData(_strSql, Funtion.strCn_NORVARIA, True, 0)

        Dim _xsltTemplate As String = invoice.Norvaria_InvoiceXslt
        If _xsltTemplate.Contains("@IMAGE_BACKGROUND@") Then
            ' Replace substitutes every occurrence of the placeholder. The Contains check only
            ' skips the call when the placeholder is absent.
            _xsltTemplate = _xsltTemplate.Replace("@IMAGE_BACKGROUND@", invoice.Norvaria_BackgroundBase64)
        End If
        If _xsltTemplate.Contains("@COMPANY_LOGO@") Then
            _xsltTemplate = _xsltTemplate.Replace("@COMPANY_LOGO@", invoice.Norvaria_LogoBase64)
        End If

        'update cho Norvaria_Samples
        _strSql = " Exec InsertNorvariaSampleContent "
        ' _strSql was reassigned just above, so the caller's prefix and the NORVARIA update are
        ' not sent to PVAT again.
        _strSql &= vbNewLine & " @InvcXslt=N'" & _xsltTemplate.Replace("'", "''") & "',"
        _strSql &= vbNewLine & " @SampleID= '" & Replace(invoice.Norvaria_SampleID, "'", "''") & "'"
        Funtion.ConnectSQL_SR.setData(_strSql, Funtion.strCn_PVAT, True, 0)
    End Sub


    ''' <summary>
    ''' Publishes already-encoded content to both databases. Unlike NORVARIA_ContentPublic, the
    ''' base64 text is embedded as a quoted string rather than bound as binary. Failures go to
    ''' NORVARIA_WriteSQLLogs with code -1 and the OID instead of the error log file.
    ''' </summary>
    Public Sub NORVARIA_ContentPublic_v22(Norvaria_MerchantID As String _
                                  , Norvaria_SampleID As String _
                                  , OID As String _
                                  , Norvaria_InvcContentBase64 As String _
                                  , Norvaria_InvcCode As String _
                                  , Norvaria_InvcSign As String _
                                  , Norvaria_InvcDate As Date _
                                  , PrivateCode As String _
                                  , buyerCsID As String _
                                  , Norvaria_buyerTaxCode As String _
                                  , Norvaria_buyerDisplayName As String _
                                  , Norvaria_ReferenNo As String _
                                  , Norvaria_CmpnKey As String _
                                  , Optional ByVal _strSql As String = "")
        'insert data to Norvaria_SignedInvc
        Try
            ' The caller's _strSql prefix runs in the same batch as Make_Invoices_Content_v22 on
            ' NORVARIA.
            _strSql &= vbNewLine & "Exec Make_Invoices_Content_v22 @CmpnID='" & Replace(Norvaria_MerchantID, "'", "''") & "',@SampleID='" & Replace(Norvaria_SampleID, "'", "''") & "', @OID='" & Replace(OID, "'", "''") & "',@InvcCode='" & Replace(Norvaria_InvcCode, "'", "''") & "', @InvcSign='" & Replace(Norvaria_InvcSign, "'", "''") & "', @InvcDate='" & Format(Norvaria_InvcDate, "yyyy-MM-dd") & "', @ReferenceID='" & Replace(Norvaria_ReferenNo, "'", "''") & "', @CustomerID='" & Replace(buyerCsID, "'", "''") & "',"
            _strSql &= vbNewLine & "@InvcXml =N'',"
            _strSql &= vbNewLine & "@InvcXslt=null,"
            _strSql &= vbNewLine & "@InvcHtml=N'',"
            _strSql &= vbNewLine & "@InvcContent='" & Replace(Norvaria_InvcContentBase64, "'", "''") & "'"
            Funtion.ConnectSQL_SR.setDataEx(_strSql, "", "", "", False, False, "", Nothing, "", Nothing, "", Nothing, strCn_NORVARIA)

        Catch ex As Exception
            NORVARIA_WriteSQLLogs(-1, "SignThread Err", "Make_Invoices_Content - CmpnID:" & Norvaria_MerchantID, ex.Message, OID)
        End Try

        'insert data to Norvaria_PublicHTML
        Try
            ' Reassigning _strSql drops the prefix for the PVAT call. @CustomerID here takes the
            ' buyer tax code, while the first call passes buyerCsID.
            _strSql = " exec [InsertNorvariaPulic_v22] @CustomerID='" & Replace(Norvaria_buyerTaxCode, "'", "''") & "',"
            _strSql &= vbNewLine & "@CmpnKey=N'" & Replace(Norvaria_CmpnKey, "'", "''") & "',@CmpnID='" & Replace(Norvaria_MerchantID, "'", "''") & "', "
            _strSql &= vbNewLine & "@CsName=N'" & Funtion.retString(Norvaria_buyerDisplayName).Replace("'", "''") & "', "
            _strSql &= vbNewLine & "@InvcDate='" & Format(Norvaria_InvcDate, "yyyy-MM-dd") & "',@InvcSign='" & Replace(Norvaria_InvcSign, "'", "''") & "', "
            ' LinkHtml is sent empty on this path, whereas NORVARIA_ContentPublic passes
            ' Norvaria_FileNameHtml.
            _strSql &= vbNewLine & "@InvcCode='" & Replace(Norvaria_InvcCode, "'", "''") & "',@LinkHtml=N'', "
            _strSql &= vbNewLine & "@PrivateCode='" & Replace(PrivateCode, "'", "''") & "',"
            _strSql &= vbNewLine & "@InvcHtml=N'',@InvcXml=N'',@InvcXslt=null, "
            _strSql &= vbNewLine & "@SampleID='" & Replace(Norvaria_SampleID, "'", "''") & "',@ReferenceID='" & Replace(Norvaria_ReferenNo, "'", "''") & "',"
            _strSql &= vbNewLine & "@InvcContent='" & Replace(Norvaria_InvcContentBase64, "'", "''") & "'"
            Funtion.ConnectSQL_SR.setDataEx(_strSql, "", "", "", False, False, "", Nothing, "", Nothing, "", Nothing, strCn_PVAT)

        Catch ex As Exception
            NORVARIA_WriteSQLLogs(-1, "SignThread Err", "InsertNorvariaPulic - CmpnID:" & Norvaria_MerchantID, ex.Message, OID)
        End Try
    End Sub

    ''' <summary>
    ''' Stores invoice.Norvaria_InvcContent as binary in both databases. The rows are tagged with
    ''' the token serial, a signapp_ version marker and a sign, cancel or convert label taken from
    ''' signTypeValue.
    ''' </summary>
    Public Sub NORVARIA_ContentPublic(invoice As EInvoiceEx _
                                  , Optional ByVal _strSql As String = "", Optional tokenSerial As String = "",
                                  Optional signTypeValue As SignType = SignType.SIGN)

        Dim signTypeStr = "sign"
        ' An enum value outside the three cases keeps the default label "sign".
        Select Case signTypeValue
            Case SignType.CANCEL
                signTypeStr = "cancel"
            Case SignType.CONVERT
                signTypeStr = "convert"
            Case SignType.SIGN
                signTypeStr = "sign"
        End Select
        Dim signBy As String = "signapp_" & signatureVersion
        'insert data to Norvaria_SignedInvc
        Try
            ' Any caller-supplied prefix is executed in this first NORVARIA batch, ahead of
            ' Make_Invoices_Content.
            _strSql &= vbNewLine & " Exec Make_Invoices_Content @CmpnID='" & Replace(invoice.MerchantInfo.Norvaria_MerchantID, "'", "''") & "',@SampleID='" & Replace(invoice.Norvaria_SampleID, "'", "''") & "', @OID='" & Replace(invoice.OID, "'", "''") & "',@InvcCode='" & Replace(invoice.Norvaria_InvcCode, "'", "''") & "', @InvcSign='" & Replace(invoice.Norvaria_InvcSign, "'", "''") & "', @InvcDate='" & Format(invoice.Norvaria_InvcDate, "yyyy-MM-dd") & "', @ReferenceID='" & Replace(invoice.Norvaria_ReferenNo, "'", "''") & "', @CustomerID='" & Replace(invoice.buyerCsID, "'", "''") & "',"
            _strSql &= vbNewLine & " @InvcXml =N'',"
            _strSql &= vbNewLine & " @InvcXslt=null,"
            _strSql &= vbNewLine & " @InvcHtml=N'',"
            _strSql &= vbNewLine & " @InvcContent=@InvcContent,"
            _strSql &= vbNewLine & " @TokenSerial='" & Replace(tokenSerial, "'", "''") & "',"
            _strSql &= vbNewLine & " @SignBy='" & signBy.Replace("'", "''") & "',"
            _strSql &= vbNewLine & " @SignType='" & signTypeStr.Replace("'", "''") & "'"
            ' The content goes as binary @InvcContent to both the NORVARIA and PVAT databases.
            Funtion.ConnectSQL_SR.setDataEx(_strSql, "", "", "", True, True, "@InvcContent", invoice.Norvaria_InvcContent, "", Nothing, "", Nothing, strCn_NORVARIA)

        Catch ex As Exception
            ' A failure here is only logged, so the PVAT insert below is still attempted.
            Util.WriteLogs(False, "NORVARIA_ContentPublic", invoice.OID & "-> FAIL" & vbNewLine & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try

        'insert data to Norvaria_PublicHTML
        Try
            ' _strSql is rebuilt rather than appended, so the prefix and the NORVARIA statement
            ' are not repeated against PVAT.
            _strSql = " exec [InsertNorvariaPulic] @CustomerID='" & Replace(invoice.Norvaria_buyerTaxCode, "'", "''") & "',"
            _strSql &= vbNewLine & "@CmpnKey=N'" & Replace(invoice.MerchantInfo.Norvaria_CmpnKey, "'", "''") & "',@CmpnID='" & Replace(invoice.MerchantInfo.Norvaria_MerchantID, "'", "''") & "', "
            _strSql &= vbNewLine & "@CsName=N'" & Funtion.retString(invoice.Norvaria_buyerDisplayName).Replace("'", "''") & "', "
            _strSql &= vbNewLine & "@InvcDate='" & Format(invoice.Norvaria_InvcDate, "yyyy-MM-dd") & "',@InvcSign='" & Replace(invoice.Norvaria_InvcSign, "'", "''") & "', "
            ' LinkHtml carries the invoice's HTML file name, unlike the v22 routine, which sends
            ' it empty.
            _strSql &= vbNewLine & "@InvcCode='" & Replace(invoice.Norvaria_InvcCode, "'", "''") & "',@LinkHtml=N'" & Replace(invoice.Norvaria_FileNameHtml, "'", "''") & "', "
            _strSql &= vbNewLine & "@PrivateCode='" & Replace(invoice.PrivateCode, "'", "''") & "',"
            _strSql &= vbNewLine & "@InvcHtml=N'',@InvcXml=N'',@InvcXslt=null, "
            _strSql &= vbNewLine & "@SampleID='" & Replace(invoice.Norvaria_SampleID, "'", "''") & "',@ReferenceID='" & Replace(invoice.Norvaria_ReferenNo, "'", "''") & "',"
            _strSql &= vbNewLine & "@InvcContent=@InvcContent"
            Funtion.ConnectSQL_SR.setDataEx(_strSql, "", "", "", True, True, "@InvcContent", invoice.Norvaria_InvcContent, "", Nothing, "", Nothing, strCn_PVAT)

        Catch ex As Exception
            Util.WriteLogs(False, "NORVARIA_ContentPublic", invoice.OID & "-> FAIL" & vbNewLine & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True only when a token is available, matches the merchant tax number and produces a
    ''' signature. Any exception yields False without logging. The new-format path signs through
    ''' SignXmlFile_Tax. The older path signs in memory, checks the signature, saves it and sets
    ''' tokenSerial.
    ''' </summary>
    Public Function NORVARIA_SignXMLFile(merchantTaxNumber As String, inputXmlFilePath As String, saveTo As String, MerchantID As String, IsSystemTest As Boolean, isTypeToken As Boolean, Optional ByRef warningMsg As String = "", Optional ByRef tokenSerial As String = "", Optional ByVal isNewXmlVersion As Boolean = False, Optional ByRef signerToken As SignTokenEx = Nothing, Optional invcDate As Date = Nothing) As Boolean
        Try
            ' When no token is passed, one is selected for the merchant. Because signerToken is
            ' ByRef, the caller keeps the selected token for later calls.
            If signerToken Is Nothing Then
                signerToken = New SignTokenEx
                If Not signerToken.SelectTokenForMerchant(merchantTaxNumber, MerchantID, IsSystemTest, "") Then
                    Return False
                End If
            End If

            'kiem tra token co hop le chu ky cua MST ko
            If Not signerToken.CheckSignDigital(merchantTaxNumber) Then
                Return False
            End If

            If isNewXmlVersion Then
                ' An omitted invcDate defaults to Nothing, which is Date.MinValue, so the current
                ' time is used instead.
                If invcDate = Nothing Then
                    invcDate = Now
                End If
                ' The token writes the signed file to saveTo itself as the SELLER party. This path
                ' returns before the verification step and never sets tokenSerial.
                Dim ret = signerToken.SignXmlFile_Tax(inputXmlFilePath, SignTokenEx.SignParty.SELLER, saveTo, invcDate, "")
                If Not ret Then
                    ' Shows the token's own message to the user, then reports failure to the
                    ' caller.
                    Util.ShowMessage(Util.MessageType.Error, "LỖI KHI KÝ, VUI LÒNG THỬ LẠI" & vbNewLine & "ERRDETAIL: " & signerToken.message, "")
                    Return False
                Else
                    Return True
                End If
            End If

            'ky va lay noi dung xml-signed
            Dim xmlDoc As New Xml.XmlDocument()
            ' Keeping whitespace leaves the loaded text exactly as signed, so verification and the
            ' saved file match the signature's digest.
            xmlDoc.PreserveWhitespace = True
            xmlDoc.Load(inputXmlFilePath)


            signerToken.SignXmlFile(xmlDoc, "", False, Nothing)

            Dim signedXml As New System.Security.Cryptography.Xml.SignedXml(xmlDoc)
            Dim nodeList As System.Xml.XmlNodeList
            ' Only the first XML-DSig Signature element is checked. If none exists, nodeList(0) is
            ' Nothing, LoadXml throws, and the Catch returns False.
            nodeList = xmlDoc.GetElementsByTagName("Signature", System.Security.Cryptography.Xml.SignedXml.XmlDsigNamespaceUrl)
            signedXml.LoadXml(CType(nodeList(0), System.Xml.XmlElement))
            ' CheckSignature with no arguments verifies against the key carried in the signature's
            ' KeyInfo.
            If Not signedXml.CheckSignature() Then
                Return False
            End If

            xmlDoc.Save(saveTo)
            ' After saving, the file text is rewritten so that each "<Signature " opening tag
            ' gains Id="seller". The verification above has already run on the unmodified
            ' document.
            My.Computer.FileSystem.WriteAllText(saveTo, My.Computer.FileSystem.ReadAllText(saveTo).Replace("<Signature ", "<Signature Id=""seller"" "), False)

            tokenSerial = signerToken.GetSerialNumber()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds retNumeric values of one column over all rows. When pstrMatchColmName is given, only
    ''' rows whose match cell Equals pstrMatchCellValue are counted. Equals compares boxed values,
    ''' so an Integer 5 cell does not match a Long 5 argument. A Nothing table gives 0.
    ''' </summary>
    Function SysCalc_SumOfTblColm(pDtbSource As DataTable, pstrColmName As String, Optional ByVal pstrMatchColmName As String = "", Optional ByVal pstrMatchCellValue As Object = Nothing) As Double
        Dim _sngReturn As Double = 0
        If pDtbSource Is Nothing Then Return 0
        '----------------------------------------------------------------------------------------
        For Each _dtbRow As DataRow In pDtbSource.Rows
            If _dtbRow.Item(pstrColmName) Is Nothing Then
            ElseIf pstrMatchColmName.Trim.Length <> 0 Then
                If _dtbRow.Item(pstrMatchColmName).Equals(pstrMatchCellValue) = False Then
                    ' Rows that do not match jump to the label, skipping the addition.
                    GoTo lblNextRow
                Else
                    _sngReturn += Funtion.retNumeric(_dtbRow.Item(pstrColmName))
                End If
            Else
                _sngReturn += Funtion.retNumeric(_dtbRow.Item(pstrColmName))
            End If
lblNextRow:
        Next
        '----------------------------------------------------------------------------------------
        Return _sngReturn
    End Function

    ''' <summary>
    ''' Each character found in one of the accented groups is replaced by the base letter at the
    ''' same index in myKhongDauArr. Characters in no group pass through unchanged, so "Đà" becomes
    ''' "Da".
    ''' </summary>
    Public Function TiengVietKhongDau(ByVal mystr As String) As String
        Dim myVietArr() As String = {"aàáảãạăằắẳẵặâầấẩẫậ",
        "AÀÁẢÃẠĂẰẮẲẴẶÂẦẤẨẪẬ", "ÒÒÓỎÕỌÔỒỐỔỖỘƠỜỚỞỠỢ",
        "EÈÉẺẼẸÊỀẾỂỄỆ", "UÙÚỦŨỤƯỪỨỬỮỰ",
        "IÌÍỈĨỊ", "YỲÝỶỸỴ", "Đ",
        "oòóỏõọôồốổỗộơờớởỡợ", "eèéẻẽẹêềếểễệ",
        "uùúủũụưừứửữự", "iìíỉĩị", "yỳýỷỹỵ", "đ"}
        Dim myKhongDauArr() As String = {"a", "A", "O", "E", "U", "I", "Y", "D", "o", "e", "u", "i", "y", "d"}
        Dim inputStr As String = mystr 'Chuỗi được nhập vào lúc chạy chương trình
        Dim myKyTu As String = "" 'Chứa ký tự từng đơn vị trong Chuỗi mystr
        Dim ChuoiKD As String = "" 'Chứa chuỗi không dấu
        For i As Integer = 0 To inputStr.Length() - 1 'Check từng ký tự trong chuỗi nhâp vào
            myKyTu = inputStr.Substring(i, 1) 'Lấy từng ký tự trong chuỗi đưa vào making Kytu
            Dim kTuthay As String = myKyTu 'Trường hợp không tìm thấy thì giá trị myKyTu được lưu vào KyTuthay
            For j As Integer = 0 To myVietArr.Length() - 1
                ' The groups are searched in order and the first one containing the character
                ' wins, so the two arrays must keep the same order and length.
                If myVietArr(j).IndexOf(myKyTu) >= 0 Then 'Kiểm tra ST có tồn tại trong myVietArr(j)
                    kTuthay = myKhongDauArr(j) 'Nếu có thì lưu vào myKhongDauArr
                    Exit For 'Thoát khỏi vòng lặp For j
                End If
            Next j
            ChuoiKD = ChuoiKD + kTuthay 'Gán chuỗi
        Next i
        Return ChuoiKD
    End Function


    ''' <summary>
    ''' Nothing or DBNull in either argument counts as 0, so for example (Nothing, 7) returns 0. The
    ''' product uses late-bound Object multiplication, so values such as 2.5 and 4 give 10.
    ''' </summary>
    Function sysCalc_MulOf2Value(pobjSoNhan_01 As Object, pobjSoNhan_02 As Object) As Double
        If pobjSoNhan_01 Is Nothing Then pobjSoNhan_01 = 0
        If IsDBNull(pobjSoNhan_01) Then pobjSoNhan_01 = 0
        If pobjSoNhan_02 Is Nothing Then pobjSoNhan_02 = 0
        If IsDBNull(pobjSoNhan_02) Then pobjSoNhan_02 = 0

        Return pobjSoNhan_01 * pobjSoNhan_02
    End Function

End Module
