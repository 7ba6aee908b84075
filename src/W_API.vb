Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports RestSharp

''' <summary>
''' Invoice workflow on top of W_API: it fetches invoice parameters and XML, picks a signing token
''' from the registered serials, and signs and posts the result back. It uses the inherited
''' _restClient, _action and _errorMessage, so a failed call leaves its reason in GetMessage.
''' </summary>
Public Class InvoiceProcess
    Inherits W_API
    ''' <summary>
    ''' One token object is kept per instance. GetSigntoken skips reselection while its TaxNumber
    ''' matches the seller, and SignNPostXML replaces it when a caller passes its own token.
    ''' </summary>
    Private _signerToken As New SignTokenEx
    Private _reponseJWT As String = ""
    Private _reponseAPIInfo As String() = Nothing
    Sub New(pBaseURL As String, pAPIUser As String, pAPIPass As String)
        MyBase.New(pBaseURL, pAPIUser, pAPIPass)
    End Sub
    Sub New(pBaseURL As String, basicAuthen As RestSharp.Authenticators.HttpBasicAuthenticator)
        MyBase.New(pBaseURL, basicAuthen)
    End Sub
    ''' <summary>
    ''' Has the API check the request JWT; on success keeps the JWT and the API user/password it returns.
    ''' </summary>
    Public Function ValidJWT(jwt As String, isGetNewJWT As Boolean, isGetAPIInfo As Boolean) As Boolean
        Dim rootObj As JObject = PostAPI("/api/signapp/valid_jwt", New JObject From {{"jwt", jwt}, {"getNewJWT", isGetNewJWT}, {"getAPIInfo", isGetAPIInfo}})
        ' Anything other than a JSON object under data returns False and leaves the JWT and API
        ' info from an earlier call in place.
        Dim tempObj As JObject = If(rootObj Is Nothing, Nothing, TryCast(rootObj.GetValue("data"), JObject))
        If tempObj Is Nothing Then Return False
        _reponseJWT = Funtion.retString(tempObj.GetValue("jwt"))
        ' Stored as a two-element array, user first and password second, and read back through
        ' GetReponseAPIInfo.
        _reponseAPIInfo = {Funtion.retString(tempObj.GetValue("apiUser")), Funtion.retString(tempObj.GetValue("apiPass"))}
        Return True
    End Function
    Public Function GetReponseJWT() As String
        Return _reponseJWT
    End Function
    Public Function GetReponseAPIInfo() As String()
        Return _reponseAPIInfo
    End Function
    Public Function CheckSignDigital()
        ' The token check is handed 32 random characters. The function has no declared type, so it
        ' returns whatever the token call yields, as Object.
        Return _signerToken.CheckSignDigital(RandomString(32, True))
    End Function
    ''' <summary>
    ''' Returns Nothing on an empty reply, a reply missing isSuccess or data, or an exception. It
    ''' returns an empty list when isSuccess is false, and in that case _errorMessage is left
    ''' untouched.
    ''' </summary>
    Public Function GetOIDToSign(keyID As String) As List(Of InvParam)
        'OUT: invSample, invSign, invOID
        _action = "/api/invoice/get_inv_param"
        Dim result As New List(Of InvParam)
        Try
            Dim request As New RestSharp.RestRequest With {.Method = RestSharp.Method.POST, .Resource = _action, .RequestFormat = RestSharp.DataFormat.Json}
            Dim jbody As JObject = New JObject From {{"keyID", keyID}}
            ' The body goes in as a raw JSON string parameter. The RequestFormat setting does not
            ' serialize anything itself.
            request.AddParameter("application/json; charset=utf-8", jbody.ToString, ParameterType.RequestBody)
            Dim RsC As RestSharp.RestResponse = _restClient.Execute(request)
            Dim rsContent As String = Funtion.retString(RsC.Content)
            WriteLogs(True, "InvoiceProcess/GetOIDToSign", "RS:" & rsContent, CreateLogFile(LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rsContent) Then
                _errorMessage = "Rs EMPTY"
                Return Nothing
            End If
            Dim rootObj As JObject
            ' DeserializeObject gives a JObject only for object text. A JSON array or plain value
            ' fails the implicit cast and ends in the catch.
            rootObj = Newtonsoft.Json.JsonConvert.DeserializeObject(rsContent)
            If rootObj.ContainsKey("isSuccess") = False Or rootObj.ContainsKey("data") = False Then
                Return Nothing
            End If
            'IsSuccess
            If retBoolean(rootObj.GetValue("isSuccess")) Then
                Dim dataItems As JArray = rootObj.GetValue("data")
                For Each tempObj As JObject In dataItems
                    result.Add(New InvParam With {.invSample = tempObj.GetValue("invSample"), .invSign = tempObj.GetValue("invSign"), .oid = tempObj.GetValue("invOID")})
                Next
            End If
        Catch ex As Exception
            _errorMessage = GetExMsg(ex)
            Return Nothing
        End Try
        Return result
    End Function
    ''' <summary>
    ''' On success dataStr holds the decoded XML and rawResponse holds "1" if the server marks the
    ''' invoice as already signed, else "0". returnDate is the server's returnDate, or the local
    ''' time when that is missing or unreadable.
    ''' </summary>
    Public Function GetXML_ToSign(inv As InvParam) As W_API_Result
        'IN: invSample, invSign, invOID
        _action = "/api/invoice/get_xml_content"
        Dim xmlContent As String = ""
        Dim signed As Boolean = False
        Dim returnDate As DateTime = Now
        Try
            Dim request As New RestSharp.RestRequest With {.Method = RestSharp.Method.POST, .Resource = _action, .RequestFormat = RestSharp.DataFormat.Json}
            ' invRef carries the OID taken from GetOIDToSign, so the two calls pair up through
            ' InvParam.
            Dim otherParam = New JObject From {{"invSign", inv.invSign}, {"invSample", inv.invSample}, {"invRef", inv.oid}, {"isOID", 1}}
            request.AddParameter("application/json; charset=utf-8", otherParam.ToString, ParameterType.RequestBody)
            Dim RsC As RestSharp.RestResponse = _restClient.Execute(request)
            Dim rsContent As String = Funtion.retString(RsC.Content)
            WriteLogs(True, "InvoiceProcess/GetXML_ToSign", "RS:" & rsContent, CreateLogFile(LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rsContent) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage)
            End If
            Dim rootObj As JObject
            rootObj = Newtonsoft.Json.JsonConvert.DeserializeObject(rsContent)
            If rootObj.ContainsKey("isSuccess") = False Or rootObj.ContainsKey("data") = False Then
                Return New W_API_Result(False, "Invalid RS", "Exception")
            End If
            'IsSuccess
            If retBoolean(rootObj.GetValue("isSuccess")) Then
                Dim tempObj As JObject = rootObj.GetValue("data")
                Dim xmlContentBase64 As String = Funtion.retString(tempObj.GetValue("xmlContentBase64"))
                signed = retBoolean(tempObj.GetValue("signed"))
                xmlContent = DecodeBase64(xmlContentBase64)
                Try
                    ' The date is read from the root of the reply, not from data. A parse failure
                    ' silently keeps the local Now, and _dateNow is not updated here.
                    Dim returnDateStr As String = Funtion.retString(rootObj.GetValue("returnDate"))
                    returnDate = DateTime.Parse(returnDateStr)
                Catch ex As Exception
                End Try
            Else
                ' Here isSuccess is false and the server's errorMessage becomes both dataStr and
                ' the text read by GetMessage.
                _errorMessage = Funtion.retString(rootObj.GetValue("errorMessage"))
                Return New W_API_Result(False, _errorMessage, "API RS FAIL")
            End If
        Catch ex As Exception
            _errorMessage = GetExMsg(ex)
            Return New W_API_Result(False, _errorMessage, "Exception")
        End Try
        Return New W_API_Result(True, xmlContent, IIf(signed, "1", "0"), returnDate)
    End Function
    ''' <summary>
    ''' The five invoice fields are read outside any Try. An XML missing one of those nodes throws
    ''' to the caller instead of returning a W_API_Result.
    ''' </summary>
    Public Function SignNPostXML(xmlDoc As XmlDocument, signTime As DateTime, Optional signerToken As SignTokenEx = Nothing) As W_API_Result
        Dim invCode As String = xmlDoc.SelectSingleNode("//HDon/DLHDon/TTChung/SHDon").InnerText
        Dim invSample As String = xmlDoc.SelectSingleNode("//HDon/DLHDon/TTChung/KHMSHDon").InnerText
        Dim invSign As String = xmlDoc.SelectSingleNode("//HDon/DLHDon/TTChung/KHHDon").InnerText
        Dim signerTaxcode As String = xmlDoc.SelectSingleNode("//HDon/DLHDon/NDHDon/NBan/MST").InnerText
        Dim invDate As String = xmlDoc.SelectSingleNode("//HDon/DLHDon/TTChung/NLap").InnerText

        ' With no token passed, the token registered for the seller's MST is selected. A passed
        ' token replaces the instance's token, so it is also used by later calls.
        If signerToken Is Nothing Then

            'GetDefault Token from Registration
            If GetSigntoken(signerTaxcode) = False Then
                Return New W_API_Result(False, _errorMessage, "INVALID TOKEN")
            End If
        Else
            _signerToken = signerToken
        End If
        Dim parentPath As String = "//HDon/DLHDon"
        Dim signNode As String = "//HDon/DSCKS/NBan"
        ' For example, seller 0101, invoice number 12, sample 1 and sign C24TAA give the oid
        ' "hd-0101-12-1c24taa".
        Dim oid = String.Join("-", {"hd", signerTaxcode, invCode, invSample & invSign}).ToLower()

        ' The token gets the same signTime that is passed to SignXmlContent, so both carry one
        ' timestamp.
        _signerToken.SetDateNow(signTime)
        Dim signedXml = _signerToken.SignXmlContent(xmlDoc, signTime, signNode, parentPath, oid, True)
        If signedXml Is Nothing Then
            _errorMessage = _signerToken.message
            Return New W_API_Result(False, _errorMessage, "SIGN FAIL")
        End If

        Dim xmlContent As String = signedXml.InnerXml
        Dim xmlContentBase64 As String = EncodeBase64(xmlContent)

        'POST TO TVAN
        _action = "/api/invoice/set_signed_xml_content"
        Try
            Dim request As New RestSharp.RestRequest With {.Method = RestSharp.Method.POST, .Resource = _action, .RequestFormat = RestSharp.DataFormat.Json}
            ' tokenSerial comes from the token that just signed, letting the server match it
            ' against its registered serials.
            Dim otherParam = New JObject From {{"invSign", invSign}, {"invSample", invSample}, {"invCode", invCode}, {"invDate", invDate}, {"xmlContentBase64", xmlContentBase64}, {"tokenSerial", _signerToken.GetSerialNumber()}}
            request.AddParameter("application/json; charset=utf-8", otherParam.ToString, ParameterType.RequestBody)
            Dim RsC As RestSharp.RestResponse = _restClient.Execute(request)
            Dim rsContent As String = Funtion.retString(RsC.Content)
            WriteLogs(True, "InvoiceProcess/SignNPostXML", "RS:" & rsContent, CreateLogFile(LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rsContent) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage)
            End If
            Dim rootObj As JObject
            rootObj = Newtonsoft.Json.JsonConvert.DeserializeObject(rsContent)
            ' Unlike the fetch calls, only isSuccess is required here, because the reply's data is
            ' never read.
            If rootObj.ContainsKey("isSuccess") = False Then
                Return New W_API_Result(False, "Invalid RS", "Exception")
            End If
            'IsSuccess
            If retBoolean(rootObj.GetValue("isSuccess")) = False Then
                Return New W_API_Result(False, Funtion.retString(rootObj.GetValue("errorMessage")), "API RS FAIL")
            End If
        Catch ex As Exception
            Return New W_API_Result(False, GetExMsg(ex), "Exception")
        End Try

        Return New W_API_Result(True, "OK")
    End Function

    ''' <summary>
    ''' Fetches the registered serials on every call, even when the current token is reused. It sets
    ''' the TT78 mode and the serial list on the token before any selection. TaxNumber is set to the
    ''' seller's tax code on success and cleared on each failure path, so the next call selects
    ''' again.
    ''' </summary>
    Public Function GetSigntoken(signerTaxcode As String) As Boolean
        Dim RegisToken As List(Of Token) = GetRegisToken()
        If RegisToken Is Nothing Then
            _errorMessage = "NOREGISTOKEN"
            Return False
        End If
        Dim bypassSelectToken As Boolean = False

        Try

            _signerToken.IsSignInvTT78 = True
            _signerToken.tt78RegisTokenSerial = GetSerials(RegisToken)
            ' A token already chosen for this tax code is kept as-is; only a different seller
            ' triggers a new lookup.
            If _signerToken.TaxNumber <> signerTaxcode Then
                WriteLogs(True, "Get Token", "INIT", CreateLogFile(LogType.INFO), False)
                Dim allTokenOfMerchant As X509Certificate2Collection = _signerToken.GetAllTokenOfMerchant(signerTaxcode, False)
                If allTokenOfMerchant Is Nothing OrElse allTokenOfMerchant.Count = 0 Then
                    _signerToken.TaxNumber = ""
                    _errorMessage = "NO_TOKEN_FOUND"
                    Return False
                End If
                Dim confToken4Invoice As DataTable = Nothing
                If confToken4Invoice Is Nothing Then
                    ' The default choice is made among all certificates found for the merchant.
                    ' When it fails, IsNoRegisToken picks between NO_REGIS_CQT and
                    ' TOKEN_NOT_VALID.
                    If Not _signerToken.GetDefault_Token(allTokenOfMerchant, signerTaxcode, bypassSelectToken) Then
                        _signerToken.TaxNumber = ""
                        _errorMessage = IIf(_signerToken.IsNoRegisToken, "NO_REGIS_CQT", "TOKEN_NOT_VALID")
                        Return False
                    Else
                        _signerToken.TaxNumber = signerTaxcode
                    End If
                Else
                    If Not _signerToken.GetToken_ByPreConfig(confToken4Invoice, allTokenOfMerchant, bypassSelectToken) Then
                        Funtion.selectedTokenSerialNumber = ""
                        If _signerToken.IsSignInvTT78 And _signerToken.IsNoRegisToken Then
                            _errorMessage = "NO_REGIS_CQT"
                            Return False
                        End If
                        Dim fsel As New Norvaria_TokenSelect
                        fsel.ShowDialog()
                        fsel = Nothing
                        'mới show option đăng nhập chọn token
                        If Funtion.selectedTokenSerialNumber <> "" Then
                            If Not _signerToken.GetToken_BySerialNumber(Funtion.selectedTokenSerialNumber, allTokenOfMerchant, signerTaxcode, bypassSelectToken) Then
                                _signerToken.TaxNumber = ""
                                _errorMessage = IIf(_signerToken.IsNoRegisToken, "NO_REGIS_CQT", "TOKEN_NOT_VALID")
                                Return False
                            Else
                                _signerToken.TaxNumber = signerTaxcode
                            End If
                        Else
                            _signerToken.TaxNumber = ""
                            _errorMessage = "NO_TOKEN_SELECTED"
                            Return False
                        End If
                    Else
                        _signerToken.TaxNumber = signerTaxcode
                    End If
                End If

            Else
                WriteLogs(True, "SelectTokenForMerchant", "MST: " & signerTaxcode & "-> Đã nhập trước đó OK", CreateLogFile(LogType.INFO), False)
            End If
        Catch ex As Exception
            _errorMessage = "Exception|" & ex.Message
            ' Any exception in selection also clears TaxNumber, so the cached token is not reused
            ' after a partial selection.
            WriteLogs(False, "SignInvoice_BySeller_v20.SelectTokenForMerchant", Funtion.retString(_signerToken.TaxNumber) & ex.Message, CreateLogFile(LogType.ERROR), False)
            _signerToken.TaxNumber = ""
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Returns one Token per element of data (Seri, TNgay, DNgay, MST, TTChuc). It returns Nothing
    ''' on an empty reply, missing keys, isSuccess false or an exception, each with its own
    ''' _errorMessage prefix.
    ''' </summary>
    Function GetRegisToken() As List(Of Token)
        _action = "/api/invoice/get_token_serial"
        Dim result As New List(Of Token)
        Try
            Dim request As New RestSharp.RestRequest With {.Method = RestSharp.Method.POST, .Resource = _action, .RequestFormat = RestSharp.DataFormat.Json}
            Dim jbody As JObject = New JObject From {{"fullInfo", 1}}
            request.AddParameter("application/json; charset=utf-8", jbody.ToString, ParameterType.RequestBody)
            Dim RsC As RestSharp.RestResponse = _restClient.Execute(request)
            Dim rsContent As String = Funtion.retString(RsC.Content)
            WriteLogs(True, "InvoiceProcess/GetRegisToken", "RS:" & rsContent, CreateLogFile(LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rsContent) Then
                _errorMessage = "Rs EMPTY"
                Return Nothing
            End If
            Dim rootObj As JObject
            rootObj = Newtonsoft.Json.JsonConvert.DeserializeObject(rsContent)
            If Not rootObj.ContainsKey("isSuccess") Or Not rootObj.ContainsKey("data") Then
                _errorMessage = "Rs INVALID"
                Return Nothing
            End If
            'IsSuccess
            If retBoolean(rootObj.GetValue("isSuccess")) = False Then
                _errorMessage = "API ERR:" & Funtion.retString(rootObj.GetValue("errorMessage"))
                Return Nothing
            End If
            Dim dataItems As JArray = rootObj.GetValue("data")
            For Each tempObj As JObject In dataItems
                result.Add(New Token With {.Seri = tempObj.GetValue("Seri"), .TNgay = tempObj.GetValue("TNgay"), .DNgay = tempObj.GetValue("DNgay"), .MST = tempObj.GetValue("MST"), .TTChuc = tempObj.GetValue("TTChuc")})
            Next
            Return result
        Catch ex As Exception
            _errorMessage = "Exception:" & GetExMsg(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Keeps the order of the registered list. The caller has already ruled out a Nothing list.
    ''' </summary>
    Private Function GetSerials(listToken As List(Of Token)) As String()
        Dim result = New List(Of String)
        For Each tk As Token In listToken
            result.Add(tk.Seri)
        Next
        Return result.ToArray
    End Function
End Class

''' <summary>
''' Gọi api ở dạng json, tìm hiểu json in/out .net
''' </summary>
Public Class W_API
    Dim _baseURL As String = ""
    ''' <summary>
    ''' Each request overwrites this field, so it always names the last endpoint called.
    ''' </summary>
    Public _action As String = ""
    Dim _apiUser As String = ""
    Dim _apiPass As String = ""
    ''' <summary>
    ''' Only the two parameterized constructors create the client. An instance made with the empty
    ''' New has no client to send requests with.
    ''' </summary>
    Protected _restClient As RestSharp.RestClient
    ''' <summary>
    ''' Set by failing calls and never cleared on success, so GetMessage can return the reason for
    ''' an earlier failure.
    ''' </summary>
    Protected _errorMessage As String = ""
    ''' <summary>
    ''' Server time from the last reply (returnDate); the local time until a reply carries one.
    ''' </summary>
    Protected _dateNow As DateTime = Now
    Public Function GetMessage() As String
        Return _errorMessage
    End Function
    Public Function GetDateNow() As DateTime
        Return _dateNow
    End Function
    Sub New()
    End Sub
    Sub New(pBaseURL As String, pAPIUser As String, pAPIPass As String)
        _baseURL = pBaseURL
        _apiUser = pAPIUser
        _apiPass = pAPIPass
        _restClient = New RestSharp.RestClient(_baseURL)
        ' Basic authentication with the given user and password is attached once and sent on every
        ' request from this client.
        _restClient.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_apiUser, _apiPass)
    End Sub
    Sub New(pBaseURL As String, basicAuthen As RestSharp.Authenticators.HttpBasicAuthenticator)
        _baseURL = pBaseURL
        _restClient = New RestSharp.RestClient(_baseURL)
        _restClient.Authenticator = basicAuthen
    End Sub
    ''' <summary>
    ''' Reads the extended fields a reply may carry (returnDate -> _dateNow); a missing or unreadable value keeps the old one.
    ''' </summary>
    Protected Sub ExtractExtendData(rs As JObject)
        Try
            ' DateTime.Parse uses the current culture, so the server's date format must be
            ' readable by it.
            If rs.ContainsKey("returnDate") Then _dateNow = DateTime.Parse(Funtion.retString(rs.GetValue("returnDate")))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Posts body as JSON to action; returns the reply when isSuccess is true, else Nothing with _errorMessage set.
    ''' </summary>
    Protected Function PostAPI(action As String, body As JObject) As JObject
        _action = action
        Try
            Dim request As New RestSharp.RestRequest With {.Method = RestSharp.Method.POST, .Resource = _action, .RequestFormat = RestSharp.DataFormat.Json}
            request.AddParameter("application/json; charset=utf-8", body.ToString, ParameterType.RequestBody)
            Dim rsContent As String = Funtion.retString(_restClient.Execute(request).Content)
            ' The whole reply text is logged at INFO before it is checked.
            WriteLogs(True, "W_API" & _action, "RS:" & rsContent, CreateLogFile(LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rsContent) Then
                _errorMessage = "Rs EMPTY"
                Return Nothing
            End If
            ' A reply whose JSON is not an object fails this cast and is reported through the
            ' catch as an "Exception:" message.
            Dim rootObj As JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(rsContent)
            If Not rootObj.ContainsKey("isSuccess") Then
                _errorMessage = "Rs INVALID"
                Return Nothing
            End If
            ' Runs before the success check, so a failing reply that carries returnDate still
            ' updates _dateNow.
            ExtractExtendData(rootObj)
            If Not retBoolean(rootObj.GetValue("isSuccess")) Then
                _errorMessage = "API ERR:" & Funtion.retString(rootObj.GetValue("errorMessage"))
                Return Nothing
            End If
            Return rootObj
        Catch ex As Exception
            _errorMessage = "Exception:" & GetExMsg(ex)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Item ids of an xml_all sign request; Nothing when there is none.
    ''' </summary>
    Public Function GetRequestSignData(keyID As String) As List(Of String)
        Dim rootObj As JObject = PostAPI("/api/xml_all/get_request", New JObject From {{"keyID", keyID}})
        ' data must be a JSON array. An object under data, or any failure in PostAPI, gives
        ' Nothing. Each array element is turned into a string through retString.
        Dim items As JArray = If(rootObj Is Nothing, Nothing, TryCast(rootObj.GetValue("data"), JArray))
        If items Is Nothing Then Return Nothing
        Return items.Select(Function(t) Funtion.retString(t)).ToList()
    End Function
    ''' <summary>
    ''' exJData: the data object of the reply (XMLSignRequest fields), Nothing when absent.
    ''' </summary>
    Public Function GetXMLToSign(itemId As String, objType As String) As W_API_Result
        Dim rootObj As JObject = PostAPI("/api/xml_all/get_xml", New JObject From {{"oid", itemId}, {"objType", objType}})
        ' On failure returnDate is DateTime.MinValue and the reason is in dataStr. On success
        ' returnDate is _dateNow, which PostAPI has just refreshed when the reply carried
        ' returnDate.
        If rootObj Is Nothing Then Return New W_API_Result(False, _errorMessage, "ERROR", DateTime.MinValue, Nothing)
        Return New W_API_Result(True, "", "", _dateNow, TryCast(rootObj.GetValue("data"), JObject))
    End Function
    Public Function SetXMLAll(itemId As String, objType As String, xmlBase64 As String, tokenSerial As String) As W_API_Result
        Dim rootObj As JObject = PostAPI("/api/xml_all/set_xml", New JObject From {{"oid", itemId}, {"objType", objType}, {"xmlContentBase64", xmlBase64}, {"tokenSerial", tokenSerial}})
        If rootObj Is Nothing Then Return New W_API_Result(False, _errorMessage, "ERROR", DateTime.MinValue, Nothing)
        ' Nothing from the reply is returned on success. The result only confirms the upload.
        Return New W_API_Result(True, "OK", "", _dateNow, Nothing)
    End Function
    ''' <summary>
    ''' isSuccess: True/False, dataStr, rawResponse: Toàn bộ RS, returnDate
    ''' </summary>
    Public Class W_API_Result
        ''' <summary>
        ''' True by default, so a result built with the empty New counts as successful.
        ''' </summary>
        Public isSuccess As Boolean = True
        Public dataStr As String = ""
        Public rawResponse As String = ""
        Public returnDate As DateTime
        Public exJData As JToken
        Sub New()
        End Sub
        ''' <summary>
        ''' An omitted p_Date is Nothing for a value type, which becomes DateTime.MinValue.
        ''' </summary>
        Sub New(p_isSuccess As Boolean, Optional p_dataStr As String = "", Optional p_rawResponse As String = "", Optional p_Date As DateTime = Nothing, Optional p_exJData As JToken = Nothing)
            isSuccess = p_isSuccess
            dataStr = p_dataStr
            rawResponse = p_rawResponse
            returnDate = p_Date
            exJData = p_exJData
        End Sub
    End Class
End Class
