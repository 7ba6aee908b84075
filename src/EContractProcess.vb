' Fetches an electronic contract's XML from the server, has one party sign it with a SignTokenEx,
' and posts the signed XML back. GetXML_ToSign calls /api/ectr/get_xml, base64-decodes the
' returned content and reports whether the requested party has already signed. SignNPostXML signs
' the XmlDocument in place and sends it, base64-encoded, to /api/ectr/set_xml. Both methods put
' failure details in the inherited _errorMessage or the W_API_Result they return. Signing picks
' one of two XML layouts by looking for an HDong/DLHDong/TTChung node. If the token reports that
' its signing key is not loaded, the user picks a token and signing is retried once with it.
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp.Authenticators

Public Class EContractProcess
    Inherits W_API
    ''' <summary>
    ''' Read only by SignNPostXML. When True, the sign date comes from the contract's own date
    ''' nodes. When False, today's date from GetDateNow is used in both layouts.
    ''' </summary>
    Public useCtrDateAsSignDate As Boolean = True
    ''' <summary>
    ''' Both constructors only pass their arguments to W_API; the _restClient used by every request
    ''' here comes from that base.
    ''' </summary>
    Public Sub New(pBaseURL As String, _
                   pAPIUser As String, _
                   pAPIPass As String)
        MyBase.New(pBaseURL, pAPIUser, pAPIPass)
    End Sub

    Public Sub New(pBaseURL As String, _
                   basicAuthen As HttpBasicAuthenticator)
        MyBase.New(pBaseURL, basicAuthen)
    End Sub

    'GET XML TO SIGN
    'GET XML TO SIGN
    'GET XML TO SIGN
    Public Function GetXML_ToSign(ByVal keyID As String, ByVal taxcode As String, ByVal party As String) As W_API_Result
        ' _action is the inherited resource path. SignNPostXML overwrites it with its own path, so
        ' it is set again at the start of each request.
        _action = "/api/ectr/get_xml"

        Dim xmlHDon = ""
        ' Stays False unless a successful response carries the flag, and False is reported as "0"
        ' in the result.
        Dim isPartySigned As Boolean = False
        Dim ext As New JObject
        '-----------------------------
        Try
            ' Lowercasing lets "A" and "a" both match the party check below, and the server always
            ' receives the lowercase form. A Nothing party throws here and ends in the Exception
            ' result.
            party = party.ToLower
            Dim request = New RestSharp.RestRequest With {
                .Method = RestSharp.Method.POST,
                .Resource = _action,
                .RequestFormat = RestSharp.DataFormat.Json
            }

            ' The server expects keyID under the name "sectionid" here, while set_xml later
            ' receives it as "keyID".
            Dim body = New JObject From {
                New JProperty("sectionid", keyID),
                New JProperty("party", party),
                New JProperty("taxcode", taxcode)
            }

            Dim bodyStr = body.ToString()
            request.AddParameter("application/json; charset=utf-8", bodyStr, RestSharp.ParameterType.RequestBody)
            Dim response = _restClient.Execute(request)
            ' retString turns the response content into a string. Whitespace-only content counts
            ' as no response and returns a failure with an empty code.
            Dim rsString = Funtion.retString(response.Content)
            Util.WriteLogs(True, "EContractProcess/GetXML_ToSign", "RS:" & rsString, Util.CreateLogFile(Util.LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rsString) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "")
            End If

            ' Only a JSON object fits here. A JSON array fails the cast and non-JSON text fails to
            ' parse, and both go to the catch block.
            Dim joRS As JObject = JsonConvert.DeserializeObject(rsString)
            ' Both keys are required even for a failure response. Without them the result is
            ' "Invalid RS" with code "Exception", and _errorMessage keeps its old value.
            If (Not joRS.ContainsKey("isSuccess") Or Not joRS.ContainsKey("data")) Then
                Return New W_API_Result(False, "Invalid RS", "Exception")
            End If

            ' Runs before isSuccess is checked, so failed responses are also passed to
            ' ExtractExtendData.
            ExtractExtendData(joRS)

            Dim isSuccess As Boolean = Funtion.retBoolean(joRS.GetValue("isSuccess"))

            If isSuccess Then
                Dim joData As JObject = joRS.GetValue("data")
                Dim xmlContentBase64 As String = Funtion.retString(joData.GetValue("xmlContentBase64"))

                ' Any party other than "a", for example "b" or "x", reads party_b_signed.
                If party = "a" Then
                    isPartySigned = Funtion.retBoolean(joData.GetValue("party_a_signed"))
                Else
                    isPartySigned = Funtion.retBoolean(joData.GetValue("party_b_signed"))
                End If

                ' invDate from data is copied into ext unchanged and returned as the result's
                ' extra object.
                xmlHDon = Util.DecodeBase64(xmlContentBase64)
                ext = New JObject From {
                    New JProperty("invDate", joData.GetValue("invDate"))
                }

            Else
                ' On a failure response, the server's errorMessage is stored in _errorMessage and
                ' also returned, with code "ERROR".
                _errorMessage = Funtion.retString(joRS.GetValue("errorMessage"))
                Return New W_API_Result(False, _errorMessage, "ERROR")
            End If

        Catch ex As Exception
            _errorMessage = Util.GetExMsg(ex)
            Return New W_API_Result(False, _errorMessage, "Exception")
        End Try
        ' On success the decoded XML is the message, and the third argument encodes the party
        ' flag. For example, party "B" with party_b_signed true gives "1".
        Return New W_API_Result(True, xmlHDon, IIf(isPartySigned, "1", "0"), _dateNow, ext)
    End Function

    'SIGN AND POST BACK TO SERVER.
    'SIGN AND POST BACK TO SERVER.
    'SIGN AND POST BACK TO SERVER.
    Public Function SignNPostXML(ByVal signerTaxcode As String, ByVal keyID As String, _
                                 ByVal xmlDoc As XmlDocument, _
                                 ByVal invDate As String, _
                                 ByVal signerToken As SignTokenEx, _
                                 Optional party As String = "a") As W_API_Result
        ' Cleared so that an error text from an earlier call on this instance is not left behind
        ' after a successful run.
        _errorMessage = ""
        ' The old layout always signs with this profile, whatever party is passed. Only the new
        ' layout uses party.
        Dim signProfile = "buyer"
        Dim subject_to_sign = ""
        ' A TTChung node under HDong/DLHDong selects the new layout. Otherwise the old
        ' invoice/invoiceData nodes are read. This line is outside any Try, so a Nothing xmlDoc
        ' throws to the caller.
        Dim isNewStype = xmlDoc.SelectSingleNode("//HDong/DLHDong/TTChung") IsNot Nothing
        If Not isNewStype Then
            Util.WriteLogs(True, "SignXml_ECtr", "OLD TYPE", Util.CreateLogFile(Util.LogType.INFO), False)
            Try
                ' Replaces the caller's invDate with yyyy/MM/dd from the contract, padding month
                ' and day to two digits, so month "3" becomes "03". If any node is missing, the
                ' exception is logged and the caller's invDate is kept, or today's date when
                ' useCtrDateAsSignDate is False.
                Dim dayOfInvoice = xmlDoc.SelectSingleNode("//invoice/invoiceData/ODateDay").InnerText
                Dim monthOfInvoice = xmlDoc.SelectSingleNode("//invoice/invoiceData/ODateM").InnerText
                Dim yearOfInvoice = xmlDoc.SelectSingleNode("//invoice/invoiceData/ODateY").InnerText
                invDate = yearOfInvoice & "/" & Util.AddZero(monthOfInvoice, 2, True) & "/" & Util.AddZero(dayOfInvoice, 2, True)
                If Not useCtrDateAsSignDate Then
                    invDate = GetDateNow.ToString("yyyy/MM/dd")
                End If
            Catch ex As Exception
                Util.WriteLogs(True, "SignXml_ECtr", "Exception:" + ex.Message & ">>Get /ODateDay", Util.CreateLogFile(Util.LogType.INFO), False)
                If Not useCtrDateAsSignDate Then invDate = GetDateNow.ToString("yyyy/MM/dd")
            End Try
            'SIGN WITH OLD FORMAT
            Try
                ' Only an error message containing "SIGNING KEY IS NOT LOADED" starts the
                ' token-choice fallback. The text is compared in upper case, so letter case in the
                ' message does not matter. Any other signing error returns at once with code
                ' "Exception".
                signerToken.SignXmlFile(xmlDoc, signProfile, True, Util.ymdTodmy(invDate))
            Catch ex As Exception
                'FOR CASE USER HAS 2 OR MORE TOKEN - IT PREFER TO SELECT THE "EXACT" ONE.
                'FOR CASE USER HAS 2 OR MORE TOKEN - IT PREFER TO SELECT THE "EXACT" ONE.
                'FOR CASE USER HAS 2 OR MORE TOKEN - IT PREFER TO SELECT THE "EXACT" ONE.
                If ex.Message.ToUpper.Contains("SIGNING KEY IS NOT LOADED") Then
                    ' The shared Funtion.selectedTokenSerialNumber is cleared before the modal
                    ' dialog, which receives signerTaxcode through _onlyTaxcode. An empty value
                    ' after the dialog closes therefore means nothing was picked this time.
                    Util.WriteLogs(True, "SignXml_ECtr", "CHECKPOINT 1 Exception:" & ex.Message & ">>Custom Choise>>", Util.CreateLogFile(Util.LogType.INFO), False)
                    'SHOW DIALOG TO USER SELECT THE TOKEN
                    Funtion.selectedTokenSerialNumber = ""
                    Dim formSelect As Norvaria_TokenSelect = New Norvaria_TokenSelect
                    formSelect._onlyTaxcode = signerTaxcode
                    formSelect.ShowDialog()
                    formSelect.Dispose()
                    formSelect = Nothing
                    ' If nothing was picked, the user gets a warning and the result has code
                    ' NO_SELECT_TOKEN.
                    If Funtion.selectedTokenSerialNumber = "" Then
                        Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn chữ ký số để ký", "")
                        _errorMessage = "Bạn chưa chọn chữ ký số để ký"
                        Return New W_API_Result(False, _errorMessage, "NO_SELECT_TOKEN")
                    End If
                    ' The chosen token goes into a new SignTokenEx with isCheckTK01 off. The
                    ' caller's signerToken is not changed, so later calls still use the original.
                    Dim signerToken2 As New SignTokenEx
                    signerToken2.isCheckTK01 = False
                    ' If the serial cannot be matched to a token, the token's own message is shown
                    ' and returned with code NO_TOKEN_FOUND.
                    If Not signerToken2.SelectTokenBySerialNumber(Funtion.selectedTokenSerialNumber, "") Then
                        Util.ShowMessage(Util.MessageType.Warning, "Không xác định được chữ ký số." & signerToken2.message, "")
                        _errorMessage = "Không xác định được chữ ký số. " & signerToken2.message
                        Return New W_API_Result(False, _errorMessage, "NO_TOKEN_FOUND")
                    End If
                    'LOOP AGAIN.
                    Try
                        ' Exactly one retry: a second failure returns "CHECKPOINT 1 Exception" and
                        ' does not prompt again.
                        signerToken2.SignXmlFile(xmlDoc, signProfile, True, Util.ymdTodmy(invDate))
                    Catch ex2 As Exception
                        Util.WriteLogs(True, "SignXml_ECtr", "CHECKPOINT 1 Exception:" & ex2.Message, Util.CreateLogFile(Util.LogType.INFO), False)
                        _errorMessage = "CHECKPOINT 1 Exception:" & ex2.Message
                        Return New W_API_Result(False, _errorMessage, "Exception")
                    End Try
                Else
                    Util.WriteLogs(True, "SignXml_ECtr", "CHECKPOINT 1 Exception:" & ex.Message, Util.CreateLogFile(Util.LogType.INFO), False)
                    _errorMessage = "CHECKPOINT 1 Exception:" & ex.Message
                    Return New W_API_Result(False, _errorMessage, "Exception")
                End If
            End Try
        Else
            Util.WriteLogs(True, "SignXml_ECtr", "NEW TYPE", Util.CreateLogFile(Util.LogType.INFO), False)
            'FOR CASE OF NEW TYPE XML
            'FOR CASE OF NEW TYPE XML
            'FOR CASE OF NEW TYPE XML
            'ODateY.ODateM.ODateD
            Dim pSignDate As DateTime = GetDateNow()
            ' pSignDate starts as the current time. With useCtrDateAsSignDate set, year NaLap,
            ' month TLap and day NLap replace the date but keep the current time of day.
            ' Non-numeric text, an impossible day such as 31 in month 2, or a missing node throws,
            ' is logged, and leaves the current date.
            Try
                If useCtrDateAsSignDate Then
                    Dim ODateD = xmlDoc.SelectSingleNode("//HDong/DLHDong/TTChung/NLap").InnerText
                    Dim ODateM = xmlDoc.SelectSingleNode("//HDong/DLHDong/TTChung/TLap").InnerText
                    Dim ODateY = xmlDoc.SelectSingleNode("//HDong/DLHDong/TTChung/NaLap").InnerText
                    pSignDate = New Date(Integer.Parse(ODateY), Integer.Parse(ODateM), Integer.Parse(ODateD), pSignDate.Hour, pSignDate.Minute, pSignDate.Second, pSignDate.Millisecond)
                End If
            Catch ex As Exception
                Util.WriteLogs(True, "SignXml_ECtr", "Exception:" + ex.Message & ">>Get //HDong/DLHDong/TTChung/NLap", Util.CreateLogFile(Util.LogType.INFO), False)
            End Try
            ' Party "a" signs into NMua, and every other party signs into NBan. The signed data is
            ' always the DLHDong node.
            Dim xSign = "//HDong/DSCKS/NBan"
            Dim xData = "//HDong/DLHDong"
            If party.ToLower.Equals("a") Then
                xSign = "//HDong/DSCKS/NMua"
            End If

            ' Falls back to "DLHDong" when the data node has no Id attribute. The resulting
            ' exception is swallowed on purpose so signing can continue.
            Dim xDataId = "DLHDong"
            Try
                xDataId = xmlDoc.SelectSingleNode(xData).Attributes("Id").Value
            Catch ex As Exception
            End Try

            Try
                ' Only an exception counts as a signing failure here. Any return value of
                ' SignXmlContent is not checked.
                signerToken.SignXmlContent(xmlDoc, pSignDate, xSign, xData, xDataId, False, True, False)
            Catch ex As Exception
                'FOR CASE USER HAS 2 OR MORE TOKEN - IT PREFER TO SELECT THE "EXACT" ONE.
                'FOR CASE USER HAS 2 OR MORE TOKEN - IT PREFER TO SELECT THE "EXACT" ONE.
                'FOR CASE USER HAS 2 OR MORE TOKEN - IT PREFER TO SELECT THE "EXACT" ONE.
                If ex.Message.ToUpper.Contains("SIGNING KEY IS NOT LOADED") Then
                    ' Same token-choice fallback as in the old layout, but the retry calls
                    ' SignXmlContent with the same sign date, nodes and Id.
                    Util.WriteLogs(True, "SignXml_ECtr", "CHECKPOINT 1 Exception:" & ex.Message & ">>Custom Choise>>", Util.CreateLogFile(Util.LogType.INFO), False)
                    'SHOW DIALOG TO USER SELECT THE TOKEN
                    Funtion.selectedTokenSerialNumber = ""
                    Dim formSelect As Norvaria_TokenSelect = New Norvaria_TokenSelect
                    formSelect._onlyTaxcode = signerTaxcode
                    formSelect.ShowDialog()
                    formSelect.Dispose()
                    formSelect = Nothing
                    If Funtion.selectedTokenSerialNumber = "" Then
                        Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn chữ ký số để ký", "")
                        _errorMessage = "Bạn chưa chọn chữ ký số để ký"
                        Return New W_API_Result(False, _errorMessage, "NO_SELECT_TOKEN")
                    End If
                    ' A fresh SignTokenEx is used so the caller's token is left as it was. Its
                    ' isCheckTK01 is turned off as in the old layout.
                    Dim signerToken2 As New SignTokenEx
                    signerToken2.isCheckTK01 = False
                    If Not signerToken2.SelectTokenBySerialNumber(Funtion.selectedTokenSerialNumber, "") Then
                        Util.ShowMessage(Util.MessageType.Warning, "Không xác định được chữ ký số." & signerToken2.message, "")
                        _errorMessage = "Không xác định được chữ ký số. " & signerToken2.message
                        Return New W_API_Result(False, _errorMessage, "NO_TOKEN_FOUND")
                    End If
                    'LOOP AGAIN.
                    Try
                        ' A single retry: if it fails, the error is logged and returned with code
                        ' "Exception".
                        signerToken2.SignXmlContent(xmlDoc, pSignDate, xSign, xData, xDataId, False, True, False)
                    Catch ex2 As Exception
                        Util.WriteLogs(True, "SignXml_ECtr", "CHECKPOINT 1 Exception:" & ex2.Message, Util.CreateLogFile(Util.LogType.INFO), False)
                        _errorMessage = "CHECKPOINT 1 Exception:" & ex2.Message
                        Return New W_API_Result(False, _errorMessage, "Exception")
                    End Try
                Else
                    Util.WriteLogs(True, "SignXml_ECtr", "CHECKPOINT 1 Exception:" & ex.Message, Util.CreateLogFile(Util.LogType.INFO), False)
                    _errorMessage = "CHECKPOINT 1 Exception:" & ex.Message
                    Return New W_API_Result(False, _errorMessage, "Exception")
                End If
            End Try
        End If

        'POST SIGNED XML TO SERVER SIDE FOR UPDATE.
        'POST SIGNED XML TO SERVER SIDE FOR UPDATE.
        'POST SIGNED XML TO SERVER SIDE FOR UPDATE.
        Dim signedXmlContent As String = xmlDoc.InnerXml
        ' Signing changed xmlDoc in place, so its InnerXml already contains the signature. It is
        ' base64-encoded for the invContent field.
        Dim signedXmlBase64 As String = Util.EncodeBase64(signedXmlContent)

        _action = "/api/ectr/set_xml"
        Try
            Dim request = New RestSharp.RestRequest With {
                .Method = RestSharp.Method.POST,
                .Resource = _action,
                .RequestFormat = RestSharp.DataFormat.Json
            }

            ' The party is not sent. The server receives the signed content, the signer's taxcode
            ' and keyID.
            Dim body = New JObject From {
                New JProperty("invContent", signedXmlBase64),
                New JProperty("taxcode", signerTaxcode),
                New JProperty("keyID", keyID)
            }

            Dim bodyStr = body.ToString()
            request.AddParameter("application/json; charset=utf-8", bodyStr, RestSharp.ParameterType.RequestBody)
            Dim response = _restClient.Execute(request)
            Dim rsString = Funtion.retString(response.Content)
            Util.WriteLogs(True, "EContractProcess/SignNPostXML", "RS:" & rsString, Util.CreateLogFile(Util.LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rsString) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "")
            End If

            Dim joRS As JObject = JsonConvert.DeserializeObject(rsString)
            ' Unlike get_xml, only isSuccess is required here, because a reply to set_xml needs no
            ' data.
            If (Not joRS.ContainsKey("isSuccess")) Then
                Return New W_API_Result(False, "Invalid RS", "Exception")
            End If

            ExtractExtendData(joRS)

            Dim isSuccess As Boolean = Funtion.retBoolean(joRS.GetValue("isSuccess"))

            If Not isSuccess Then
                ' The server's errorMessage is returned with code "API RS FAIL". _errorMessage is
                ' not set in this case.
                Return New W_API_Result(False, Funtion.retString(joRS.GetValue("errorMessage")), "API RS FAIL")
            End If

        Catch ex As Exception
            _errorMessage = Util.GetExMsg(ex)
            Return New W_API_Result(False, _errorMessage, "Exception")
        End Try

        ' Success carries the fixed message "OK" and an empty code.
        Return New W_API_Result(True, "OK", "")
    End Function
End Class
