' Runs the same fetch, sign and post round trip for a document that two parties, A and B, sign
' separately. GetXML_ToSign reads an optional "|" prefix on the oid to choose how the server looks
' it up, and it reports which parties have already signed. SignNPostXML picks its signing method
' by the document's shape. A document with a BBan root gets a content signature under BenA or
' BenB. Any other document is signed whole with a "seller" or "buyer" tag. Both methods share the
' inherited _action, _restClient and _errorMessage.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports RestSharp.Authenticators
Imports System.Xml

Public Class BienBanProcess
    Inherits W_API

    Public Sub New(pBaseURL As String, pAPIUser As String, pAPIPass As String)
        MyBase.New(pBaseURL, pAPIUser, pAPIPass)
    End Sub
    Public Sub New(pBaseURL As String, basicAuthen As HttpBasicAuthenticator)
        MyBase.New(pBaseURL, basicAuthen)
    End Sub

    ''' <summary>
    ''' On success the payload is the decoded XML and the status names the parties already signed.
    ''' </summary>
    Public Function GetXML_ToSign(oid As String) As W_API_Result
        _action = "/api/bb/bb_hddt/get_xml"
        Dim rsStr = ""
        Dim signed_A As Boolean = False
        Dim signed_B As Boolean = False
        Dim bb_type As Int16 = 0 'chọn type scan
        ' check xem có gạch chéo không
        Dim oidParts = oid.Split("|"c)
        If oidParts.Length > 1 Then
            If oidParts(0).Length = 0 Then 'dùng private code
                oid = oidParts(1)
                bb_type = 1
            Else 'dùng tpcs
                oid = oidParts(0)
            End If
        End If

        Try
            Dim request As RestRequest = New RestRequest() With {
                .Method = Method.POST,
                .Resource = _action,
                .RequestFormat = DataFormat.Json
            }
            ' usePrivateCode is sent as the number 0 or 1, not as a boolean.
            Dim p As JObject = New JObject From {{"oid", oid}, {"usePrivateCode", bb_type}}
            Dim pstr = p.ToString
            request.AddParameter("application/json; charset=utf-8", pstr, ParameterType.RequestBody)
            'thực hiện việc gửi dữ liệu
            Dim response As RestResponse = _restClient.Execute(request)
            Dim sr = retString(response.Content)
            WriteLogs(True, "BienBanProcess/GetXML_ToSign", "RS:" & sr, CreateLogFile(LogType.INFO), False)
            If String.IsNullOrWhiteSpace(sr) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "", DateTime.MinValue, Nothing)
            End If
            Dim rs As JObject = JsonConvert.DeserializeObject(sr)
            ' A response needs both keys, and "data" must hold xmlContentBase64, signedA and
            ' signedB.
            If Not rs.ContainsKey("isSuccess") Or Not rs.ContainsKey("data") Then
                Return New W_API_Result(False, "Invalid RS", "Exception", DateTime.MinValue, Nothing)
            End If
            ' Runs before the success flag is checked, as in the other process classes.
            ExtractExtendData(rs)
            If retBoolean(rs.GetValue("isSuccess")) Then
                Dim rsData As JObject = rs.GetValue("data")
                Dim xmlContentBase64 = retString(rsData.GetValue("xmlContentBase64"))
                signed_A = retBoolean(rsData.GetValue("signedA"))
                signed_B = retBoolean(rsData.GetValue("signedB"))
                rsStr = DecodeBase64(xmlContentBase64)
            Else
                _errorMessage = retString(rs.GetValue("errorMessage"))
                Return New W_API_Result(False, _errorMessage, "ERROR", DateTime.MinValue, Nothing)
            End If

        Catch ex As Exception
            _errorMessage = GetExMsg(ex)
            Return New W_API_Result(False, _errorMessage, "Exception", DateTime.MinValue, Nothing)
        End Try
        ' If only A has signed the status is "A". If both have, it is "AB". If neither has, it is
        ' "".
        Dim signed As String = IIf(signed_A, "A", "") & IIf(signed_B, "B", "")
        'Return result
        Return New W_API_Result(True, rsStr, signed, _dateNow, Nothing)
    End Function
    ''' <summary>
    ''' A is 1 and B is 2, and All (3) is their sum. This file compares only against A and B.
    ''' </summary>
    Public Enum SignerParty
        None = 0
        A = 1
        B = 2
        All = 3
    End Enum
    ''' <summary>
    ''' signerParty picks the signing slot and the party letter sent to the server. Setting
    ''' signedParty to anything but None reuses the existing element Id. The success payload is
    ''' always "OK".
    ''' </summary>
    Public Function SignNPostXML(oid As String, xmlDoc As XmlDocument, signerToken As SignTokenEx, signerParty As SignerParty, Optional signedParty As SignerParty = SignerParty.None) As W_API_Result
        Dim result As String = ""
        ' Every value other than A, including None and All, is sent as party "B".
        Dim party As String = IIf(signerParty = SignerParty.A, "A", "B")
        ' The presence of a BBan root chooses content signing. Any other document falls to the
        ' tag-based whole-file signing below.
        If xmlDoc.SelectSingleNode("//BBan") IsNot Nothing Then
            'new method 3.0.1
            'việc ký nhiều biên bản cần thiết để tách biệt như kiểu signId
            Dim idSign = xmlDoc.SelectSingleNode("//BBan/DLBBan/SoBB").InnerText
            Dim mstNNTSign = xmlDoc.SelectSingleNode("//BBan/DLBBan/MST_A").InnerText
            Dim signedContentPath = "//BBan/DLBBan"
            Dim signingNodePath = "//BBan/DSCKS/BenA"
            ' A fresh random ID is used unless an earlier signature exists, as checked below.
            Dim signedNodeID As String = "bb-" & RandomStringByGuid().ToLower
            If signerParty = SignerParty.B Then
                mstNNTSign = xmlDoc.SelectSingleNode("//BBan/DLBBan/MST_B").InnerText
                signingNodePath = "//BBan/DSCKS/BenB"
            End If
            ' When another party has already signed, the Id attribute already on DLBBan replaces
            ' the random ID. If that attribute is absent, .Value throws outside the Try.
            If signedParty <> SignerParty.None Then
                signedNodeID = xmlDoc.SelectSingleNode(signedContentPath).Attributes("Id").Value
            End If
            ' The call matches BTHProcess's except that its first flag is False rather than True.
            ' A Nothing result means failure, with the reason in signerToken.message.
            Dim xmlSigned = signerToken.SignXmlContent(xmlDoc, _dateNow, signingNodePath, signedContentPath, signedNodeID, False, False, False)
            If xmlSigned Is Nothing Then
                _errorMessage = signerToken.message
                Return New W_API_Result(False, _errorMessage, "SIGN FAIL", DateTime.MinValue, Nothing)
            End If
            result = xmlSigned.InnerXml
        Else
            Dim signTag As String = IIf(signerParty = SignerParty.A, "seller", "buyer")
            ' The posted text is read from xmlDoc after this call, and the call's return value is
            ' not used.
            signerToken.SignXmlFile(xmlDoc, signTag, True, Nothing) 'Ký file xml
            result = xmlDoc.InnerXml
        End If
        Dim xmlB64 = EncodeBase64(result)
        Dim maBBan As String = ""
        _action = "/api/bb/bb_hddt/set_xml"
        Try
            Dim request As RestRequest = New RestRequest() With {
                .Method = Method.POST,
                .Resource = _action,
                .RequestFormat = DataFormat.Json
            }
            ' Same body as BTHProcess's, plus the "party" letter computed at the top of the
            ' method.
            Dim p As JObject = New JObject From {{"oid", oid}, {"xmlContentBase64", xmlB64}, {"appSignVersion", signatureVersion}, {"tokenSerial", signerToken.GetSerialNumber()}, {"party", party}}
            'b64 = UFT8 => b64
            Dim pstr = p.ToString
            request.AddParameter("application/json; charset=utf-8", pstr, ParameterType.RequestBody)
            'thực hiện việc gửi dữ liệu
            Dim response As RestResponse = _restClient.Execute(request)
            Dim sr = retString(response.Content)
            WriteLogs(True, "BienBanProcess/SignNPostXML", "RS:" & sr, CreateLogFile(LogType.INFO), False)
            If String.IsNullOrWhiteSpace(sr) Then
                _errorMessage = "Rs EMPTY"
                Return New W_API_Result(False, _errorMessage, "", DateTime.MinValue, Nothing)
            End If
            Dim rs As JObject = JsonConvert.DeserializeObject(sr)
            ' Only isSuccess matters here, and nothing from "data" is read.
            If Not rs.ContainsKey("isSuccess") Then
                Return New W_API_Result(False, "Invalid RS", "Exception", DateTime.MinValue, Nothing)
            End If
            ExtractExtendData(rs)
            If Not retBoolean(rs.GetValue("isSuccess")) Then
                Return New W_API_Result(False, retString(rs.GetValue("errorMessage")), "API RS FAIL", DateTime.MinValue, Nothing)
            End If
        Catch ex As Exception
            'Return result
            Return New W_API_Result(False, GetExMsg(ex), "Exception", DateTime.MinValue, Nothing)
        End Try
        ' Success carries the constant payload "OK" and no server data.
        Return New W_API_Result(True, "OK", "", DateTime.MinValue, Nothing)
    End Function

End Class
