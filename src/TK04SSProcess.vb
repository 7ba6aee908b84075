' Fetches an invoice error and adjustment summary (TBao) XML from the server by oid, signs it with
' a token and posts it back. GetXML_ToSign returns the decoded XML text and a signed flag.
' SignNPostXML signs the DLTBao node into DSCKS/NNT and posts the Base64 result to receive maTD.
' Both methods write the inherited _action and _errorMessage. Unlike the 01/ĐKTĐ flow, a signing
' failure is returned at once with no token reselection.
Imports System.Data
Imports RestSharp
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
''' <summary>
''' Process BẢNG TỔNG HỢP SAI SÓT, ĐIỀU CHỈNH HÓA ĐƠN
''' </summary>
Public Class TK04SSProcess
    Inherits W_API

    Public Sub New(pBaseURL As String, pAPIUser As String, pAPIPass As String)
        MyBase.New(pBaseURL, pAPIUser, pAPIPass)
    End Sub

    Public Sub New(pBaseURL As String, basicAuthen As RestSharp.Authenticators.HttpBasicAuthenticator)
        MyBase.New(pBaseURL, basicAuthen)
    End Sub

    ''' <summary>
    ''' Posts {"oid": oid} to get_xml. On success it returns the Base64-decoded XML, "1" or "0" for
    ''' signed, and _dateNow. Failures are results: "Rs EMPTY", "Invalid RS", the server's
    ''' errorMessage with "ERROR", or "Exception" for anything thrown.
    ''' </summary>
    Public Function GetXML_ToSign(oid As String) As W_API_Result
        _action = "/api/tk/tk04_ss_hddt/get_xml"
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
            WriteLogs(True, "TK04SSProcess/GetXML_ToSign", "RS:" & rs, CreateLogFile(Util.LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rs) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "", Nothing, Nothing)
            End If
            Dim rsData As JObject = JsonConvert.DeserializeObject(rs)
            ' Both keys are checked before ExtractExtendData and before the data object is read.
            If Not rsData.ContainsKey("isSuccess") Or Not rsData.ContainsKey("data") Then
                Return New W_API_Result(False, "Invalid RS", "Exception")
            End If
            ExtractExtendData(rsData)
            Dim pSuccess As Boolean = retBoolean(rsData.GetValue("isSuccess"))
            If pSuccess Then
                Dim rsDataObj As JObject = rsData.GetValue("data")
                Dim pXmlContentBase64 As String = retString(rsDataObj.GetValue("xmlContentBase64"))
                pSigned = retBoolean(rsDataObj.GetValue("signed"))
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
    ''' The MST lookup runs outside the Try, so a document without DLTBao/MST throws to the caller.
    ''' </summary>
    Public Function SignNPostXML(oid As String, xmlDoc As XmlDocument, signerToken As SignTokenEx) As W_API_Result
        Dim newTaxCode As String = xmlDoc.SelectSingleNode("//TBao/DLTBao/MST").InnerText
        'Thẻ cha ký. Xem trong mẫu XML có sẵn thẻ Signature nào bọc cả thẻ Tkhai
        Dim pathToSign As String = "//TBao/DLTBao"
        ''Thẻ chứa chữ ký
        Dim pathToInsertSignature As String = "//TBao/DSCKS/NNT"
        'Id của Signature
        Dim sigId = String.Join("-", {"tbss", Guid.NewGuid.ToString.Replace("-", "")}).ToLower
        'Chọn ký bằng Token. Thư viện sẽ detect thuật toán dựa trên Token
        '"Id" là Id của Signature

        Dim signatureObj = signerToken.SignXmlContent(xmlDoc, _dateNow, pathToInsertSignature, pathToSign, sigId, True)
        ' The token's own message is passed through as the error, tagged "SIGN FAIL"; nothing is
        ' posted.
        If signatureObj Is Nothing Then
            _errorMessage = signerToken.message
            Return New W_API_Result(False, _errorMessage, "SIGN FAIL")
        End If
        Dim pXmlContent As String = signatureObj.InnerXml
        Dim pXmlContentBase64 As String = EncodeBase64(pXmlContent)
        Dim pMa_TD As String = ""
        _action = "/api/tk/tk04_ss_hddt/set_xml"
        Try
            Dim request As New RestRequest() With {.Method = Method.POST, .Resource = _action, .RequestFormat = DataFormat.Json}
            Dim bodyJson As New JObject
            bodyJson.Add("oid", oid)
            bodyJson.Add("xmlContentBase64", pXmlContentBase64)
            bodyJson.Add("appSignVersion", signatureVersion)
            ' The serial sent is that of the token passed in, which is the one that signed.
            bodyJson.Add("tokenSerial", signerToken.GetSerialNumber())
            Dim strBodyContent As String = bodyJson.ToString
            request.AddParameter("application/json; charset=utf-8", strBodyContent, ParameterType.RequestBody)
            Dim response As RestResponse = _restClient.Execute(request)
            Dim rs As String = retString(response.Content)
            WriteLogs(True, "TK04SSProcess/SignNPostXML", "RS:" & rs, CreateLogFile(Util.LogType.INFO), False)
            If String.IsNullOrWhiteSpace(rs) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "")
            End If
            Dim rsData As JObject = JsonConvert.DeserializeObject(rs)
            ' Only isSuccess is required. A successful reply without data makes GetValue throw
            ' below, and the Catch returns "Exception".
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
        ' The maTD from the server is returned in the message slot of a successful result.
        Return New W_API_Result(True, pMa_TD, "")
    End Function
End Class
