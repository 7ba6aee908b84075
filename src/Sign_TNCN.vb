' Takes one encrypted TNCN request file from the DATA folder beside the executable, decrypts it
' and splits it into semicolon fields carrying the record id, merchant, database login and a
' status endpoint. SignProcess validates those fields, sets connection strings, reads the
' merchant's TVAN configuration, then calls CreateXMLFile to fill an XML template from the record
' before signing it with a token. Signed content and follow-up SQL go to
' NORVARIA_ContentPublic_v22, and a mail request is queued for a valid buyer address.
' ReportSignStatus posts RECEIVE, then ERROR or SIGNED, to the caller's API once the login field
' has parsed.
Imports System.IO
Imports System.Xml
Imports RestSharp

Module Sign_TNCN

    ''' <summary>
    ''' Connection string for DBHelpEx, rebuilt from the request's login on every SignProcess call.
    ''' </summary>
    Private _dbInvConnStr As String = ""
    Private _dbTVANConnStr As String = ""

    ''' <summary>
    ''' Handles at most one request per call, so it must be called repeatedly to drain the folder.
    ''' Before RECEIVE is reported, malformed input is only logged and the file deleted, so no
    ''' status reaches the caller's API.
    ''' </summary>
    Public Sub SignProcess()
        Dim dec_key = ""
        Dim appFolder As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim dataFolder As String = appFolder & "\DATA"
        DirExistsFolder(dataFolder)

        ' Only files(0) is handled here; any other TNCN_*.log files stay for later calls.
        Dim files = Directory.GetFiles(dataFolder, "TNCN_*.log")

        If files.Length = 0 Then Exit Sub

        Dim fileName = files(0)


        WriteLogs(True, "LoadDataFile START", fileName, CreateLogFile(LogType.INFO), True)
        ' The .done copy is written before decryption, so the raw request survives after the .log
        ' file is deleted below.
        File.Copy(fileName, fileName.Replace(".log", ".done"), True)

        Dim xmlRawData = ""
        Dim xmlDecData = ""

        ' A read or decryption failure deletes the request, so the same file is not picked up
        ' again on the next call.
        Try
            xmlRawData = IO.File.ReadAllText(fileName)
            xmlDecData = DecryptNORSAVAN(xmlRawData, dec_key)
        Catch ex As Exception
            WriteLogs(False, "LoadDataFile", ex.Message, CreateLogFile(LogType.[ERROR]), True)
            IO.File.Delete(fileName)
            Exit Sub
        End Try

        ' Expected layout: 0 type, 1 type code, 2 kind:taxcode, 3 process name, 4 record OID, 5
        ' report base URL, 6 report action, 7 login, 8 merchant ID, 9 optional CANCEL.
        Dim fields As String() = xmlDecData.Split(";"c)

        'minimal 9 partitions
        Try
            ' The count is checked before any index is read; e.g. "TNCN;21;DN:X;p;1;u;a;l" has 8
            ' fields and is dropped.
            If fields.Length < 9 Then
                WriteLogs(False, "LoadDataFile", "Missing partition data (only " & fields.Length & " / 9 fields", CreateLogFile(LogType.[ERROR]), True)
                IO.File.Delete(fileName)
                Exit Sub
            End If

            Dim invType = fields(0)
            ' Requests of any other type are deleted without a log entry; the comparison ignores
            ' case.
            If invType.ToUpper <> "TNCN" Then
                File.Delete(fileName)
                Exit Sub
            End If
        Catch ex As Exception
            ' An exception raised by the checks above, such as a failed delete, is logged with the
            ' file name.
            WriteLogs(False, "File.Delete", "Lỗi xóa file: " & fileName, CreateLogFile(LogType.[ERROR]), True)
        End Try

        Dim tempType = fields(1)
        ' Split on ':' into a kind and a tax code; only the first two parts are read, and fewer
        ' than two is handled further down.
        Dim objTaxcodeInfo = fields(2).Split(":"c)
        Dim processName As String = fields(3)
        Dim oid = fields(4)
        Dim reportBaseAPI = fields(5)
        Dim reportAction = fields(6)
        ' Parts are separated by "(-_-)!" and read as server, user and password in that order;
        ' fewer than three parts deletes the request below.
        Dim loginParts = fields(7).Split(New String() {"(-_-)!"}, StringSplitOptions.None)

        Dim merchantID = fields(8)
        Dim merchantName = ""
        Dim merchantTaxcode = ""
        Dim markCancel As Boolean = False

        'Optional
        If fields.Length > 9 Then
            'CANCEL
            Dim tempCancel As String = fields(9)
            ' The tenth field switches the run to cancellation: a different stored-procedure flag,
            ' a tChat value of 7, and delete flags instead of a signed date.
            If tempCancel.ToUpper = "CANCEL" Then
                markCancel = True
            End If

        End If

        ' The request ID is the OID plus a RandomString suffix, so repeated requests for one
        ' record stay apart in logs and status reports.
        Dim requestID = oid & "_" & RandomString(10, True)

        ' E.g. type code "21" gives "2" here and sets isSignProcess; a one-character code leaves
        ' it False.
        Dim invType2 = Left(tempType, 1)
        Dim isSignProcess = False
        If tempType.Length > 1 Then
            If tempType.Substring(1, 1) = "1" Then
                isSignProcess = True
            End If
        End If

        If loginParts.Length < 3 Then
            WriteLogs(False, "LoadDataFile", "Missing server, user or password", CreateLogFile(LogType.[ERROR]), True)
            IO.File.Delete(fileName)
            Exit Sub
        End If
        Dim sqlServer = loginParts(0)
        Dim sqlUser = loginParts(1)
        Dim sqlPassword = loginParts(2)

        ' Unlike the two connection strings further down, the login parts are used here without
        ' trimming.
        _dbInvConnStr = "Data Source=" & sqlServer & ";Initial Catalog=NorsavanNORVARIA; User Id=" & sqlUser & "; Password=" & sqlPassword & ";"

        ' First report to the caller; most later exits report ERROR or SIGNED, while the tax-code
        ' format failure just below only logs and deletes.
        ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "RECEIVE", "OK")

        Dim IsGetTokenViaDN As Boolean = True
        Dim taxcode As String

        If objTaxcodeInfo.Length > 1 Then

            taxcode = objTaxcodeInfo(1)
            ' E.g. "DN:X1" gives taxcode X1 and a token lookup by that tax code; any other kind,
            ' such as "CN:X1", skips SelectTokenForMerchant.
            IsGetTokenViaDN = IIf(objTaxcodeInfo(0) = "DN", True, False)

        Else
            WriteLogs(False, "File.Delete", "objTaxcodeInfo invalid format: " & fields(2), CreateLogFile(LogType.[ERROR]), True)
            File.Delete(fileName)
            Exit Sub
        End If

        ' The request file is removed before any database work, so failures from here on are
        ' reported to the API rather than retried from disk.
        File.Delete(fileName)

        WriteLogs(False, "getFile", requestID & " | Thực thi request start ", CreateLogFile(LogType.DEBUG), True)
        Dim errorTvan As String
        errorTvan = ""


        ' CreateXMLFile reads its data through strCn_NORVARIA, not through _dbInvConnStr.
        strCn_NORVARIA = "Data Source=" & sqlServer.Trim & ";Initial Catalog=NorsavanNORVARIA; User Id= " & sqlUser.Trim & "; Password=" & sqlPassword.Trim & ";"
        ' strCn_NORVARIA and strCn_PVAT are not local; each request overwrites them with the two
        ' catalogs on the same server.
        strCn_PVAT = "Data Source=" & sqlServer.Trim & ";Initial Catalog=NorsavanControlNORVARIA; User Id= " & sqlUser.Trim & "; Password=" & sqlPassword.Trim & ";"

        Dim dbHandler As New DBHelpEx(_dbInvConnStr, 36000, True)

        Dim govSiteId As String = ""
        Dim govTaxcode As String = ""
        Dim tVanCode As String = ""
        Dim tVanTaxcode As String = ""

        Dim TVanAPILink As String = ""
        Dim TVanAPIPort As String = ""

        ' Doubled apostrophes keep the merchant ID inside a single string literal of the text
        ' command.
        Dim ds As DataSet = dbHandler.SelectQuery("EXEC norsavanConfigure.dbo.norsavanGetCompanyInfo '" & merchantID.Replace("'", "''") & "'", Nothing, CommandType.Text)

        If Not ds Is Nothing AndAlso ds.Tables.Count <> 0 AndAlso ds.Tables(0).Rows.Count <> 0 Then

            ' Only the first row of the first table is used; without one the config is not found.
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            tVanCode = retString(dr("TvanCode")).ToUpper
            govSiteId = retString(dr("GvanSiteID"))
            govTaxcode = retString(dr("GvanTaxCode"))
            tVanTaxcode = retString(dr("TvanTaxCode"))
            TVanAPILink = retString(dr("BaseLink"))
            TVanAPIPort = retString(dr("BaseLinkPortList"))
            merchantName = retString(dr("vname"))
            merchantTaxcode = retString(dr("taxcode"))
        Else

            errorTvan = "TVAN CONFIG Not FOUND> '" & oid & "|" & merchantID & "'"
            WriteLogs(False, "SignProcess", errorTvan, CreateLogFile(LogType.[ERROR]), False)

            ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", errorTvan)
            Exit Sub
        End If

        ' A config row without BaseLink is treated like a missing one; an empty port list is
        ' allowed.
        If String.IsNullOrEmpty(TVanAPILink) Then

            errorTvan = "TVAN BaseLink CONFIG Not FOUND> '" & oid & "|" & merchantID & "'"
            WriteLogs(False, "SignProcess", errorTvan, CreateLogFile(LogType.[ERROR]), False)

            ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", errorTvan)
            Exit Sub
        End If

        Dim tVANAPI As String = ""

        Dim buyerCsID As String = ""
        Dim buyerDisplayName As String = ""
        Dim buyerEmail As String = ""

        Dim timestamp = SecondsOfDay()

        ' The API link is built by RetnAPILink from the base link, the port list and the current
        ' second of the day.
        tVANAPI = RetnAPILink(timestamp.ToString, TVanAPILink, TVanAPIPort, "")

        Dim xmlFile As String = ""
        Dim CmpnKey As String = ""
        Dim base64Content As String = ""
        Dim isSigned As Boolean = False

        Dim Invccode As String = ""
        Dim InvcSign As String = ""
        Dim PrivateCode As String = ""
        Dim buyerTaxCode As String = ""
        Dim ReferenNo As String = ""

        Try

            'From DB to XML Tvan
            Dim signFolder = ""
            Dim sendDate As Date = Now
            Dim sampleID = ""

            Dim xmlFilePath As String = Path.Combine(signFolder, oid & ".xml")

            ' On success CreateXMLFile has filled xmlFile, signFolder and the ByRef record values
            ' used for the updates and publishing below; on failure Exit Try jumps to the end of
            ' the method.
            If Not CreateXMLFile(oid, merchantID, merchantName, merchantTaxcode,
                                 xmlFile, signFolder, isSigned,
                                 sampleID, Invccode, InvcSign, sendDate, PrivateCode,
                                 buyerEmail, buyerCsID, buyerTaxCode, buyerDisplayName, ReferenNo, CmpnKey, govTaxcode, markCancel) Then
                WriteLogs(False, "SignProcess - tncn", errorTvan, CreateLogFile(LogType.[ERROR]), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", errorTvan)
                Exit Try
            End If


            '-----------------------------------------------------------
            'Kiểm Tra XML File load thành công ko?
            Dim xmlDoc As New XmlDocument
            ' Loading the generated file confirms it is well-formed XML; a parse error lands in
            ' the Catch, which reports ERROR.
            xmlDoc.Load(xmlFile)

            ' The signature ID is "tncn-" plus the CreateSlug form of the OID, called with "-" and
            ' 32.
            Dim signID = "tncn" & "-" & CreateSlug(oid, "-", 32)
            Dim signer As New SignTokenEx

            ' Only the DN kind selects a token by tax code; otherwise the signer goes on without a
            ' selection call.
            If IsGetTokenViaDN = True Then
                If Not signer.SelectTokenForMerchant(taxcode, "", False, "") Then

                    WriteLogs(False, "SelectTokenForMerchant", "Không tìm thấy token cks, mst: " & taxcode, CreateLogFile(LogType.[ERROR]), True)
                    ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", signer.message)
                    Exit Sub
                End If
            End If

            WriteLogs(True, "OK", requestID & "0.GET TOKEN DONE", CreateLogFile(LogType.DEBUG), True)

            '-------------------------------------------------------
            ' 8. Thực hiện ký token-------------------
            '-------------------------------------------------------
            Dim signedXmlFile As String = xmlFile.Replace("raw", "").Replace(".xml", "__signed_" & Now.ToString("ddHHmmss") & ".xml")

            ' Signs xmlFile into signedXmlFile with the current time, the XPath expressions
            ' //CTu/DSCKS/TCTTNhap and //CTu/DLCTu, and signID as the signature ID.
            Dim isTokenSignSuccess = signer.SignXmlFile_Ex2(xmlFile,
                                                       signedXmlFile, Now,
                                                       "//CTu/DSCKS/TCTTNhap",
                                                       "//CTu/DLCTu",
                                                       signID)
            If Not isTokenSignSuccess Then
                WriteLogs(True, "OK", requestID & "1.SIGN  FAIL: " & signer.message, CreateLogFile(LogType.DEBUG), True)

                ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", "TOKEN_FAIL")
                Exit Sub
            End If

            WriteLogs(True, "OK", requestID & "1.SIGN  DONE", CreateLogFile(LogType.DEBUG), True)
            '-------------------------------------------------------
            ' Nếu ko có file -> Gửi thông báo
            '-----------------------------------
            If Not File.Exists(signedXmlFile) Then
                WriteLogs(True, "OK", requestID & "1.1.CHECK File SIGN  FAIL: " & signer.message, CreateLogFile(LogType.DEBUG), True)

                ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", "NO_SIGNED_FILE")
                Exit Sub
            End If

            '-----------------------------------------------

            Dim strSign As String
            strSign = File.ReadAllText(signedXmlFile)

            ' The whole signed document, not the raw template, is Base64-encoded for publishing.
            base64Content = EncodeBase64(strSign)

            'Update_Sample_Signed
            Dim strUpdateQuery As String = ""
            ' Marks the sample range row for this record's SampleID and invoice number as active.
            strUpdateQuery = " Update   Norvaria_Sample_Range set SampleActive = 1 where SampleID = '" & sampleID.Replace("'", "''") & "' and SampleNo = '" & Invccode.Replace("'", "''") & "';" & vbCrLf
            ' The signed timestamp joins the record's InvcDate, returned as sendDate, with the
            ' current clock time; a cancel request sets the delete flag and cancel date instead.
            Dim strUPdate As String = "Invc_signedDate = '" & sendDate.ToString("yyyy-MM-dd") & " " & Now.ToString("HH:mm:ss.fff") & "',"
            If markCancel Then
                strUPdate = "Invc_IsDelete=1, Invc_CancelDate=getdate(),"
            End If
            strUpdateQuery = strUpdateQuery & " Update  CT_KT_Thue_TNCN set " & strUPdate &
                        " SignUser='APPCLIENT', Invc_signed = 1 where OID = '" & oid.Replace("'", "''") & "';"

            ' The update statements are handed to NORVARIA_ContentPublic_v22 rather than run here.
            NORVARIA_ContentPublic_v22(merchantID, sampleID, oid, base64Content, Invccode, InvcSign, sendDate, PrivateCode, buyerCsID, buyerTaxCode, buyerDisplayName, ReferenNo, CmpnKey, strUpdateQuery)

            'Send email SIGNEDD THI GUI
            buyerEmail = StandardizedEmail(buyerEmail)
            ' Mail is requested only for an address that passes validation after
            ' StandardizedEmail, and the SQL log entry is written first.
            If IsValidEmailAddress(buyerEmail) Then
                NORVARIA_WriteSQLLogs(-1, "SignTNCN", merchantID, "INS SEND MAIL REQUEST", oid)
                Call New SignInvoice With {.norvariaConnectionStr = strCn_NORVARIA}.RequestToServer(oid, 22, True, merchantID, sampleID, "APPCLIENT")
            End If

            ' SIGNED is reported only after publishing and the optional mail request have returned
            ' without an exception.
            ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "SIGNED", "OK")

        Catch ex As Exception

            Dim msg As String = ex.Message

            ' Appending the inner message keeps the cause of a wrapped exception in the log.
            If ex.InnerException IsNot Nothing Then
                msg += " - " + ex.InnerException.Message
            End If

            WriteLogs(False, "Exception", requestID & " | " & msg, CreateLogFile(LogType.[ERROR]), True)

            ReportSignStatus(requestID, reportBaseAPI, reportAction, processName, "ERROR", "Exception")
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Posts processName, status and message as JSON to baseAPI plus action with basic
    ''' authentication, then logs the outcome; parse errors are caught, so the caller continues
    ''' whatever the response.
    ''' </summary>
    Private Sub ReportSignStatus(requestID As String, baseAPI As String, action As String, processName As String, status As String, message As String)

        Dim auth_username As String = "sign_app"
        Dim key As String = "<REPORT_ENCRYPTION_KEY>"
        Dim mcKey As String = "<REPORT_MC_KEY>"

        Dim request = New RestRequest(action, Method.POST)

        request.AddJsonBody(New With {.processName = processName, .status = status, .message = message})

        Dim client = New RestClient(baseAPI)
        ' The password is EncryptNORSAVAN applied to a fresh RandomString prefix plus mcKey, so
        ' the plaintext differs on each call.
        client.Authenticator = New Authenticators.HttpBasicAuthenticator(auth_username, EncryptNORSAVAN(RandomString(10, True) & mcKey, key))

        Dim response As IRestResponse = client.Execute(request)

        Dim result As String = response.Content

        ' An empty body is logged here, and parsing still runs below, so the Catch logs it a
        ' second time.
        If String.IsNullOrEmpty(result) Then

            WriteLogs(False, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | " & "API RS NULL", CreateLogFile(LogType.[ERROR]), True)
        End If


        Try

            Dim json_object = Newtonsoft.Json.Linq.JObject.Parse(result)
            ' A JSON true renders as "True" through ToString, so only a boolean true counts; a
            ' false value writes no log, and a missing isSuccess key throws into the Catch.
            Dim api_success As Boolean = json_object("isSuccess").ToString = True.ToString()

            If api_success Then

                WriteLogs(True, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | " & "API OK: " & status, CreateLogFile(LogType.INFO), True)

            End If
        Catch ex As Exception

            WriteLogs(False, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | " & ex.Message, CreateLogFile(LogType.[ERROR]), True)

        End Try

    End Sub


    ''' <summary>
    ''' Reads the record through getTVAN_TNCN, fills sys_template_TNCN.xml by placeholder
    ''' replacement, writes the result as a _raw.xml file in a new per-merchant folder and returns
    ''' True, with record values going back through the ByRef parameters. Returns False, after an
    ''' SQL log, when the folder check fails or no row is found.
    ''' </summary>
    Private Function CreateXMLFile(oid As String, pMerchantID As String, merchantName As String, merchantTaxcode As String,
                               ByRef xmlFile As String,
                               ByRef pSaveAtFolder As String, ByRef isSigned As Boolean,
                               ByRef SampleID As String, ByRef Invccode As String, ByRef InvcSign As String, ByRef InvSignedDate As Date, ByRef PrivateCode As String,
                               ByRef buyerEmail As String, ByRef buyerCsID As String, ByRef buyerTaxCode As String, ByRef buyerDisplayName As String,
                               ByRef ReferenNo As String, ByRef CmpnKey As String, pstrGvanTaxCode As String, markCancel As Boolean) As Boolean

        Dim cmdText As String

        Dim baseFolder As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)
        Dim templateFolder As String = Path.Combine(baseFolder, "NORVARIA")
        ' The folder is NORVARIA, then the merchant ID, then dl-tncn, then a RandomStringByGuid
        ' name, giving each run its own directory.
        pSaveAtFolder = Path.Combine(templateFolder, pMerchantID, "dl-tncn", RandomStringByGuid())

        ' The trailing separator makes the prefix test exact: a merchant ID such as ..\x resolves
        ' outside NORVARIA and is refused, and a sibling NORVARIA2 folder cannot match either.
        Dim templateRoot As String = Path.GetFullPath(templateFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        If Not Path.GetFullPath(pSaveAtFolder).StartsWith(templateRoot, StringComparison.OrdinalIgnoreCase) Then
            NORVARIA_WriteSQLLogs(-1, "SignTNCN ERR", pMerchantID & "(" & merchantTaxcode & ")", "Invalid merchant folder", oid)
            Return False
        End If

        Directory.CreateDirectory(pSaveAtFolder)
        '---------------------------------------------------------
        '1.check thông tin tạo XML theo Tl
        Dim strMess As String = ""
        '---------------------------------------------------------
        'Hàm Select dữ liệu

        isSigned = False

        ' The second argument is 1 for a cancel request and 0 otherwise.
        cmdText = "exec getTVAN_TNCN '" & oid.Replace("'", "''") & "', 0"
        If markCancel Then
            cmdText = "exec getTVAN_TNCN '" & oid.Replace("'", "''") & "', 1"
        End If

        Dim ds As DataSet = ConnectSQL_SR.getDataDs(cmdText, strCn_NORVARIA, True)
        ' Only the first row of the first table feeds the placeholders.
        If Not ds Is Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
            'create XML file
            Dim dt As DataTable = ds.Tables(0)
            If dt.Rows.Count = 0 Then

                NORVARIA_WriteSQLLogs(-1, "SignTNCN ERR", pMerchantID & "(" & merchantTaxcode & ")", "Không tìm thấy dữ liệu tờ TNCN", oid)
                Return False
            Else
                Dim rowa As DataRow
                rowa = dt.Rows(0)
                SampleID = rowa("SampleID")
                ' The template is read fresh on each call, and String.Replace substitutes every
                ' occurrence of each @name@ placeholder.
                Dim templateFile As String = Path.Combine(templateFolder, "Template", "sys_template_TNCN.xml")
                Dim strContentXML As String = File.ReadAllText(templateFile)

                xmlFile = Path.Combine(pSaveAtFolder, CreateSlug(oid, "-", 32) & "_raw.xml")


                ReferenNo = ""
                ' Values pass through xmlInner_ex22 with False before insertion; tChat at the end
                ' is inserted directly.
                strContentXML = strContentXML.Replace("@TTCTTNhap@", xmlInner_ex22(merchantName, False))
                strContentXML = strContentXML.Replace("@MSTTCTTNhap@", xmlInner_ex22(merchantTaxcode, False))
                strContentXML = strContentXML.Replace("@DChiTCTTNhap@", xmlInner_ex22(rowa("DChiTCTTNhap"), False))
                strContentXML = strContentXML.Replace("@DThoaiTCTTNhap@", xmlInner_ex22(rowa("DThoaiTCTTNhap"), False))
                strContentXML = strContentXML.Replace("@DDanh@", xmlInner_ex22(rowa("DDanh"), False))
                strContentXML = strContentXML.Replace("@templateCode@", xmlInner_ex22(rowa("govSampleSign"), False))

                InvcSign = retString(rowa("InvcSign"))
                strContentXML = strContentXML.Replace("@invoiceSeries@", xmlInner_ex22(InvcSign, False))

                Invccode = retString(rowa("InvcCode"))
                strContentXML = strContentXML.Replace("@invoiceNumber@", xmlInner_ex22(Invccode, False))

                ' InvcDate goes back to the caller as sendDate, where it becomes the date part of
                ' Invc_signedDate.
                InvSignedDate = rowa("InvcDate")

                strContentXML = strContentXML.Replace("@invoiceIssuedDate@", xmlInner_ex22(Format(InvSignedDate, "yyyy-MM-dd"), False))
                strContentXML = strContentXML.Replace("@mstTCGP@", xmlInner_ex22(pstrGvanTaxCode, False))
                strContentXML = strContentXML.Replace("@htThanhToan@", xmlInner_ex22("", False))

                buyerCsID = retString(rowa("CustomerID"))
                buyerDisplayName = retString(rowa("PaymObjcCsName"))
                strContentXML = strContentXML.Replace("@HVTenNNThue@", xmlInner_ex22(buyerDisplayName, False))

                buyerTaxCode = retString(rowa("PaymTaxInfo"))
                strContentXML = strContentXML.Replace("@MSTNNThue@", xmlInner_ex22(buyerTaxCode, False))
                strContentXML = strContentXML.Replace("@QTichNNThue@", xmlInner_ex22(rowa("PaymNational"), False))
                ' The two resident placeholders always get opposite values: a resident row gives 1
                ' and 0, a non-resident row 0 and 1.
                strContentXML = strContentXML.Replace("@CNCTruNNThue@", xmlInner_ex22(IIf(rowa("PaymIsResidentIndi"), "1", "0"), False))
                strContentXML = strContentXML.Replace("@CNKCTruNNThue@", xmlInner_ex22(IIf(rowa("PaymIsResidentIndi"), "0", "1"), False))
                buyerEmail = retString(rowa("PaymObjcEmail"))

                Dim UserAddress As String = retString(rowa("PaymAddress"))
                Dim UserTel As String = retString(rowa("PaymObjcTel"))
                ' E.g. address A with phone 9 gives "A - Đt 9", phone alone gives "Đt:9", and
                ' address alone stays A.
                If UserAddress.Trim <> "" AndAlso UserTel.Trim <> "" Then
                    UserAddress &= " - Đt " & UserTel
                Else
                    If UserTel.Trim <> "" Then
                        UserAddress = "Đt:" & UserTel
                    End If
                End If

                strContentXML = strContentXML.Replace("@TTLHeNNThue@", xmlInner_ex22(UserAddress, False))
                strContentXML = strContentXML.Replace("@CMNDNNThue@", xmlInner_ex22(rowa("PaymCardNumber"), False))
                strContentXML = strContentXML.Replace("@NoiCapCMNDNNThue@", xmlInner_ex22(rowa("PaymCardIssuer"), False))

                Dim cardIssueDate As String = Format(rowa("PaymCardIssuerDate"), "yyyy-MM-dd")
                ' 1900-01-01 is treated as no issue date and written as an empty value.
                If cardIssueDate = "1900-01-01" Then cardIssueDate = ""
                strContentXML = strContentXML.Replace("@NgayCapCMNDNNThue@", xmlInner_ex22(cardIssueDate, False))
                strContentXML = strContentXML.Replace("@KTNhapNNThue@", xmlInner_ex22(rowa("TypeIncome"), False))
                strContentXML = strContentXML.Replace("@KDBHBBuoc@", xmlInner_ex22(rowa("Insurances"), False))
                strContentXML = strContentXML.Replace("@TDTTNhapNNThue@", xmlInner_ex22(rowa("TimeOfIncome"), False))
                strContentXML = strContentXML.Replace("@TTNCTPKTruNThue@", xmlInner_ex22(retNumeric(rowa("TotalTaxable")), False))
                strContentXML = strContentXML.Replace("@TTNTThueNThue@", xmlInner_ex22(retNumeric(rowa("TotalTaxCalc")), False))
                strContentXML = strContentXML.Replace("@STTNCNDKTruNThue@", xmlInner_ex22(retNumeric(rowa("TaxAmnt")), False))

                PrivateCode = retString(rowa("privateCode"))
                strContentXML = strContentXML.Replace("@privateCode@", xmlInner_ex22(PrivateCode, False))
                CmpnKey = retString(rowa("CmpnKey"))
                strContentXML = strContentXML.Replace("@cmpnKey@", xmlInner_ex22(CmpnKey, False))

                ' tChat is 7 for a cancel request and 0 otherwise.
                strContentXML = strContentXML.Replace("@tChat@", IIf(markCancel, 7, 0))
                File.WriteAllText(xmlFile, strContentXML)

                Return True
            End If
        Else
            ' Reached when the dataset is Nothing or its first table has no rows; strMess is never
            ' filled above, so the logged text ends after its prefix.
            NORVARIA_WriteSQLLogs(-1, "SignTNCN ERR", pMerchantID & "(" & merchantTaxcode & ")", "Tạo XML tờ TNCN thành công, vui lòng kiểm tra lổi sau: " & vbCrLf & strMess, oid)
            Return False
        End If
    End Function
End Module
