' Processes one queued summary-report request per call: it takes the first BTH_*.log file in the
' DATA folder, decrypts it and splits it into nine semicolon-separated fields. It then looks up
' the merchant's company settings and builds the unsigned summary XML from database rows and a
' template. It signs that XML with a token, posts it in Base64 to the W.VAN endpoint, and marks
' the header row as signed. Progress and failures go back to the caller's API through
' ReportSignStatus. SignProcess must store the invoice connection string in _dbInvConnStr before
' CreateXMLFile runs, because CreateXMLFile opens its own connection from that field.
Imports System.IO
Imports System.Xml
Imports Newtonsoft.Json
Imports RestSharp

Module Sign_BTH
    ''' <summary>
    ''' Invoice database connection string, built from the request's credentials in SignProcess and
    ''' read by CreateXMLFile.
    ''' </summary>
    Dim _dbInvConnStr As String = ""
    Dim _dbTVANConnStr As String = ""

    ''' <summary>
    ''' Runs one request from start to finish and returns early at the first failure. Once the
    ''' RECEIVE status has been sent, later failures mostly send an ERROR status before returning.
    ''' Exceptions raised before the main Try block are not caught here.
    ''' </summary>
    Public Sub SignProcess()


        Dim aesKey = ""
        Dim appPath = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location)

        Dim DataPath As String = appPath & "\DATA"
        Funtion.DirExistsFolder(DataPath) 'kiem tra thu muc chua du lieu; neu khong co thi tao moi

        ' Only the first name returned is handled on each call. Any other request files wait for
        ' later calls.
        Dim arrFiles() As String = Directory.GetFiles(DataPath, "BTH_*.log")
        ' With no request file, nothing is logged or reported.
        If arrFiles.Length = 0 Then Exit Sub

        Dim LogFileName As String = arrFiles(0)

        Util.WriteLogs(True, "LoadDataFile START", LogFileName, Util.CreateLogFile(Util.LogType.INFO), True)

        ' The raw request is kept as a .done copy, overwriting any older one. The .log file itself
        ' is deleted on the paths below.
        IO.File.Copy(LogFileName, LogFileName.Replace(".log", ".done"), True)

        'Read file content
        Dim fContent As String = ""
        Dim fContentDec As String = ""

        ' A decrypt or read failure drops the request without a status report, because the report
        ' URL is only known after the content is parsed.
        Try
            fContent = File.ReadAllText(LogFileName)
            fContentDec = Util.DecryptNORSAVAN(fContent, aesKey)
        Catch ex As Exception
            Util.WriteLogs(False, "LoadDataFile", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
            IO.File.Delete(LogFileName)
            Exit Sub
        End Try

        '##  Split content
        Dim arrContent() As String = fContentDec.Split(";")
        Try
            ' The content must have at least nine fields. Fields past the ninth are ignored.
            If arrContent.Length < 9 Then
                Util.WriteLogs(False, "LoadDataFile", "Missing partition data (only " & arrContent.Length & " / 9 fields", Util.CreateLogFile(Util.LogType.ERROR), True)
                IO.File.Delete(LogFileName)
                Exit Sub
            End If

            Dim funcName = arrContent(0)
            ' The check ignores case, so "bth" is also accepted. Any other function name drops the
            ' file without logging.
            If funcName.ToUpper <> "BTH" Then
                IO.File.Delete(LogFileName)
                Exit Sub
            End If

        Catch ex As Exception
            Util.WriteLogs(False, "File.Delete", "Lỗi xóa file: " & LogFileName, Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try

        ' Field 1 is the bill code, 2 is "type:taxcode", 3 is the company tax code, 4 is the
        ' message ID, 5 is the status API base URL, 6 is the status action path, 7 is the auth
        ' info and 8 is the merchant ID.
        Dim vBilCode = arrContent(1)
        ' For example, "DN:0101" splits into "DN" and "0101". With no colon there is only one
        ' part, and the request is dropped below.
        Dim objTaxcodeInfo() = arrContent(2).Split(":")
        Dim cmpnTaxcode As String = arrContent(3)
        Dim maTDiep As String = arrContent(4)
        Dim billAPI As String = arrContent(5)
        Dim reportActionID As String = arrContent(6)

        ' The server, user and password are separated by "(-_-)!". Fewer than three parts deletes
        ' the request below, before the parts are read.
        Dim arrAuthInfo() = arrContent(7).Split(New String() {"(-_-)!"}, StringSplitOptions.None)
        Dim merchantID As String = arrContent(8)

        ' For example, maTDiep "ABC" gives "ABC_" followed by 10 random characters. This ID tags
        ' every status report and log line of this run.
        Dim requestID As String = maTDiep & "_" & Util.RandomString(10, True)

        ' An empty bill code gives an empty billType.
        Dim billType = Left(vBilCode, 1)
        Dim isReportLiss As Boolean = False

        ' The flag is set only when the second character is "1". For example, "A1" sets it, while
        ' "A" or "A2" leaves it False.
        If vBilCode.Length > 1 Then
            If vBilCode.Substring(1, 1) = "1" Then isReportLiss = True
        End If

        If arrAuthInfo.Length < 3 Then
            Util.WriteLogs(False, "LoadDataFile", "Missing server, user or password", Util.CreateLogFile(Util.LogType.ERROR), True)
            IO.File.Delete(LogFileName)
            Exit Sub
        End If
        Dim srvDataSource = arrAuthInfo(0)
        Dim srvUsername = arrAuthInfo(1)
        Dim srvPassword = arrAuthInfo(2)

        ' This is stored in a module field and in Funtion.strCn_NORVARIA. CreateXMLFile reads it
        ' through the field.
        _dbInvConnStr = "Data Source=" & srvDataSource & ";Initial Catalog=NorsavanNORVARIA; User Id=" & srvUsername & "; Password=" & srvPassword & ";"
        Funtion.strCn_NORVARIA = _dbInvConnStr
        ' RECEIVE is sent only after the auth info has passed its check. billAPI is the base URL
        ' and reportActionID the resource path for every status report of this run.
        ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "RECEIVE", "OK")

        Dim doSignOnMerchant As Boolean = True
        Dim valTaxcode As String = ""

        If objTaxcodeInfo.Length > 1 Then
            valTaxcode = objTaxcodeInfo(1)
            ' Only the prefix "DN" turns on token selection for the merchant. For example,
            ' "CN:123" gives valTaxcode "123" and skips SelectTokenForMerchant.
            doSignOnMerchant = IIf(objTaxcodeInfo(0) = "DN", True, False)
        Else
            Util.WriteLogs(False, "File.Delete", "objTaxcodeInfo invalid format: " & arrContent(2), Util.CreateLogFile(Util.LogType.ERROR), True)
            ' No ERROR status is sent for it.
            IO.File.Delete(LogFileName)
            Exit Sub
        End If

        ' From here the request exists only as the .done copy, so a failure below is reported
        ' through the status API and not retried from the file.
        IO.File.Delete(LogFileName)

        Util.WriteLogs(False, "getFile", requestID & " | Thực thi request start ", Util.CreateLogFile(Util.LogType.DEBUG), True)

        Dim errMsg As String = ""

        Dim dbInfo As New DBHelpEx(_dbInvConnStr, 36000, True)
        Dim strUpdate As String = ""
        Dim norsavanGvanSiteID As String = ""
        Dim norsavanGvanTaxCode As String = ""
        Dim norsavanTvanCode As String = ""
        Dim norsavanTvanTaxCode As String = ""
        Dim bossignApiLink As String = ""
        Dim bossignApiLinkPortList As String = ""

        ' Quotes are doubled so the merchant ID stays inside the string literal.
        Dim oSet As DataSet = dbInfo.SelectQuery("EXEC norsavanConfigure.dbo.norsavanGetCompanyInfo '" & merchantID.Replace("'", "''") & "'", Nothing, CommandType.Text)
        ' A merchant ID with no company row (no table or no row) is reported as an ERROR below.
        If oSet IsNot Nothing AndAlso oSet.Tables.Count <> 0 AndAlso oSet.Tables(0).Rows.Count <> 0 Then
            ' Only the first company row is used, even when the procedure returns several.
            Dim oRow As DataRow = oSet.Tables(0).Rows(0)

            ' Upper-casing the stored code lets the "W.VAN" comparison below match any casing in
            ' the configuration.
            norsavanTvanCode = Funtion.retString(oRow("TvanCode")).ToUpper
            norsavanGvanSiteID = Funtion.retString(oRow("GvanSiteID"))
            norsavanGvanTaxCode = Funtion.retString(oRow("GvanTaxCode"))
            norsavanTvanTaxCode = Funtion.retString(oRow("TvanTaxCode"))
            bossignApiLink = Funtion.retString(oRow("BaseLink"))
            bossignApiLinkPortList = Funtion.retString(oRow("BaseLinkPortList"))

        Else
            errMsg = "TVAN CONFIG Not FOUND> '" & maTDiep & "|" & merchantID & "'"
            Util.WriteLogs(False, "SignProcess", errMsg, Util.CreateLogFile(Util.LogType.ERROR), False)
            ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", errMsg)
            Exit Sub
        End If
        '===============================================

        If String.IsNullOrEmpty(bossignApiLink) Then
            errMsg = "TVAN BaseLink CONFIG Not FOUND> '" & maTDiep & "|" & merchantID & "'"
            Util.WriteLogs(False, "SignProcess", errMsg, Util.CreateLogFile(Util.LogType.ERROR), False)
            ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", errMsg)
            Exit Sub
        End If

        ' The seconds count is passed as the task ID that picks the port of the sign API link.
        Dim taskID = norsavanApplicationFunction.SecondsOfDay.ToString
        Dim linkErrMsg As String = ""

        ' The link is built from the base link, the port list and the task ID. The result is the
        ' URL that the W.VAN branch posts the signed data to.
        Dim signApiLink As String = norsavanApplicationFunction.RetnAPILink(taskID, bossignApiLink, bossignApiLinkPortList, linkErrMsg)

        Try
            ' Output files go into a per-day folder named in yyyyMMdd form under "files".
            ' CreateDirectory does nothing if the folder already exists.
            Dim fileFolder = Path.Combine(appPath, "files", Now.ToString("yyyyMMdd"))
            IO.Directory.CreateDirectory(fileFolder)
            ' A second request with the same message ID on the same day overwrites this file.
            Dim fileName = "bth-" & maTDiep & ".xml"
            Dim fileFullPath = Path.GetFullPath(Path.Combine(fileFolder, fileName))

            ' maTDiep comes from the request file. GetFullPath resolves any separators in it, so an
            ' ID like "a\b" lands in a subfolder "bth-a" and is rejected here instead of being
            ' written outside the dated folder.
            If Not String.Equals(Path.GetDirectoryName(fileFullPath), Path.GetFullPath(fileFolder), StringComparison.OrdinalIgnoreCase) Then
                errMsg = "Invalid file name: " & fileName
                Util.WriteLogs(False, "SignProcess - bth", errMsg, Util.CreateLogFile(Util.LogType.ERROR), True)
                ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", errMsg)
                Exit Sub
            End If

            ' CreateXMLFile writes the unsigned XML to fileFullPath. It returns False with errMsg
            ' set only when no header row exists for the message ID and merchant.
            If Not CreateXMLFile(appPath, maTDiep, merchantID, fileFullPath, errMsg) Then
                Util.WriteLogs(False, "SignProcess - bth", errMsg, Util.CreateLogFile(Util.LogType.ERROR), True)
                ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", errMsg)
                Exit Sub
            End If

            ' The file just written is reloaded so that the company name and tax code are read
            ' back from the generated XML.
            Dim xmlDoc As New XmlDocument()
            xmlDoc.Load(fileFullPath)

            Dim xmlNodeId = "bth-" & maTDiep.ToLower.Replace("-", "")

            'Get Info of doc
            Dim cmpnName = ""
            Dim taxcode = ""
            ' A missing TNNT or MST node makes SelectSingleNode return Nothing, and reading
            ' InnerText then throws. That exception is caught here and reported as "EXCEPTION".
            Try
                Dim cmpnNameNode = xmlDoc.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/TNNT")
                cmpnName = cmpnNameNode.InnerText

                Dim taxcodeNode = xmlDoc.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/MST")
                taxcode = taxcodeNode.InnerText
            Catch ex As Exception
                Util.WriteLogs(False, "bth/SignProcess", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
                ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", "EXCEPTION")
                Exit Sub
            End Try

            '================================================================================================
            '0. SELECT TOKEN
            Dim objSignToken As New SignTokenEx
            ' When the type prefix is not "DN", no token is selected here before SignXmlFile_Ex2
            ' is called.
            If doSignOnMerchant Then
                If Not objSignToken.SelectTokenForMerchant(valTaxcode, "", False, "") Then
                    Util.WriteLogs(False, "SelectTokenForMerchant", "Không tìm thấy token cks, mst: " & valTaxcode, Util.CreateLogFile(Util.LogType.ERROR), True)
                    ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", objSignToken.message)
                    Exit Sub
                End If
            End If
            Util.WriteLogs(True, "OK", requestID & "0.GET TOKEN DONE", Util.CreateLogFile(Util.LogType.DEBUG), True)
            '================================================================================================

            'Lay xml chua ky, dua vao token de ky---------------------------------------------------------------
            Dim signedXmlfileFullPath As String = fileFullPath.Replace(".xml", "__signed_" & Now.ToString("ddHHmmss") & ".xml")
            ' The two XPath arguments name the DSCKS/NNT node and the DLBTHop data node. The last
            ' argument is "bth-" plus the message ID, in its original casing.
            Dim isSuccess = objSignToken.SignXmlFile_Ex2(fileFullPath, signedXmlfileFullPath, Now, "//BTHDLieu/DSCKS/NNT", "//BTHDLieu/DLBTHop", "bth-" & maTDiep)
            If Not isSuccess Then
                Util.WriteLogs(True, "OK", requestID & "1.SIGN  FAIL: " & objSignToken.message, Util.CreateLogFile(Util.LogType.DEBUG), True)
                ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", "TOKEN_FAIL")
                Exit Sub
            End If
            Util.WriteLogs(True, "OK", requestID & "1.SIGN  DONE", Util.CreateLogFile(Util.LogType.DEBUG), True)

            '================================================================================================

            If Not File.Exists(signedXmlfileFullPath) Then
                Util.WriteLogs(True, "OK", requestID & "1.1.CHECK File SIGN  FAIL: " & objSignToken.message, Util.CreateLogFile(Util.LogType.DEBUG), True)
                ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", "NO_SIGNED_FILE")
                Exit Sub
            End If

            ' The whole signed document, encoded to Base64, is the payload sent to the TVAN.
            Dim xmlData = File.ReadAllText(signedXmlfileFullPath)
            Dim xmlDataBase64 = Util.EncodeBase64(xmlData)

            '===============================================
            '3. Gửi file cho TVAN
            '===============================================
            Dim TvanOrg As String = ""

            'GARNEVAN
            If norsavanTvanCode = "W.VAN" Then
                ' TvanOrg is set only in this W.VAN branch, so any other code is caught by the
                ' check after the branch.
                TvanOrg = "GARNEVAN"
                Dim taxcodeOfProvider = norsavanGvanTaxCode
                ' For example, a TVAN tax code "0123" gives "V0123".
                Dim tcnOfProvider = "V" & norsavanTvanTaxCode
                Dim pvdIDPrefix = maTDiep
                Dim orgMaTDiep As String = maTDiep
                ' A message ID that already starts with the TVAN tax code, or with "V" plus it, is
                ' kept. Otherwise a new ID is made from the tax code plus 32 upper-case hex digits
                ' of a new GUID.
                If maTDiep.StartsWith(norsavanTvanTaxCode) Or maTDiep.StartsWith("V" & norsavanTvanTaxCode) Then
                    pvdIDPrefix = maTDiep
                Else
                    pvdIDPrefix = norsavanTvanTaxCode & System.Guid.NewGuid.ToString.ToUpper.Replace("-", "")
                    ' The header and detail rows are renamed to the new ID before posting. If the
                    ' post then fails, they are renamed back to orgMaTDiep.
                    strUpdate = "Update TVAN_DLBTongHop set MaTDiep='" & pvdIDPrefix.Replace("'", "''") & "' where MaTDiep='" & maTDiep.Replace("'", "''") & "';"
                    strUpdate += "Update TVAN_DLBTongHop_Details set MaTDiep='" & pvdIDPrefix.Replace("'", "''") & "' where MaTDiep='" & maTDiep.Replace("'", "''") & "';"
                    dbInfo.ExeQuery(strUpdate, Nothing, CommandType.Text)
                    ' From here on maTDiep holds the new ID, so the IsSigned update below matches
                    ' the renamed header row.
                    maTDiep = pvdIDPrefix
                End If

                ' Every earlier path that sets errMsg exits, so errMsg is empty here and a
                ' non-empty value afterwards means this post failed.
                norsavanApplicationFunction.PostTCT_Other(maTDiep,
                                                    signApiLink,
                                                    norsavanApplicationFunction._actTVAN_postDLTongHop_HDDT,
                                                    xmlDataBase64,
                                                    pvdIDPrefix,
                                                    norsavanGvanSiteID,
                                                    taxcode, "2.0.0", 1, "400", cmpnName, taxcodeOfProvider, tcnOfProvider,
                                                    errMsg, "NNT gửi bảng tổng hợp dữ liệu hóa đơn điện tử")
                If errMsg <> "" Then
                    ' The rollback runs only when the rows were renamed. It uses parameters and
                    ' swaps the new ID back to orgMaTDiep in both tables.
                    If maTDiep <> orgMaTDiep Then dbInfo.ExeQuery("Update TVAN_DLBTongHop set MaTDiep=@o where MaTDiep=@n;Update TVAN_DLBTongHop_Details set MaTDiep=@o where MaTDiep=@n;", New List(Of SqlClient.SqlParameter) From {dbInfo.CreateSqlParam("@o", SqlDbType.NVarChar, 50, orgMaTDiep), dbInfo.CreateSqlParam("@n", SqlDbType.NVarChar, 50, maTDiep)}, CommandType.Text)
                    Util.WriteLogs(False, "SignProcessBTH", errMsg, Util.CreateLogFile(Util.LogType.ERROR), True)
                    ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", errMsg)
                    Exit Sub
                Else
                    ' The follow-up call gets both the current message ID and the provider ID,
                    ' with the same "400" code used in the post.
                    norsavanApplicationFunction.RequestToServer_IntegrateTVAN_Other(maTDiep, pvdIDPrefix, "400")
                End If
            End If

            ' Reached with TvanOrg empty for any TvanCode other than "W.VAN". The signed file
            ' stays on disk and IsSigned is not set.
            If TvanOrg = "" Then
                errMsg = "TVAN CONFIG NOT FOUND> TvanCode:" & IIf(String.IsNullOrEmpty(norsavanTvanCode), "<empty>", norsavanTvanCode)
                Util.WriteLogs(False, "SignProcess", errMsg, Util.CreateLogFile(Util.LogType.ERROR), True)
                ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", errMsg)
                Exit Sub
            End If

            'Gửi và cập nhật dữ liệu
            dbInfo.ExeQuery("update TVAN_DLBTongHop set IsSigned=1 where MaTDiep='" & maTDiep.Replace("'", "''") & "'", Nothing, CommandType.Text)

            'Gui thanh cong, bao trang thai ky cho Norsavan
            ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "SIGNED", "OK")

        Catch ex As Exception
            ' The inner exception's message is added to the log only. The reported status carries
            ' just "Exception".
            Dim msg = ex.Message
            If ex.InnerException IsNot Nothing Then
                msg &= " - " & ex.InnerException.Message
            End If
            Util.WriteLogs(False, "Exception", requestID & " | " & msg, Util.CreateLogFile(Util.LogType.ERROR), True)
            ReportSignStatus(requestID, billAPI, reportActionID, cmpnTaxcode, "ERROR", "Exception")
        End Try


    End Sub

    ''' <summary>
    ''' Posts a JSON body with processName, status and message to baseAPI plus action. Every caller
    ''' passes the company tax code as processName. Failures are only logged and nothing is
    ''' returned, so SignProcess carries on the same way whether the report arrived or not.
    ''' </summary>
    Private Sub ReportSignStatus(requestID As String, baseAPI As String, action As String, processName As String, status As String, message As String)
        '==========================================
        'Report command result
        Dim reportUsername = "sign_app"
        Dim reportPassword = "<REPORT_PASSWORD>"
        Dim reportSignature = "<REPORT_SIGNATURE>"

        Dim request As New RestRequest(action, Method.POST)
        request.AddJsonBody(New With {.processName = processName, .status = status, .message = message})

        ' The Basic-auth password is the encrypted form of 10 random characters followed by the
        ' signature, so it differs on every call.
        Dim client As New RestClient(baseAPI) With {
            .Authenticator = New Authenticators.HttpBasicAuthenticator(reportUsername, Util.EncryptNORSAVAN(Util.RandomString(10, True) & reportSignature, reportPassword))
        }

        Dim response = client.Execute(request)
        Dim apiResponse = response.Content
        ' An empty response is logged here and then still parsed below. That parse throws and is
        ' logged a second time by the Catch.
        If String.IsNullOrEmpty(apiResponse) Then
            Util.WriteLogs(False, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | API RS NULL", Util.CreateLogFile(Util.LogType.ERROR), True)
        End If

        Try
            Dim rsJson As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(apiResponse)
            ' A JSON true prints as "True", which matches True.ToString. A missing isSuccess
            ' property throws and is logged by the Catch, while a false value is not logged at
            ' all.
            If rsJson("isSuccess").ToString = True.ToString Then
                Util.WriteLogs(True, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | API OK: " & status, Util.CreateLogFile(Util.LogType.INFO), True)
            End If
        Catch ex As Exception
            Util.WriteLogs(False, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try
        '=================================
    End Sub

    ''' <summary>
    ''' Fills the summary template from a header row in table 0 and detail rows in table 1 of the
    ''' stored procedure's result, then writes it to saveToFile. It returns False only when no
    ''' header row exists. Any other error propagates to SignProcess, which calls it inside its Try
    ''' block.
    ''' </summary>
    Private Function CreateXMLFile(appPath As String, oid As String, cmpnID As String, saveToFile As String, ByRef errMsg As String) As Boolean
        Dim dbInfo As New DBHelpEx(_dbInvConnStr, 36000, True)
        ' Quotes in both IDs are doubled so they stay inside their string literals.
        Dim oSet As DataSet = dbInfo.SelectQuery("exec TVAN_DLBTongHop_GetItem '" & oid.Replace("'", "''") & "', '" & cmpnID.Replace("'", "''") & "', 1", Nothing, CommandType.Text)
        Dim oRow As DataRow
        Dim oTable As DataTable

        ' With a header row present, the second result table is taken as the detail rows.
        If oSet.Tables(0).Rows.Count = 0 Then
            errMsg = "NOT FOUND - " & oid & " - " & cmpnID
            Return False
        Else
            oRow = oSet.Tables(0).Rows(0)
            oTable = oSet.Tables(1)
        End If

        '========================================
        Dim templatePath As String = IO.Path.Combine(appPath, "NORVARIA", "Template", "sys_template_bang_tong_hop.xml")

        Dim oXml As New XmlDocument
        ' Whitespace in the template is kept in the written output.
        oXml.PreserveWhitespace = True
        oXml.Load(templatePath)

        Dim taxCode As String = oRow("TaxNumber")
        Dim cmpnName As String = oRow("MerchantName")
        Dim cmpnID2 As String = oRow("CmpnID")
        oXml.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/SBTHDLieu").InnerText = oRow("SBTHDLieu")
        oXml.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/LKDLieu").InnerText = oRow("LKDLieu")
        oXml.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/KDLieu").InnerText = oRow("KDLieu")

        ' The first-issue flag decides LDau and whether BSLThu is filled.
        Dim isFirstIssue = Funtion.retBoolean(oRow("LDau"))

        ' For example, LDau False and BSLThu 2 give LDau "0" and BSLThu "2". LDau True gives "1"
        ' and an empty BSLThu.
        oXml.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/LDau").InnerText = IIf(isFirstIssue, 1, 0)
        oXml.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/BSLThu").InnerText = IIf(isFirstIssue = False, oRow("BSLThu"), "")
        ' The header's NTBao date fills the creation date NLap, formatted as yyyy-MM-dd.
        oXml.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/NLap").InnerText = Format(oRow("NTBao"), "yyyy-MM-dd")

        oXml.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/MST").InnerText = taxCode
        oXml.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/TNNT").InnerText = cmpnName
        oXml.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/HDDIn").InnerText = IIf(Funtion.retBoolean(oRow("HDDIn")) = True, "1", "0")
        oXml.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/LHHoa").InnerText = oRow("LHHoa")

        Dim DSDLieu As XmlElement = oXml.CreateElement("DSDLieu")
        Dim NDBTHDLieu As XmlNode = oXml.SelectSingleNode("//BTHDLieu/DLBTHop/NDBTHDLieu")
        ' RemoveAll clears whatever the template held under NDBTHDLieu, children and attributes
        ' alike. A single DSDLieu list then holds one DLieu per detail row, and with no detail
        ' rows it stays empty.
        NDBTHDLieu.RemoveAll()
        NDBTHDLieu.AppendChild(DSDLieu)

        ' Child elements are appended in this fixed order for every row, so their order in the XML
        ' follows the code, not the columns.
        For Each dRow As DataRow In oTable.Rows
            Dim DLieu As XmlElement = oXml.CreateElement("DLieu")
            DSDLieu.AppendChild(DLieu)

            Dim KHMSHDon As XmlElement = oXml.CreateElement("KHMSHDon")
            KHMSHDon.InnerText = dRow("KHMSHDon")
            DLieu.AppendChild(KHMSHDon)

            Dim KHHDon As XmlElement = oXml.CreateElement("KHHDon")
            KHHDon.InnerText = dRow("KHHDon")
            DLieu.AppendChild(KHHDon)

            Dim SHDon As XmlElement = oXml.CreateElement("SHDon")
            ' Numeric columns go through Funtion.retNumeric. Text columns are assigned directly.
            SHDon.InnerText = Funtion.retNumeric(dRow("SHDon"))
            DLieu.AppendChild(SHDon)

            Dim NLap As XmlElement = oXml.CreateElement("NLap")
            NLap.InnerText = Format(dRow("NLap"), "yyyy-MM-dd")
            DLieu.AppendChild(NLap)

            Dim TNMua As XmlElement = oXml.CreateElement("TNMua")
            TNMua.InnerText = dRow("TNMua")
            DLieu.AppendChild(TNMua)

            Dim MSTNMua As XmlElement = oXml.CreateElement("MSTNMua")
            MSTNMua.InnerText = dRow("MSTNMua")
            DLieu.AppendChild(MSTNMua)

            ' MKHang and MHHDVu are written only when the detail table has these columns. That
            ' holds for all rows or for none.
            If oTable.Columns.Contains("MKHang") Then
                Dim MKHang As XmlElement = oXml.CreateElement("MKHang")
                MKHang.InnerText = dRow("MKHang")
                DLieu.AppendChild(MKHang)
            End If

            If oTable.Columns.Contains("MHHDVu") Then
                Dim MHHDVu As XmlElement = oXml.CreateElement("MHHDVu")
                MHHDVu.InnerText = dRow("MHHDVu")
                DLieu.AppendChild(MHHDVu)
            End If

            Dim THHDVu As XmlElement = oXml.CreateElement("THHDVu")
            THHDVu.InnerText = dRow("THHDVu")
            DLieu.AppendChild(THHDVu)

            Dim DVTinh As XmlElement = oXml.CreateElement("DVTinh")
            DVTinh.InnerText = dRow("DVTinh")
            DLieu.AppendChild(DVTinh)

            Dim SLuong As XmlElement = oXml.CreateElement("SLuong")
            SLuong.InnerText = Funtion.retNumeric(dRow("SLuong"))
            DLieu.AppendChild(SLuong)

            Dim TTCThue As XmlElement = oXml.CreateElement("TTCThue")
            TTCThue.InnerText = Funtion.retNumeric(dRow("TTCThue"))
            DLieu.AppendChild(TTCThue)

            Dim TSuat As XmlElement = oXml.CreateElement("TSuat")
            TSuat.InnerText = dRow("TSuat")
            DLieu.AppendChild(TSuat)

            Dim TgTThue As XmlElement = oXml.CreateElement("TgTThue")
            TgTThue.InnerText = Funtion.retNumeric(dRow("TgTThue"))
            DLieu.AppendChild(TgTThue)

            Dim TgTTToan As XmlElement = oXml.CreateElement("TgTTToan")
            TgTTToan.InnerText = Funtion.retNumeric(dRow("TgTTToan"))
            DLieu.AppendChild(TgTTToan)

            Dim TThai As XmlElement = oXml.CreateElement("TThai")
            TThai.InnerText = dRow("TThai")
            DLieu.AppendChild(TThai)

            ' The status is compared as text. Any value other than "0", such as "2", adds the six
            ' related-invoice elements.
            If dRow("TThai") <> "0" Then
                Dim LHDCLQuan As XmlElement = oXml.CreateElement("LHDCLQuan")
                LHDCLQuan.InnerText = dRow("LHDCLQuan")
                DLieu.AppendChild(LHDCLQuan)

                Dim KHMSHDCLQuan As XmlElement = oXml.CreateElement("KHMSHDCLQuan")
                KHMSHDCLQuan.InnerText = dRow("KHMSHDCLQuan")
                DLieu.AppendChild(KHMSHDCLQuan)

                Dim KHHDCLQuan As XmlElement = oXml.CreateElement("KHHDCLQuan")
                KHHDCLQuan.InnerText = dRow("KHHDCLQuan")
                DLieu.AppendChild(KHHDCLQuan)

                Dim SHDCLQuan As XmlElement = oXml.CreateElement("SHDCLQuan")
                SHDCLQuan.InnerText = dRow("SHDCLQuan")
                DLieu.AppendChild(SHDCLQuan)

                Dim LKDLDChinh As XmlElement = oXml.CreateElement("LKDLDChinh")
                LKDLDChinh.InnerText = dRow("LKDLDChinh")
                DLieu.AppendChild(LKDLDChinh)

                Dim KDLDChinh As XmlElement = oXml.CreateElement("KDLDChinh")
                KDLDChinh.InnerText = dRow("KDLDChinh")
                DLieu.AppendChild(KDLDChinh)
            End If

            ' STBao and NTBao are written together, and only when the row has a non-empty STBao.
            If Funtion.retString(dRow("STBao")) <> "" Then
                Dim STBao As XmlElement = oXml.CreateElement("STBao")
                STBao.InnerText = dRow("STBao")
                DLieu.AppendChild(STBao)

                Dim NTBao As XmlElement = oXml.CreateElement("NTBao")
                NTBao.InnerText = Format(dRow("NTBao"), "yyyy-MM-dd")
                DLieu.AppendChild(NTBao)
            End If

            ' The note element is left out when GChu is empty.
            If Funtion.retString(dRow("GChu")) <> "" Then
                Dim GChu As XmlElement = oXml.CreateElement("GChu")
                GChu.InnerText = dRow("GChu")
                DLieu.AppendChild(GChu)
            End If
        Next

        ' This overwrites any existing file at the same path.
        File.WriteAllText(saveToFile, oXml.InnerXml)
        Return True

    End Function

End Module
