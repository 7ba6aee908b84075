' Handles one queued request to build, sign and submit a 04/SS notice of invoices with errors. It
' takes the first TB04_TBSS_*.log from DATA, keeps a .done copy, decrypts it into nine fields,
' sets the connection strings, reports RECEIVE to the caller's status API and deletes the request.
' It then reads the merchant's TVAN settings, has CreateXMLFile write the notice XML and signs it
' with a token. For TvanCode W.VAN it posts the signed file, marks the notice signed and reports
' SIGNED. Later failures are logged and reported as ERROR through ReportSignStatus, except a
' malformed field 2. CreateXMLFile reads _dbInvConnStr, so SignProcess must set it first.
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml

Module Sign_TB04_TBSS

    ''' <summary>
    ''' Untrimmed invoice-database connection string. SignProcess sets it and CreateXMLFile opens
    ''' its own helper with it.
    ''' </summary>
    Private _dbInvConnStr As String = ""

    Private _dbTVANConnStr As String = ""
    Public Sub SignProcess()
        Dim _keyAppName As String = ""
        Dim _dataDir As String
        Dim _inputDir As String
        Dim _prefix As String = "TB04_TBSS_"

        Dim appPath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        _dataDir = appPath & "\DATA"
        DirExistsFolder(_dataDir)
        _inputDir = _dataDir

        Dim fileList As String() = System.IO.Directory.GetFiles(_inputDir, _prefix & "*.log")
        ' Only the first matching file is processed per call.
        If fileList.Length = 0 Then Return

        Dim eFile As String = fileList(0)
        WriteLogs(True, "LoadDataFile START", eFile, CreateLogFile(LogType.INFO), True)
        ' The copy is made before decryption and overwrites any earlier .done copy. It therefore
        ' keeps the raw encrypted request after the .log is deleted.
        System.IO.File.Copy(eFile, eFile.Replace(".log", ".done"), True)

        Dim rData As String = ""
        Dim oriText As String = ""
        '**********************************************************************
        Try
            oriText = File.ReadAllText(eFile)
            rData = DecryptNORSAVAN(oriText, _keyAppName)
        Catch ex As Exception
            ' At this point the status API address is not yet known, so a read or decryption
            ' failure is only logged and the file is deleted.
            WriteLogs(False, "LoadDataFile", ex.Message, CreateLogFile(LogType.ERROR), True)
            File.Delete(eFile)
            Exit Sub
        End Try

        ' Field layout: 0 marker, 1 adjust type, 2 "kind:taxcode", 3 process name, 4 maTDiep, 5
        ' status base URL, 6 status action, 7 database details, 8 merchantID.
        Dim arrData As String() = rData.Split(";")

        Try
            ' Fewer than nine fields rejects the request. The marker is compared upper-cased, so
            ' any letter case of TB04_TBSS passes.
            If arrData.Length < 9 Then
                WriteLogs(False, "LoadDataFile", "Missing partition data (only " & arrData.Length & " / 9 fields", CreateLogFile(LogType.ERROR), True)
                File.Delete(eFile)
                Exit Sub
            Else
                Dim funcName = arrData(0)
                If funcName.ToUpper <> "TB04_TBSS" Then
                    File.Delete(eFile)
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            WriteLogs(False, "File.Delete", "Lỗi xóa file: " & eFile, CreateLogFile(LogType.ERROR), True)
        End Try

        Dim adjTypeText = arrData(1)
        Dim objTaxcodeInfo = arrData(2).Split(":")
        Dim reportProcessName = arrData(3)
        Dim maTDiep = arrData(4)
        Dim reportBaseAPI = arrData(5)
        Dim reportAction = arrData(6)
        Dim arrAuthInfo = arrData(7).Split(New String() {"(-_-)!"}, StringSplitOptions.None)
        Dim merchantID = arrData(8)
        ' The id is maTDiep, an underscore and 10 random characters. It is used only in logs and
        ' status reports.
        Dim requestID As String = maTDiep & "_" & RandomString(10, True)

        ' For example, field 1 "21" gives type "2" and sets autoSignalFI. A single-character field
        ' leaves autoSignalFI False.
        Dim TBao04_type = Left(adjTypeText, 1)
        Dim autoSignalFI As Boolean = False
        If adjTypeText.Length > 1 Then
            If adjTypeText.Substring(1, 1) = "1" Then autoSignalFI = True
        End If

        ' Field 7 must split into at least three parts, else the request is deleted. Index 1
        ' fills User Id and index 2 fills Password.
        If arrAuthInfo.Length < 3 Then
            WriteLogs(False, "LoadDataFile", "Missing server, user or password", CreateLogFile(LogType.ERROR), True)
            File.Delete(eFile)
            Exit Sub
        End If
        Dim srvDataSource = arrAuthInfo(0)
        Dim srvUsername = arrAuthInfo(1)
        Dim srvPassword = arrAuthInfo(2)
        Dim dbConnStr = "Data Source=" & srvDataSource & ";Initial Catalog=NorsavanNORVARIA; User Id=" & srvUsername & "; Password=" & srvPassword & ";"
        ' This copy is not trimmed, unlike strCn_NORVARIA and strCn_PVAT below.
        _dbInvConnStr = dbConnStr

        ' Unlike dbConnStr, these strings use trimmed values. They replace module-external state
        ' that other code reads.
        strCn_NORVARIA = "Data Source=" & srvDataSource.Trim & ";Initial Catalog=NorsavanNORVARIA; User Id= " & srvUsername.Trim & "; Password=" & srvPassword.Trim & ";"
        strCn_PVAT = "Data Source=" & srvDataSource.Trim & ";Initial Catalog=NorsavanControlNORVARIA; User Id= " & srvUsername.Trim & "; Password=" & srvPassword.Trim & ";"

        'chỉ báo đã nhận!! chưa sinh file
        ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "RECEIVE", "OK")

        Dim ADJ_useTokenCMPN As Boolean = True
        Dim _useTaxCode As String = ""
        ' "DN:taxcode" selects the company's token for that tax code. Any other prefix skips token
        ' selection. Without a colon the request is abandoned after RECEIVE was reported.
        If objTaxcodeInfo.Length > 1 Then
            _useTaxCode = objTaxcodeInfo(1)
            ADJ_useTokenCMPN = IIf(objTaxcodeInfo(0) = "DN", True, False)
        Else
            WriteLogs(False, "File.Delete", "objTaxcodeInfo invalid format: " & arrData(2), CreateLogFile(LogType.ERROR), True)
            System.IO.File.Delete(eFile)
            Exit Sub
        End If

        ''Delete file!
        System.IO.File.Delete(eFile)
        ' The request file is already deleted, so from here failures are reported to the status
        ' API but never retried from disk.
        WriteLogs(False, "getFile", requestID & " | Thực thi request start ", CreateLogFile(LogType.DEBUG), True)

        '***************

        Dim strEx As String = ""
        Dim sqlHelper = New DBHelpEx(_dbInvConnStr, 36000, True)

        Dim TvanSiteId As String = ""
        Dim gCompanyTaxCode As String = ""
        Dim TvanCode As String = ""
        Dim tvanCompanyTaxCode As String = ""
        Dim baseLink As String = ""
        Dim baseLinkPortList As String = ""

        '***************
        Dim dsData As DataSet = sqlHelper.SelectQuery("EXEC norsavanConfigure.dbo.norsavanGetCompanyInfo '" & merchantID.Replace("'", "''") & "'", Nothing, CommandType.Text)
        ' Only the first row of the first table is read; without one the config is not found.
        If dsData IsNot Nothing AndAlso dsData.Tables.Count <> 0 AndAlso dsData.Tables(0).Rows.Count <> 0 Then
            With dsData.Tables(0).Rows(0)
                ' The stored code is upper-cased, so the W.VAN test below ignores the case used in
                ' the database.
                TvanCode = Funtion.retString(.Item("TvanCode")).ToUpper
                TvanSiteId = Funtion.retString(.Item("GvanSiteID"))
                gCompanyTaxCode = Funtion.retString(.Item("GvanTaxCode"))
                tvanCompanyTaxCode = Funtion.retString(.Item("TvanTaxCode"))
                baseLink = Funtion.retString(.Item("BaseLink"))
                baseLinkPortList = Funtion.retString(.Item("BaseLinkPortList"))
            End With
        Else 'check config
            strEx = "TVAN CONFIG Not FOUND> '" & maTDiep & "|" & merchantID & "'"
            WriteLogs(False, "SignProcess", strEx, CreateLogFile(LogType.ERROR), False)
            ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "ERROR", strEx)
            Exit Sub
        End If

        'check config
        If String.IsNullOrEmpty(baseLink) Then
            strEx = "TVAN BaseLink CONFIG Not FOUND> '" & maTDiep & "|" & merchantID & "'"
            WriteLogs(False, "SignProcess", strEx, CreateLogFile(LogType.ERROR), False)
            ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "ERROR", strEx)
            Exit Sub
        End If

        Dim ts = norsavanApplicationFunction.SecondsOfDay()
        ' The request link comes from the current second of the day together with the base link
        ' and port list. Only the W.VAN post uses it.
        Dim reqLink = norsavanApplicationFunction.RetnAPILink(ts.ToString, baseLink, baseLinkPortList, "")
        Try
            Dim fYyyyMMdd As String = Date.Now.ToString("yyyyMMdd")
            ' The notice is written under files\yyyyMMdd as tb04-maTDiep.xml, so a rerun on the
            ' same day overwrites it.
            Dim pathByDate As String = Path.Combine(appPath, "files", fYyyyMMdd)
            Directory.CreateDirectory(pathByDate)
            Dim xnName As String = "tb04-" & maTDiep & ".xml"
            Dim flName As String = Path.Combine(pathByDate, xnName)
            ' The request's maTDiep is passed as the oid parameter and merchantID as the cmpnID
            ' parameter.
            If Not CreateXMLFile(appPath, maTDiep, merchantID, flName, strEx) Then
                WriteLogs(False, "SignProcess - tb04", strEx, CreateLogFile(LogType.ERROR), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "ERROR", strEx)
                Exit Sub
            End If

            'THỰC HIỆN KÝ VÀ GỬI
            Dim xmlDoc As New XmlDocument
            ' Reloads the file just written to read back the taxpayer name and tax code that
            ' CreateXMLFile filled from MerchantName and TaxNumber.
            xmlDoc.Load(flName)

            ' Example: maTDiep "Ab-12-C" gives "tb-ab12c".
            Dim _tcode = "tb-" & maTDiep.ToLower.Replace("-", "")
            Dim _crTin = ""
            Dim _crName = ""

            Try
                ' A missing node leaves the variable Nothing, so reading InnerText throws. The
                ' catch then reports EXCEPTION.
                Dim nodeTNNT As XmlNode = xmlDoc.SelectSingleNode("//TBao/DLTBao/TNNT")
                _crName = nodeTNNT.InnerText
                Dim nodeMST As XmlNode = xmlDoc.SelectSingleNode("//TBao/DLTBao/MST")
                _crTin = nodeMST.InnerText
            Catch ex As Exception
                WriteLogs(False, "TB04/SignProcess", ex.Message, CreateLogFile(LogType.ERROR), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "ERROR", "EXCEPTION")
                Exit Sub
            End Try
            Dim objSignToken As New SignTokenEx
            ' When field 2's prefix is not "DN", no token selection call is made before signing.
            If ADJ_useTokenCMPN = True Then
                'Lấy token của cmpn
                If objSignToken.SelectTokenForMerchant(_useTaxCode, "", False, "") = False Then
                    WriteLogs(False, "SelectTokenForMerchant", "Không tìm thấy token cks, mst: " & _useTaxCode, CreateLogFile(LogType.ERROR), True)
                    ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "ERROR", objSignToken.message)
                    Exit Sub
                End If
            End If

            WriteLogs(True, "OK", requestID & "0.GET TOKEN DONE", CreateLogFile(LogType.DEBUG), True)
            ' Example: tb04-X.xml becomes tb04-X__signed_ followed by day, hour, minute and
            ' second, then .xml. The original unsigned file stays in place.
            Dim xmlFileSigned As String = flName.Replace(".xml", "__signed_" & Date.Now.ToString("ddHHmmss") & ".xml")
            ' The signature goes under the empty DSCKS/NNT node and covers DLTBao, the two nodes
            ' CreateXMLFile creates. "tbss-" plus maTDiep is passed as the last argument.
            Dim boolIsSigned As Boolean = objSignToken.SignXmlFile_Ex2(flName, xmlFileSigned, Date.Now, "//TBao/DSCKS/NNT", "//TBao/DLTBao", "tbss-" & maTDiep)
            If boolIsSigned = False Then
                WriteLogs(True, "OK", requestID & "1.SIGN  FAIL: " & objSignToken.message, CreateLogFile(LogType.DEBUG), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "ERROR", "TOKEN_FAIL")
                Exit Sub
            End If

            WriteLogs(True, "OK", requestID & "1.SIGN  DONE", CreateLogFile(LogType.DEBUG), True)
            ' Even when signing returns True, the output file must exist before it is read and
            ' posted.
            If Not System.IO.File.Exists(xmlFileSigned) Then
                WriteLogs(True, "OK", requestID & "1.1.CHECK File SIGN  FAIL: " & objSignToken.message, CreateLogFile(LogType.DEBUG), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "ERROR", "NO_SIGNED_FILE")
                Exit Sub
            End If

            Dim signedOutput As String = System.IO.File.ReadAllText(xmlFileSigned)
            Dim encodeSignedBase64 = EncodeBase64(signedOutput)

            ' This stays empty unless the W.VAN branch runs, which makes every other TvanCode end
            ' in the config-not-found error below.
            Dim tvanVersion As String = ""
            'call api
            If TvanCode = "W.VAN" Then
                tvanVersion = "GARNEVAN"
                Dim _cmpnTaxCode = gCompanyTaxCode
                ' The site id is "V" followed by the TVAN provider's tax code. For example, "0101"
                ' gives "V0101".
                Dim _siteId = "V" & tvanCompanyTaxCode
                Dim _tranID = maTDiep
                Dim orgMaTDiep As String = maTDiep
                ' The message id must start with the provider's tax code, with or without "V".
                ' Otherwise a new id is made from that tax code plus 32 upper-case GUID hex digits
                ' and written to both notice tables before posting (renamed back if the post
                ' fails). maTDiep then takes the new id so the IsSigned update below matches.
                If maTDiep.StartsWith(tvanCompanyTaxCode) Or maTDiep.StartsWith("V" & tvanCompanyTaxCode) Then
                    _tranID = maTDiep
                Else
                    _tranID = tvanCompanyTaxCode & Guid.NewGuid.ToString.ToUpper.Replace("-", "")
                    ' Example: with provider tax code "0101" and maTDiep "ABC", the new id is
                    ' "0101" followed by 32 hex digits. Both tables are renamed in one batch
                    ' before the post.
                    Dim sqlUpdateTranID = "Update TVAN_TBHDSaiSot set MaTDiep='" & _tranID.Replace("'", "''") & "' where MaTDiep='" & maTDiep.Replace("'", "''") & "';"
                    sqlUpdateTranID &= "Update TVAN_TBHDSaiSot_Details set MaTDiep='" & _tranID.Replace("'", "''") & "' where MaTDiep='" & maTDiep.Replace("'", "''") & "';"
                    sqlHelper.ExeQuery(sqlUpdateTranID, Nothing, CommandType.Text)
                    maTDiep = _tranID
                End If

                ' The post reports failure by leaving text in strEx. The id appears twice, once as
                ' maTDiep and once as _tranID, and both are the same value after any renaming
                ' above.
                norsavanApplicationFunction.PostTCT_Other(maTDiep, reqLink, norsavanApplicationFunction._actTVAN_postKBHoaDon_SaiSot, encodeSignedBase64, _tranID, TvanSiteId, _crTin, "2.0.0",
                              1, "300", _crName, _cmpnTaxCode, _siteId, strEx, "NNT gửi thông báo sai sót")

                If strEx <> "" Then
                    ' The rename is undone only when one happened, so the stored notice keeps its
                    ' original id for a later attempt.
                    If maTDiep <> orgMaTDiep Then sqlHelper.ExeQuery("Update TVAN_TBHDSaiSot set MaTDiep=@o where MaTDiep=@n;Update TVAN_TBHDSaiSot_Details set MaTDiep=@o where MaTDiep=@n;", New List(Of SqlClient.SqlParameter) From {sqlHelper.CreateSqlParam("@o", SqlDbType.NVarChar, 50, orgMaTDiep), sqlHelper.CreateSqlParam("@n", SqlDbType.NVarChar, 50, maTDiep)}, CommandType.Text)
                    WriteLogs(False, "SignProcess", strEx, CreateLogFile(LogType.ERROR), True)
                    ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "ERROR", strEx)
                    Exit Sub
                End If

                ' Runs only after a post that left strEx empty, using the possibly renamed id.
                norsavanApplicationFunction.RequestToServer_IntegrateTVAN_Other(maTDiep, _tranID, "300")
            End If
            If tvanVersion = "" Then
                strEx = "TVAN CONFIG NOT FOUND> TvanCode:" & IIf(String.IsNullOrEmpty(TvanCode), "<empty>", TvanCode)
                WriteLogs(False, "SignProcess", strEx, CreateLogFile(LogType.ERROR), True)
                ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "ERROR", strEx)
                Exit Sub
            End If

            ' Only the header table gets IsSigned. maTDiep here may be the new id written above,
            ' which is why the rename updated maTDiep.
            sqlHelper.ExeQuery("update TVAN_TBHDSaiSot set IsSigned=1 where MaTDiep='" & maTDiep.Replace("'", "''") & "'", Nothing, CommandType.Text)
            ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "SIGNED", "OK")

        Catch ex As Exception
            ' Only one level of inner exception is added to the log line, and the status API
            ' receives just "Exception".
            Dim strInnerEx = ex.Message
            If ex.InnerException IsNot Nothing Then
                strInnerEx &= " - " & ex.InnerException.Message
            End If
            WriteLogs(False, "Exception", requestID & " | " & strInnerEx, CreateLogFile(LogType.ERROR), True)
            ReportSignStatus(requestID, reportBaseAPI, reportAction, reportProcessName, "ERROR", "Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Posts a JSON body made from an anonymous object with processName, status and message to
    ''' baseAPI plus action, using basic authentication. The password is EncryptNORSAVAN of ten
    ''' random characters followed by the key, so it differs on every call.
    ''' </summary>
    Private Sub ReportSignStatus(requestID As String, baseAPI As String, action As String, processName As String, status As String, message As String)
        Dim apiUsername = "sign_app"
        Dim apiPassword = "<API_PASSWORD>"
        Dim apikey = "<API_KEY>"

        Dim request = New RestSharp.RestRequest(action, RestSharp.Method.POST)
        Dim sendData = New With {processName,
            status,
            .message = message}
        request.AddJsonBody(sendData)

        Dim client = New RestSharp.RestClient(baseAPI)
        client.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(apiUsername, EncryptNORSAVAN(RandomString(10, True) & apikey, apiPassword))
        Dim response As RestSharp.IRestResponse = client.Execute(request)
        Dim reContent = response.Content
        ' An empty reply is logged, but parsing still runs. Parsing an empty reply throws, and the
        ' catch below logs it a second time.
        If String.IsNullOrEmpty(reContent) Then
            WriteLogs(False, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | API RS NULL", CreateLogFile(LogType.ERROR), True)
        End If

        Try
            Dim jsObj = Newtonsoft.Json.Linq.JObject.Parse(reContent)
            ' The token's text is compared with "True". A reply with isSuccess false is not
            ' logged, and a missing isSuccess throws into the catch.
            If jsObj("isSuccess").ToString = True.ToString Then
                WriteLogs(True, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | API OK: " & status, CreateLogFile(LogType.INFO), True)
            End If
        Catch ex As Exception
            WriteLogs(False, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | " & ex.Message, CreateLogFile(LogType.ERROR), True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the notice header from the first row of result table 0 and its invoice lines from
    ''' table 1. It builds TBao with DLTBao, which holds the header fields and the DSHDon list, and
    ''' an empty DSCKS/NNT for the signature. It returns False with errMsg set when no header row
    ''' exists.
    ''' </summary>
    Private Function CreateXMLFile(appPath As String, oid As String, cmpnID As String, saveToFile As String, ByRef errMsg As String) As Boolean
        Dim sqlHelper = New DBHelpEx(_dbInvConnStr, 36000, True)
        Dim ds = sqlHelper.SelectQuery("exec TVAN_TBHDSaiSot_GetItem '" & oid.Replace("'", "''") & "', '" & cmpnID.Replace("'", "''") & "', 1", Nothing, CommandType.Text)
        If ds.Tables(0).Rows.Count = 0 Then
            errMsg = "NOT FOUND - " & oid & " - " & cmpnID
            Return False
        End If
        Dim row = ds.Tables(0).Rows(0)
        Dim objQrItems = ds.Tables(1)

        Dim xmlDoc As New XmlDocument
        ' Whitespace is preserved so that the saved text stays as built and matches what is loaded
        ' again for signing.
        xmlDoc.PreserveWhitespace = True


        Dim xmlDeclaration As XmlDeclaration = xmlDoc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        xmlDoc.AppendChild(xmlDeclaration)

        Dim xmlTBao As XmlNode = xmlDoc.CreateElement("TBao")
        xmlDoc.AppendChild(xmlTBao)

        Dim xmlDLTBao As XmlNode = xmlDoc.CreateElement("DLTBao")
        xmlTBao.AppendChild(xmlDLTBao)

        'DLTBao
        xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "PBan", "2.0.0"))
        xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "MSo", "04/SS-HĐĐT"))
        xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "Ten", "Thông báo hóa đơn điện tử có sai sót"))
        xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "Loai", Funtion.retString(row.Item("LoaiTB"))))
        ' Only notice type "2" adds So and NTBCCQT. Any other LoaiTB value omits both elements.
        If Funtion.retString(row.Item("LoaiTB")) = "2" Then
            xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "So", Funtion.retString(row.Item("So"))))
            xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "NTBCCQT", Format(row.Item("NTBCCQT"), "yyyy-MM-dd")))
        End If

        xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "MCQT", Funtion.retString(row.Item("MaCQT"))))
        xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "TCQT", Funtion.retString(row.Item("TenCQT"))))

        xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "TNNT", Funtion.retString(row.Item("MerchantName"))))
        xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "MST", Funtion.retString(row.Item("TaxNumber"))))
        xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "DDanh", Funtion.retString(row.Item("DDanh"))))
        xmlDLTBao.AppendChild(createXMLNode(xmlDoc, "NTBao", Format(row.Item("NTBao"), "yyyy-MM-dd")))

        Dim xmlDSHDon As XmlNode = xmlDoc.CreateElement("DSHDon")
        xmlDLTBao.AppendChild(xmlDSHDon)

        'DSCKS/NNT

        Dim xmlDSCKS As XmlNode = xmlDoc.CreateElement("DSCKS")
        ' DSCKS is appended after DLTBao as its sibling under TBao. Its NNT child is left empty
        ' for SignXmlFile_Ex2 to fill.
        xmlTBao.AppendChild(xmlDSCKS)
        Dim xmlNNT As XmlNode = xmlDoc.CreateElement("NNT")
        xmlDSCKS.AppendChild(xmlNNT)

        Dim xmlIndex As Integer = 0
        For Each itemRs As DataRow In objQrItems.Rows
            Dim xmlHDon As XmlNode = xmlDoc.CreateElement("HDon")
            xmlDSHDon.AppendChild(xmlHDon)
            xmlIndex += 1
            xmlHDon.AppendChild(createXMLNode(xmlDoc, "STT", xmlIndex))
            xmlHDon.AppendChild(createXMLNode(xmlDoc, "MCQTCap", Funtion.retString(itemRs.Item("MCQTCap"))))
            xmlHDon.AppendChild(createXMLNode(xmlDoc, "KHMSHDon", Funtion.retString(itemRs.Item("KHMSHDon"))))
            xmlHDon.AppendChild(createXMLNode(xmlDoc, "KHHDon", Funtion.retString(itemRs.Item("KHHDon"))))
            xmlHDon.AppendChild(createXMLNode(xmlDoc, "SHDon", Funtion.retString(itemRs.Item("SHDon"))))
            xmlHDon.AppendChild(createXMLNode(xmlDoc, "Ngay", Format(itemRs.Item("NgayHD"), "yyyy-MM-dd")))
            xmlHDon.AppendChild(createXMLNode(xmlDoc, "LADHDDT", Funtion.retString(itemRs.Item("LADHDDT"))))
            xmlHDon.AppendChild(createXMLNode(xmlDoc, "TCTBao", Funtion.retString(itemRs.Item("TCTBao"))))
            xmlHDon.AppendChild(createXMLNode(xmlDoc, "LDo", itemRs.Item("LDo")))
        Next

        ' InnerXml is written without indentation. File.WriteAllText uses UTF-8 without a byte
        ' order mark, which agrees with the declared encoding.
        IO.File.WriteAllText(saveToFile, xmlDoc.InnerXml)

        Return True
    End Function

End Module
