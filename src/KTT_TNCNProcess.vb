' Fetches a document by oid from /api/ktt_tncn/get_xml, signs it with the caller's SignTokenEx and
' posts the signed XML to /api/ktt_tncn/set_xml. Requests and replies follow the same shape as the
' contract flow: a JSON body, base64 XML, an isSuccess check, the inherited _errorMessage and
' ExtractExtendData. Signing uses fixed CTu nodes, never prompts for another token, and treats a
' Nothing document from SignXmlContent as failure.
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp.Authenticators

Public Class KTT_TNCNProcess
    Inherits W_API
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
    Public Function GetXML_ToSign(ByVal oid As String) As W_API_Result
        ' Resource path for this request. SignNPostXML later replaces it with set_xml.
        _action = "/api/ktt_tncn/get_xml"

        Dim xmlHDon = ""
        Dim isSigned As Boolean = False
        '-----------------------------
        Try
            Dim request = New RestSharp.RestRequest With {
                .Method = RestSharp.Method.POST,
                .Resource = _action,
                .RequestFormat = RestSharp.DataFormat.Json
            }

            ' gen_inv_code is always sent as the number 1, next to the oid.
            Dim body = New JObject From {
                New JProperty("oid", oid),
                New JProperty("gen_inv_code", 1)
            }
            '{'oid':'ABC'','gen_inv_code':1}'

            request.AddParameter("application/json; charset=utf-8", body.ToString(), RestSharp.ParameterType.RequestBody)
            Dim response = _restClient.Execute(request)
            Dim rsString = Funtion.retString(response.Content)
            Util.WriteLogs(True, "KTT_TNCNProcess/GetXML_ToSign", "RS:" & rsString, Util.CreateLogFile(Util.LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rsString) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "")
            End If

            Dim joRS As JObject = JsonConvert.DeserializeObject(rsString)
            ' Both isSuccess and data must be present. Otherwise the result is "Invalid RS" and
            ' _errorMessage is left untouched.
            If (Not joRS.ContainsKey("isSuccess") Or Not joRS.ContainsKey("data")) Then
                Return New W_API_Result(False, "Invalid RS", "Exception")
            End If

            ExtractExtendData(joRS)

            Dim isSuccess As Boolean = Funtion.retBoolean(joRS.GetValue("isSuccess"))
            
            If isSuccess Then
                Dim joData As JObject = joRS.GetValue("data")
                Dim xmlContentBase64 As String = Funtion.retString(joData.GetValue("xmlContentBase64"))
                ' The server's signed flag is read only from a successful response, so it stays
                ' False on every failure path.
                isSigned = Funtion.retBoolean(joData.GetValue("signed"))

                xmlHDon = Util.DecodeBase64(xmlContentBase64)
            Else
                _errorMessage = Funtion.retString(joRS.GetValue("errorMessage"))
                Return New W_API_Result(False, _errorMessage, "ERROR")
            End If

        Catch ex As Exception
            _errorMessage = Util.GetExMsg(ex)
            Return New W_API_Result(False, _errorMessage, "Exception")
        End Try
        ' The third argument here is the Boolean isSigned itself, not the "1"/"0" string of the
        ' contract flow, and no extra object is passed.
        Return New W_API_Result(True, xmlHDon, isSigned, _dateNow)
    End Function

    'SIGN AND POST BACK TO SERVER.
    'SIGN AND POST BACK TO SERVER.
    'SIGN AND POST BACK TO SERVER.
    Public Function SignNPostXML(ByVal oid As String, ByVal xmlDoc As XmlDocument, _
                                 ByVal signerToken As SignTokenEx) As W_API_Result
        ' Cleared so that a message from an earlier call is not mistaken for this call's outcome.
        _errorMessage = ""
        Dim ktt_xml As String = ""

        ' The signature goes under DSCKS/TCTTNhap and covers CTu/DLCTu. The reference Id is
        ' "ktt-" plus a lowercase GUID-based string, new on every call, and the sign date is
        ' _dateNow.
        Dim xDataTag As String = "//CTu/DLCTu"
        ' Signing runs outside any Try, so an exception thrown by SignXmlContent reaches the
        ' caller instead of becoming a result.
        Dim xSignTag As String = "//CTu/DSCKS/TCTTNhap"
        '-------------------------------------------------
        Dim signedDoc = signerToken.SignXmlContent(xmlDoc, _dateNow, xSignTag, xDataTag, "ktt-" & Util.RandomStringByGuid.ToLower(), True, False, False)
        '-----------------------------------------------------
        If signedDoc Is Nothing Then
            ' When SignXmlContent returns Nothing, the token's message explains why, and the
            ' result has code "SIGN FAIL".
            _errorMessage = signerToken.message
            Return New W_API_Result(False, _errorMessage, "SIGN FAIL")
        End If

        '-----------------------------------------------------
        ktt_xml = signedDoc.InnerXml
        '-----------------------------------------------------

        Dim ktt_xml_b64 As String = Util.EncodeBase64(ktt_xml)
        ' The signed XML is sent base64-encoded in xmlContentBase64, alongside the oid.
        _action = "/api/ktt_tncn/set_xml"
        Try
            Dim request = New RestSharp.RestRequest With {
                .Method = RestSharp.Method.POST,
                .Resource = _action,
                .RequestFormat = RestSharp.DataFormat.Json
            }

            ' signatureVersion and the token's serial number are read inside the Try, so a failure
            ' in GetSerialNumber becomes an "Exception" result.
            Dim body = New JObject From {
                New JProperty("oid", oid),
                New JProperty("xmlContentBase64", ktt_xml_b64),
                New JProperty("appSignVersion", Funtion.signatureVersion),
                New JProperty("tokenSerial", signerToken.GetSerialNumber())
            }

            request.AddParameter("application/json; charset=utf-8", body.ToString(), RestSharp.ParameterType.RequestBody)
            Dim response = _restClient.Execute(request)
            Dim rsString = Funtion.retString(response.Content)
            Util.WriteLogs(True, "KTT_TNCNProcess/SignNPostXML", "RS:" & rsString, Util.CreateLogFile(Util.LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rsString) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "")
            End If

            Dim joRS As JObject = JsonConvert.DeserializeObject(rsString)
            ' Only isSuccess is required, because a reply to set_xml need not carry data.
            If (Not joRS.ContainsKey("isSuccess")) Then
                Return New W_API_Result(False, "Invalid RS", "Exception")
            End If

            ExtractExtendData(joRS)

            Dim isSuccess As Boolean = Funtion.retBoolean(joRS.GetValue("isSuccess"))

            If Not isSuccess Then
                ' The server's errorMessage is returned with code "API RS FAIL" without being
                ' stored in _errorMessage.
                Return New W_API_Result(False, Funtion.retString(joRS.GetValue("errorMessage")), "API RS FAIL")
            End If

        Catch ex As Exception
            ' Unlike GetXML_ToSign, the exception text is returned only in the result, and
            ' _errorMessage keeps its previous value.
            Return New W_API_Result(False, Util.GetExMsg(ex), "Exception")
        End Try

        Return New W_API_Result(True, "OK", "")
    End Function
End Class
