' Fetches one declaration XML from the server by oid, lets the user sign it with a token, and
' posts the signed XML back. GetXML_ToSign returns the decoded XML text and a signed flag.
' SignNPostXML takes an XmlDocument with the TKhai layout, signs its DLTKhai node into DSCKS/NNT,
' Base64-encodes the result and posts it. The server answers with maTD. Both methods use inherited
' state: _action is overwritten per request, and _errorMessage keeps the last failure text. If the
' loaded token has no signing key, SignNPostXML asks for another token once and retries.
Imports System.Data
Imports RestSharp
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

''' <summary>
''' Process TỜ KHAI ĐĂNG KÝ THAY ĐỔI THÔNG TIN SỬ DỤNG HÓA ĐƠN ĐIỆN TỬ (Mẫu 01/ĐKTĐ-HĐĐT)
''' </summary>

Public Class TK01DKTDProcess
    Inherits W_API

    Public Sub New(pBaseURL As String, pAPIUser As String, pAPIPass As String)
        MyBase.New(pBaseURL, pAPIUser, pAPIPass)
    End Sub

    Public Sub New(pBaseURL As String, basicAuthen As RestSharp.Authenticators.HttpBasicAuthenticator)
        MyBase.New(pBaseURL, basicAuthen)
    End Sub

    ''' <summary>
    ''' Posts {"oid": oid} to get_xml. On success the result carries the decoded XML text, "1" or
    ''' "0" for the server's signed flag, and _dateNow. Failures come back as results, not
    ''' exceptions: an empty body gives "Rs EMPTY", a missing key gives "Invalid RS", isSuccess
    ''' false gives the server's errorMessage with "ERROR", and any thrown exception, such as bad
    ''' JSON, gives "Exception".
    ''' </summary>
    Public Function GetXML_ToSign(oid As String) As W_API_Result
        _action = "/api/tk/tk01_dktd_hddt/get_xml"
        Dim pXmlContent As String = ""
        Dim pSigned As Boolean = False
        Try
            Dim request As New RestRequest() With {.Method = Method.POST, .Resource = _action, .RequestFormat = DataFormat.Json}
            Dim bodyJson As New JObject
            bodyJson.Add("oid", oid)
            Dim strBodyContent As String = bodyJson.ToString
            request.AddParameter("application/json; charset=utf-8", strBodyContent, ParameterType.RequestBody)
            Dim response As RestResponse = _restClient.Execute(request)
            Dim rs As String = retString(response.Content)
            Util.WriteLogs(True, "TK01DKTDProcess/GetXML_ToSign", "RS:" & rs, CreateLogFile(Util.LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rs) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "", Nothing, Nothing)
            End If
            Dim rsData As JObject = JsonConvert.DeserializeObject(rs)
            ' Both keys must exist before the data object is read; `Or` evaluates both sides,
            ' which is harmless here because ContainsKey has no side effects.
            If Not rsData.ContainsKey("isSuccess") Or Not rsData.ContainsKey("data") Then
                Return New W_API_Result(False, "Invalid RS", "Exception")
            End If
            ExtractExtendData(rsData)
            Dim pSuccess As Boolean = retBoolean(rsData.GetValue("isSuccess"))
            If pSuccess Then
                Dim rsDataObj As JObject = rsData.GetValue("data")
                Dim pXmlContentBase64 As String = retString(rsDataObj.GetValue("xmlContentBase64"))
                pSigned = retBoolean(rsDataObj.GetValue("signed"))
                ' The Base64 payload is decoded here, so callers receive plain XML text rather
                ' than Base64.
                pXmlContent = DecodeBase64(pXmlContentBase64)
            Else
                _errorMessage = retString(rsData.GetValue("errorMessage"))
                Return New W_API_Result(False, _errorMessage, "ERROR")
            End If

        Catch ex As Exception
            _errorMessage = GetExMsg(ex)
            Return New W_API_Result(False, _errorMessage, "Exception")
        End Try
        Return New W_API_Result(True, pXmlContent, IIf(pSigned, "1", "0"), _dateNow, Nothing)
    End Function

    ''' <summary>
    ''' The MST node is read outside the Try. A document without TTChung/MST therefore throws to the
    ''' caller instead of returning a failed result.
    ''' </summary>
    Public Function SignNPostXML(oid As String, xmlDoc As XmlDocument, signerToken As SignTokenEx) As W_API_Result

        Dim newTaxCode As String = xmlDoc.SelectSingleNode("//TKhai/DLTKhai/TTChung/MST").InnerText
        Dim pathToSign As String = "//TKhai/DLTKhai"
        Dim pathToInsertSignature As String = "//TKhai/DSCKS/NNT"
        ' For MST 0101234567 this gives "tk01-dktd-hddt-0101234567". It is reused unchanged in the
        ' retry below.
        Dim sigId = String.Join("-", {"tk01-dktd-hddt", newTaxCode}).ToLower
        Dim signatureObj = signerToken.SignXmlContent(xmlDoc, _dateNow, pathToInsertSignature, pathToSign, sigId, True)
        If signatureObj Is Nothing Then
            _errorMessage = signerToken.message
            Util.WriteLogs(False, "InvoiceProcess/SignNPostXML", _errorMessage & "-> SIGN FAIL", CreateLogFile(Util.LogType.INFO), False)
            ' Only this message, matched case-insensitively through ToUpper, triggers a retry.
            ' Clearing the shared selected serial first means an empty value after the modal
            ' dialog can only mean nothing was chosen. The dialog is limited to tokens for the
            ' document's tax code.
            If _errorMessage.ToUpper.Contains("SIGNING KEY IS NOT LOADED") Then
                Funtion.selectedTokenSerialNumber = ""
                Dim selectToken As Norvaria_TokenSelect
                selectToken = New Norvaria_TokenSelect()
                selectToken._onlyTaxcode = newTaxCode
                selectToken.ShowDialog()
                selectToken = Nothing
                If Funtion.selectedTokenSerialNumber = "" Then
                    ShowMessage(MessageType.Warning, "Bạn chưa chọn chữ ký số để ký", "")
                    Return New W_API_Result(False, "Bạn chưa chọn chữ ký số để ký", "SIGN FAIL")
                End If
                Dim newSignerToken = New SignTokenEx
                newSignerToken.isCheckTK01 = False
                If Not newSignerToken.SelectTokenBySerialNumber(Funtion.selectedTokenSerialNumber, "") Then
                    ShowMessage(MessageType.Warning, "Không xác định được chữ ký số." & newSignerToken.message, "")
                    Return New W_API_Result(False, "Không xác định được chữ ký số.", "SIGN FAIL")
                End If

                ' Same document, paths and Id as the first attempt, so a retried signature lands
                ' in the same place.
                signatureObj = newSignerToken.SignXmlContent(xmlDoc, _dateNow, pathToInsertSignature, pathToSign, sigId, True)

                If signatureObj Is Nothing Then
                    _errorMessage = newSignerToken.message
                    Return New W_API_Result(False, _errorMessage, "SIGN FAIL")
                End If
                ' Swapping the token here makes the tokenSerial posted below match the token that
                ' actually signed.
                signerToken = newSignerToken
            Else
                Return New W_API_Result(False, _errorMessage, "SIGN FAIL")
            End If

        End If

        Dim pXmlContent As String = signatureObj.InnerXml
        Dim pXmlContentBase64 As String = EncodeBase64(pXmlContent)
        Dim pMa_TD As String = ""
        _action = "/api/tk/tk01_dktd_hddt/set_xml"
        Try
            Dim request As New RestRequest() With {.Method = Method.POST, .Resource = _action, .RequestFormat = DataFormat.Json}
            Dim bodyJson As New JObject
            bodyJson.Add("oid", oid)
            bodyJson.Add("xmlContentBase64", pXmlContentBase64)
            bodyJson.Add("appSignVersion", signatureVersion)
            bodyJson.Add("tokenSerial", signerToken.GetSerialNumber())
            Dim strBodyContent As String = bodyJson.ToString
            request.AddParameter("application/json; charset=utf-8", strBodyContent, ParameterType.RequestBody)
            Dim response As RestResponse = _restClient.Execute(request)
            Dim rs As String = retString(response.Content)
            Util.WriteLogs(True, "TK01DKTDProcess/SignNPostXML", "RS:" & rs, CreateLogFile(Util.LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rs) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "")
            End If
            Dim rsData As JObject = JsonConvert.DeserializeObject(rs)
            ' Only isSuccess is required here. If a successful reply lacks data, rsDataObj is
            ' Nothing, GetValue throws, and the Catch turns that into an "Exception" result.
            If Not rsData.ContainsKey("isSuccess") Then
                Return New W_API_Result(False, "Invalid RS", "Exception")
            End If
            ExtractExtendData(rsData)
            Dim pSuccess As Boolean = retBoolean(rsData.GetValue("isSuccess"))
            If Not pSuccess Then
                Return New W_API_Result(False, retString(rsData.GetValue("errorMessage")), "API RS FAIL")
            End If

            Dim rsDataObj As JObject = rsData.GetValue("data")
            pMa_TD = retString(rsDataObj.GetValue("maTD"))
        Catch ex As Exception
            Return New W_API_Result(False, GetExMsg(ex), "Exception")
        End Try
        ' On success the server's maTD travels in the message slot of the result, with an empty
        ' third value.
        Return New W_API_Result(True, pMa_TD, "")
    End Function

End Class
