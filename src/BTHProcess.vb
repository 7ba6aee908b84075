' Fetches an XML document for an oid from a REST service, returns it as decoded text, and later
' signs a caller-supplied XmlDocument with a token and posts the signed XML back. GetXML_ToSign
' and SignNPostXML form a round trip. Both set the inherited _action, send a JSON POST through
' _restClient, log the raw response and run ExtractExtendData on any response that has the
' required keys. Every outcome, including caught exceptions, comes back as a W_API_Result: a
' success flag, a payload string and a status string.
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports RestSharp.Authenticators

Public Class BTHProcess
    Inherits W_API

    Public Sub New(pBaseURL As String, pAPIUser As String, pAPIPass As String)
        MyBase.New(pBaseURL, pAPIUser, pAPIPass)
    End Sub
    Public Sub New(pBaseURL As String, basicAuthen As HttpBasicAuthenticator)
        MyBase.New(pBaseURL, basicAuthen)
    End Sub

    ''' <summary>
    ''' Sends {"oid": oid} as the JSON body. On success the payload is the decoded XML and the
    ''' status is "1" or "0", the server's "signed" flag, with a date of _dateNow. Failures carry
    ''' DateTime.MinValue and a status of "", "Exception" or "ERROR".
    ''' </summary>
    Public Function GetXML_ToSign(oid As String) As W_API_Result
        ' _action is shared instance state that each call overwrites, and Resource reads it just
        ' below.
        _action = "/api/bth/get_xml"
        Dim rsStr = ""
        Dim signed As Boolean = False
        Try
            Dim request As RestRequest = New RestRequest() With {
                .Method = Method.POST,
                .Resource = _action,
                .RequestFormat = DataFormat.Json
            }
            Dim p As JObject = New JObject From {{"oid", oid}}
            Dim pstr = p.ToString
            request.AddParameter("application/json; charset=utf-8", pstr, ParameterType.RequestBody)
            'thực hiện việc gửi dữ liệu
            Dim response As RestResponse = _restClient.Execute(request)
            Dim sr = retString(response.Content)
            ' The response is logged before any check, so empty and failed responses are recorded
            ' too.
            WriteLogs(True, "BTHProcess/GetXML_ToSign", "RS:" & sr, CreateLogFile(LogType.INFO), False)
            If String.IsNullOrWhiteSpace(sr) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "", DateTime.MinValue, Nothing)
            End If
            Dim rs As JObject = JsonConvert.DeserializeObject(sr)
            ' Both keys are required, so a response without "data" is rejected even when isSuccess
            ' is true.
            If Not rs.ContainsKey("isSuccess") Or Not rs.ContainsKey("data") Then
                Return New W_API_Result(False, "Invalid RS", "Exception", DateTime.MinValue, Nothing)
            End If
            ' Runs on every response that passes the key check, before the success flag is read.
            ExtractExtendData(rs)
            If retBoolean(rs.GetValue("isSuccess")) Then
                Dim rsData As JObject = rs.GetValue("data")
                Dim xmlB64 = retString(rsData.GetValue("xmlContentBase64"))
                signed = retBoolean(rsData.GetValue("signed"))
                ' Only Base64 travels over the wire, and the decoded text becomes the payload.
                rsStr = DecodeBase64(xmlB64)
            Else
                _errorMessage = retString(rs.GetValue("errorMessage"))
                Return New W_API_Result(False, _errorMessage, "ERROR", DateTime.MinValue, Nothing)
            End If

        Catch ex As Exception
            _errorMessage = GetExMsg(ex)
            Return New W_API_Result(False, _errorMessage, "Exception", DateTime.MinValue, Nothing)
        End Try
        'Return result
        Return New W_API_Result(True, rsStr, IIf(signed, "1", "0"), _dateNow, Nothing)
    End Function

    Public Function SignNPostXML(oid As String, xmlDoc As XmlDocument, signerToken As SignTokenEx) As W_API_Result
        ' This runs outside the Try, so a document lacking this path throws to the caller instead
        ' of producing a failed W_API_Result.
        Dim mstNNT = xmlDoc.SelectSingleNode("//BTHDLieu/DLBTHop/TTChung/MST").InnerText
        Dim signedContentPath = "//BTHDLieu/DLBTHop"
        Dim signingNodePath = "//BTHDLieu/DSCKS/NNT"
        ' The ID is built from the oid alone, so it is the same on every call: oid "AB12" gives
        ' "bth-ab12".
        Dim signingNodeID As String = String.Join("-", {"bth", oid}).ToLower
        ' A Nothing result means signing failed, and the token's message is returned with status
        ' "SIGN FAIL".
        Dim xmlSigned = signerToken.SignXmlContent(xmlDoc, _dateNow, signingNodePath, signedContentPath, signingNodeID, True, False, False)
        If xmlSigned Is Nothing Then
            _errorMessage = signerToken.message
            Return New W_API_Result(False, _errorMessage, "SIGN FAIL", DateTime.MinValue, Nothing)
        End If
        Dim xmlSignedStr As String = xmlSigned.InnerXml
        Dim xmlB64 = EncodeBase64(xmlSignedStr)
        Dim maBBan As String = ""
        _action = "/api/bth/set_xml"
        Try
            Dim request As RestRequest = New RestRequest() With {
                .Method = Method.POST,
                .Resource = _action,
                .RequestFormat = DataFormat.Json
            }
            ' Besides the signed XML, the body carries the inherited signatureVersion and the
            ' token's serial number.
            Dim p As JObject = New JObject From {{"oid", oid}, {"xmlContentBase64", xmlB64}, {"appSignVersion", signatureVersion}, {"tokenSerial", signerToken.GetSerialNumber()}}
            'b64 = UFT8 => b64
            Dim pstr = p.ToString
            request.AddParameter("application/json; charset=utf-8", pstr, ParameterType.RequestBody)
            'thực hiện việc gửi dữ liệu
            Dim response As RestResponse = _restClient.Execute(request)
            Dim sr = retString(response.Content)
            WriteLogs(True, "BTHProcess/SignNPostXML", "RS:" & sr, CreateLogFile(LogType.INFO), False)
            If String.IsNullOrWhiteSpace(sr) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "", DateTime.MinValue, Nothing)
            End If
            Dim rs As JObject = JsonConvert.DeserializeObject(sr)
            ' Only isSuccess is required here. If "data" is missing after a success, GetValue
            ' yields Nothing, the next line throws, and the Catch turns it into an "Exception"
            ' result.
            If Not rs.ContainsKey("isSuccess") Then
                Return New W_API_Result(False, "Invalid RS", "Exception", DateTime.MinValue, Nothing)
            End If
            ExtractExtendData(rs)
            If Not retBoolean(rs.GetValue("isSuccess")) Then
                Return New W_API_Result(False, retString(rs.GetValue("errorMessage")), "API RS FAIL", DateTime.MinValue, Nothing)
            End If
            Dim rsData As JObject = rs.GetValue("data")
            maBBan = retString(rsData.GetValue("maTD"))
        Catch ex As Exception
            'Return result
            Return New W_API_Result(False, GetExMsg(ex), "Exception", DateTime.MinValue, Nothing)
        End Try
        ' The payload is the maTD value from the response data, and the date is left at
        ' DateTime.MinValue.
        Return New W_API_Result(True, maBBan, "", DateTime.MinValue, Nothing)
    End Function

End Class
