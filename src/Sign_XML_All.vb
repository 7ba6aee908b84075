Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports MyInvoiceAPI
Imports Newtonsoft.Json.Linq

''' <summary>
''' Runs one signing job: it reads the pending request, fetches the items to sign, picks a working
''' token, then signs and uploads each item's XML, reporting status at each stage.
''' </summary>
Public Class Sign_XML_All
    Sub New()
    End Sub

    Public Sub Process_Sign()
        Dim objRequestFileData As New RequestFileData
        ' Nothing is reported when the request cannot be read, since the base URL and key are not
        ' known yet.
        If Not objRequestFileData.GetRequestData(RequestFileData.RequestFileType.XmlAll) Then Return
        Dim houseHoldID As String = objRequestFileData.HouseHoldID
        Dim apiReq As New W_API(objRequestFileData.BaseURL, objRequestFileData.APIUser, objRequestFileData.APIPass)
        Dim lst As New List(Of String)
        ' Item identifiers for this key. An empty or missing list is reported as NOTFOUND and ends
        ' the job.
        lst = apiReq.GetRequestSignData(objRequestFileData.KeyID)
        If lst Is Nothing OrElse lst.Count = 0 Then
            Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "NOTFOUND", "No data request found.", "")
            Return
        Else
            ' Every status report passes KeyID in two positions and an item identifier that is
            ' empty for job-level states.
            Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "PENDING", "Chuẩn bị dữ liệu ký", "")
        End If
        '2. confirm Token
        'a. check mapin token
        Dim signAPI As New SignTokenEx
        ' There are two ways to choose a token. Without the registered-certificate flag, tokens
        ' held for the signer tax code are tried; with it, only tokens the server lists as
        ' registered are tried. Either way, signAPI stays selected on the token that passed, and
        ' the signing loop below relies on that selection.
        If Not objRequestFileData.IsRequireRegistedCert Then
            ' Gives the signer the server's date and turns the isCheckTK01 check off; the
            ' registered branch sets neither.
            signAPI.SetDateNow(apiReq.GetDateNow)
            signAPI.isCheckTK01 = False

            Dim signToken = ""
            Dim tokenMessage As String = ""


            ' houseHoldID comes from the optional ninth request field and may be empty.
            Dim tokenLst = signAPI.GetAllTokenOfMerchant(objRequestFileData.SignerTaxcode, True, houseHoldID)
            Util.WriteLogs(False, "GetAllTokenOfMerchant_CP00", ">>" & objRequestFileData.SignerTaxcode & ">>count:" & tokenLst.Count, Util.CreateLogFile(Util.LogType.ERROR), False)
            For Each item In tokenLst
                Dim tokenSeri = item.SerialNumber
                If signAPI.SelectTokenBySerialNumber(tokenSeri, "") Then
                    Util.WriteLogs(False, "SelectTokenBySerialNumber_CP01", tokenSeri & ">>" & objRequestFileData.SignerTaxcode, Util.CreateLogFile(Util.LogType.ERROR), False)
                    ' A CheckSignDigital call on a fixed string decides whether the token is
                    ' usable. The first token that passes wins, and the loop exits with it still
                    ' selected.
                    If signAPI.CheckSignDigital("abc") Then
                        signToken = item.SerialNumber
                        Exit For
                    End If
                    tokenMessage = signAPI.message
                    ' A message saying the user cancelled ends the whole job with SIGN_CANCELLED
                    ' instead of trying the next token. Other failures are logged and the loop
                    ' goes on.
                    If tokenMessage.Contains("cancelled by the user") Then
                        Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "ERROR", "SIGN_CANCELLED", "")
                        Return
                    Else
                        Util.WriteLogs(False, "SelectTokenBySerialNumber_CP02", tokenSeri & ">>" & tokenMessage, Util.CreateLogFile(Util.LogType.ERROR), False)
                    End If
                Else
                    Util.WriteLogs(False, "SelectTokenBySerialNumber_CP03", tokenSeri & ">>SelectTokenBySerialNumber>>FAIL", Util.CreateLogFile(Util.LogType.ERROR), False)
                End If
            Next

            ' Reached when the list was empty or no token passed; tokenMessage holds the last
            ' failure, if there was one.
            If String.IsNullOrWhiteSpace(signToken) Then
                Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "TOKEN_NOT_VALID", "SIGN_INIT_FAIL", "")
                Util.WriteLogs(False, "CheckSignDigital", tokenMessage & ">>" & objRequestFileData.SignerTaxcode, Util.CreateLogFile(Util.LogType.ERROR), False)
                Return
            End If
        Else
            'b. check registed token
            Dim objInvoiceProcess = New InvoiceProcess(objRequestFileData.BaseURL, objRequestFileData.APIUser, objRequestFileData.APIPass)

            ' Registered tokens are fetched with the request's API user and password; an empty
            ' result is reported with the server's message.
            Dim tokenLst = objInvoiceProcess.GetRegisToken()

            If tokenLst Is Nothing OrElse tokenLst.Count = 0 Then
                Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "ERROR", objInvoiceProcess.GetMessage, "")
                Return
            End If
            Dim signToken = ""
            Dim tokenMessage As String = ""
            ' Same selection as above, keyed by the registered Seri. Failures other than
            ' cancellation are not logged here.
            For Each item In tokenLst
                If signAPI.SelectTokenBySerialNumber(item.Seri, "") Then
                    If signAPI.CheckSignDigital("abc") Then
                        signToken = item.Seri
                        Exit For
                    End If
                    tokenMessage = signAPI.message
                    If tokenMessage.Contains("cancelled by the user") Then
                        Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "ERROR", "SIGN_CANCELLED", "")
                        Return
                    End If
                End If
            Next
            If String.IsNullOrWhiteSpace(signToken) Then
                Util.WriteLogs(False, "CheckSignDigital", objInvoiceProcess.GetMessage(), Util.CreateLogFile(Util.LogType.ERROR), False)
                Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "TOKEN_NOT_VALID", "SIGN_INIT_FAIL", "")
                Return
            End If
        End If

        '-----------------------------------------
        '3. Get Information And SIGN DATA
        For Each item As String In lst
            '3.1 get XML to Sign
            Dim apiResult = apiReq.GetXMLToSign(item, objRequestFileData.ObjType)
            ' Any failing item stops the job. Items already uploaded keep their DONE report, and
            ' the rest are not attempted.
            If Not apiResult.isSuccess Then
                Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "ERROR", apiReq.GetMessage, item)
                Return
            End If
            'parsered Data
            If apiResult.exJData Is Nothing Then
                Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "ERROR", "No object", item)
                Return
            End If
            ' Newtonsoft maps the JSON object onto XMLSignRequest by property name.
            Dim xmlSC As XMLSignRequest = apiResult.exJData.ToObject(Of XMLSignRequest)()
            'check is signed
            If xmlSC.isSigned Then
                Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "ERROR", "Dữ liệu đã ký số trước đó.", item)
                Return
            End If
            ' sign data
            Dim xmlSign As New XmlDocument
            Dim signResultMessage As String = ""
            ' For econtract data, whitespace is preserved on load and the same flag goes to the
            ' signer; other types load with whitespace dropped.
            Dim isEContract As Boolean = objRequestFileData.ObjType.ToLower = "econtract"
            If isEContract Then
                xmlSign.PreserveWhitespace = True
            End If
            xmlSign.LoadXml(xmlSC.xmlContent)
            ' Only the first entries of nodeToSigns and nodeSignIDs are used, so each list needs
            ' at least one entry, and signTime must be set or Value throws.
            Dim xmlSigned = signAPI.SignXmlContent_SHA256(xmlSign, xmlSC.signTime.Value, xmlSC.nodeToStore, xmlSC.nodeToSigns(0), xmlSC.nodeSignIDs(0), True, isEContract)
            If xmlSigned Is Nothing Then
                'BackupSHA1
                signResultMessage = signAPI.message
                Util.WriteLogs(True, "Sign_XML_All/SignXmlContent_SHA256 FAIL >> Use SHA1", String.Join("|", New String() {xmlSC.nodeToStore, xmlSC.nodeToSigns(0), xmlSC.nodeSignIDs(0), signResultMessage}), Util.CreateLogFile(Util.LogType.INFO), False)
                signResultMessage = ""
                ' SHA-1 fallback with the same nodes and time. The SHA-256 message was only
                ' logged, so only this attempt's failure can be reported.
                xmlSigned = signAPI.SignXmlContent(xmlSign, xmlSC.signTime.Value, xmlSC.nodeToStore, xmlSC.nodeToSigns(0), xmlSC.nodeSignIDs(0), True, False, isEContract)
            Else
                Util.WriteLogs(True, "Sign_XML_All/SignXmlContent_SHA256 OK", "OK", Util.CreateLogFile(Util.LogType.INFO), False)
            End If
            If xmlSigned Is Nothing Then
                signResultMessage = signAPI.message
                Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "ERROR", signResultMessage, item)
                Return
            End If
            ' The signed document's InnerXml is Base64-encoded and uploaded together with the
            ' serial of the token selected earlier.
            Dim xmlStr = xmlSigned.InnerXml
            Dim base64Str = Util.EncodeBase64(xmlStr)

            apiResult = apiReq.SetXMLAll(item, objRequestFileData.ObjType, base64Str, signAPI.GetSerialNumber())
            If apiResult.isSuccess Then
                Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "DONE", "Ký số dữ liệu thành công", item)
            Else
                Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "ERROR", apiResult.dataStr, item)
                Return
            End If
        Next
        ' The final job-level DONE, with an empty item identifier, is sent only when every item
        ' was signed and uploaded.
        Util.ReportSignStatus(objRequestFileData.KeyID, objRequestFileData.BaseURL, objRequestFileData.ChangeStatusAction, objRequestFileData.KeyID, "DONE", "Ký số dữ liệu thành công", "")
    End Sub



End Class
