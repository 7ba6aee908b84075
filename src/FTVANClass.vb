' Sends base64-encoded XML documents to a remote HTTP service through basic-auth REST calls, and
' turns the JSON reply into a success flag plus either a transaction code or an error message. The
' base class holds the connection settings, which InitData loads from a database config row, and
' it writes every exchange to log tables. Each subclass fixes its endpoint path in its constructor
' and supplies Post. The call order is: construct the object, set mst, call InitData so the REST
' client exists, then call Post, which logs the raw reply before parsing it. Two of the subclasses
' retry once through PostSecond when the first reply body is empty.
Imports RestSharp
Imports RestSharp.Authenticators
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports Newtonsoft.Json.Linq
Public Class FTVAN
    ''' <summary>
    ''' Filled only by InitData; until then these stay empty and _restClient stays Nothing, so any
    ''' Post that does not call InitData itself needs the caller to call it first.
    ''' </summary>
    Protected _baseURL As String = ""
    Protected _userName As String = ""
    Protected _password As String = ""

    Protected _restClient As RestClient
    ''' <summary>
    ''' Each subclass constructor sets this path. It is used as the request resource relative to
    ''' _baseURL and as the prefix of the log key in Log_Post and Log_PostFail.
    ''' </summary>
    Protected _action As String = ""
    ''' <summary>
    ''' Used as the first column of every log row and checked by most Post methods, so it should be
    ''' set before Post is called.
    ''' </summary>
    Public mst As String = ""
    Public cmpnID As String = ""
    ''' <summary>
    ''' Result returned by every Post. dataStr holds the transaction code on success and an error
    ''' text on failure. rawResponse holds the reply body or a fixed note when no body was parsed.
    ''' </summary>
    Public Class FTVAN_Result
        Public isSuccess As Boolean = True
        Public dataStr As String = ""
        Public rawResponse As String = ""
        Sub New()

        End Sub
        Sub New(p_isSuccess As Boolean, p_dataStr As String, Optional p_rawResponse As String = "")
            isSuccess = p_isSuccess
            dataStr = p_dataStr
            rawResponse = p_rawResponse
        End Sub
    End Class
    ''' <summary>
    ''' These ServicePointManager settings are process-wide, so creating any instance changes TLS
    ''' behaviour for every later HTTP connection in the application.
    ''' </summary>
    Public Sub New()
        'config security
        Net.ServicePointManager.Expect100Continue = True
        ' Assigning the value rather than OR-ing it in leaves TLS 1.2 as the only enabled
        ' protocol.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateRemoteCertificate)
    End Sub
    Public Sub InitData()
        ' DBHelpEx and its arguments come from elsewhere in the program; only its SelectQuery
        ' result is used here.
        Dim db As New DBHelpEx(Funtion.GetWinTVANDBConnStr, 36000, True)
        ' Reads the single config row whose IDName matches. Only the first row is used if there
        ' are several.
        Dim dtCfg = db.SelectQuery("Select * from Cfg_ConnTVANInfo where IDName='FPT'", Nothing, CommandType.Text).Tables(0)
        ' With no row, the method throws before any field is touched, so _restClient keeps its
        ' previous value, which is Nothing on a fresh object.
        If dtCfg.Rows.Count = 0 Then Throw New Exception("No config for FPT.TVAN found")
        _baseURL = dtCfg.Rows(0)("BaseLink")
        _userName = Util.DecryptNORSAVAN(dtCfg.Rows(0)("UserName"))
        _password = Util.DecryptNORSAVAN(dtCfg.Rows(0)("Password"))
        ' All three values must be non-empty. A missing base link or credential throws here
        ' instead of failing later during Execute.
        If String.IsNullOrEmpty(_baseURL) Or String.IsNullOrEmpty(_userName) Or String.IsNullOrEmpty(_password) Then Throw New Exception("Missing config for FPT.TVAN: baselink, connect info...")


        ' The client is rebuilt on every call, so calling InitData again picks up changed config.
        ' The authenticator attaches the decrypted credentials as a Basic header to every request
        ' sent through it.
        _restClient = New RestClient(_baseURL)
        _restClient.Authenticator = New HttpBasicAuthenticator(_userName, _password)
    End Sub

    ''' <summary>
    ''' Used as the TLS callback set in the constructor; a server certificate is accepted only when
    ''' .NET reports no policy errors at all.
    ''' </summary>
    Public Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Public Function GetAction() As String
        Return _action
    End Function

    ''' <summary>
    ''' Writes one row per reply. The key column is built as action:OIDlog:web, so action
    ''' "/hdon/cmahdon" with OIDlog "123" is stored as "/hdon/cmahdon:123:web". Single quotes in
    ''' mst, OIDlog and the payload are doubled for the SQL literal.
    ''' </summary>
    Public Sub Log_Post(ByVal dataBase64 As String, ByVal rawResponse As String, Optional ByVal OIDlog As String = "")
        ' The empty Catch swallows any logging failure, so a broken log never changes what Post
        ' returns.
        Try
            Dim ins As String = "exec FTVAN_Post_Logs_Ins '" & mst.Replace("'", "''") & "','" & _action & ":" & OIDlog.Replace("'", "''") & ":web" & "','" & dataBase64.Replace("'", "''") & "',N'" & Funtion.SafeSqlStr(rawResponse, True) & "'"
            Dim iCount As Integer = 0
            Funtion.ConnectSQL_SR.setData(ins, Funtion.strCn_NORVARIA, True, iCount)

        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Same layout as Log_Post, but it goes to the failure procedure and the caller passes a note
    ''' in place of the raw reply.
    ''' </summary>
    Public Sub Log_PostFail(ByVal dataBase64 As String, ByVal rawResponse As String, Optional ByVal OIDlog As String = "")
        Try
            Dim ins As String = "exec FTVAN_POST_LogsFail_Ins '" & mst.Replace("'", "''") & "','" & _action & ":" & OIDlog.Replace("'", "''") & ":web" & "','" & dataBase64.Replace("'", "''") & "',N'" & Funtion.SafeSqlStr(rawResponse, True) & "'"
            Dim iCount As Integer = 0
            Funtion.ConnectSQL_SR.setData(ins, Funtion.strCn_NORVARIA, True, iCount)

        Catch
        End Try
    End Sub
End Class

''' <summary>
''' Posts to /hdon/cmahdon. Post makes the first attempt and hands over to PostSecond only when the
''' reply body is empty.
''' </summary>
Public Class FTVAN_Post_CapMaHD
    Inherits FTVAN
    Sub New()
        _action = "/hdon/cmahdon"
    End Sub

    ''' <summary>
    ''' The first attempt. An empty reply falls through to PostSecond. A non-JSON reply or a thrown
    ''' exception returns a failure at once with no retry.
    ''' </summary>
    Public Function Post(ByVal base64Data As String, Optional ByVal OIDlog As String = "") As FTVAN_Result
        ' When mst equals one of these two values, nothing is sent and a failed result is
        ' returned. The same check is repeated in PostSecond and in most other Post methods.
        Dim lstMst() As String = New String() {"3603793523", "0312671405"}
        If lstMst.Contains(mst) Then
            Return New FTVAN_Result(False, "MST -TESTING", "no post request tvan")
        End If
        Try
            Dim request = New RestRequest With {
                .Method = Method.POST,
                .Resource = _action,
                .RequestFormat = DataFormat.Json
            }

            Dim jsonObjInput As JObject = New JObject

            ' The request body is a JSON object with the single field base64XML; the payload is
            ' sent as given and is not checked or encoded here.
            jsonObjInput.Add("base64XML", base64Data)
            Dim jsonStringPayload As String = jsonObjInput.ToString()
            request.AddParameter("application/json; charset=utf-8", jsonStringPayload, ParameterType.RequestBody)
            'response execute
            Dim response As RestResponse = _restClient.Execute(request)

            ' retString maps a Nothing body to "", so a connection failure that leaves Content
            ' empty is handled by the retry branch below.
            Dim valRaw As String = retString(response.Content)
            ' Logging comes before parsing, so the raw reply is stored even when the parse that
            ' follows fails.
            Log_Post(base64Data, valRaw, OIDlog)

            If valRaw <> "" Then
                'json respose message
                Try
                    ' DeserializeObject returns Object. A JSON array fails the conversion to
                    ' JObject, and the text "null" yields Nothing, so GetValue throws. Both cases
                    ' land in the Catch below.
                    Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(valRaw)

                    ' maGDich takes precedence: if it is present, the call counts as a success
                    ' even when a message field is also present.
                    If jsonObjRes.GetValue("maGDich") IsNot Nothing Then
                        Return New FTVAN_Result(True, jsonObjRes.GetValue("maGDich").ToString, response.Content)
                    Else
                        If jsonObjRes.GetValue("message") IsNot Nothing Then
                            Return New FTVAN_Result(False, jsonObjRes.GetValue("message").ToString, response.Content)
                        Else
                            Return New FTVAN_Result(False, "Return invalid format", response.Content)
                        End If
                    End If
                Catch ex As Exception
                    Log_PostFail(base64Data, "Lổi truyền nhận lần 1. " & ex.Message, OIDlog)
                    Return New FTVAN_Result(False, ex.Message, valRaw)
                End Try

            Else
                ' Only an empty body leads to the second attempt. Its result, success or failure,
                ' is returned unchanged.
                Log_PostFail(base64Data, "Lần 1 TVAN không phản hồi.... truyền tiếp lần 2 ...", OIDlog)
                Return PostSecond(base64Data, OIDlog)
            End If

        Catch ex As Exception
            Log_PostFail(base64Data, "Lổi truyền nhận lần 1. " & ex.Message, OIDlog)
            Return New FTVAN_Result(False, ex.Message, "Lổi truyền nhận")
        End Try

    End Function

    ''' <summary>
    ''' The second and last attempt. It repeats the same request, and an empty reply this time ends
    ''' in a failure result instead of another retry.
    ''' </summary>
    Public Function PostSecond(ByVal base64Data As String, Optional ByVal OIDlog As String = "") As FTVAN_Result
        Dim lstMst() As String = New String() {"3603793523", "0312671405"}
        If lstMst.Contains(mst) Then
            Return New FTVAN_Result(False, "MST -TESTING", "no post request tvan")
        End If
        Try
            Dim request = New RestRequest With {
                .Method = Method.POST,
                .Resource = _action,
                .RequestFormat = DataFormat.Json
            }

            Dim jsonObjInput As JObject = New JObject

            jsonObjInput.Add("base64XML", base64Data)
            Dim jsonStringPayload As String = jsonObjInput.ToString()
            request.AddParameter("application/json; charset=utf-8", jsonStringPayload, ParameterType.RequestBody)
            'response execute
            Dim response As RestResponse = _restClient.Execute(request)

            Dim valRaw As String = retString(response.Content)
            Log_Post(base64Data, valRaw, OIDlog)

            If valRaw <> "" Then
                'json respose message
                Try
                    Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(valRaw)

                    If jsonObjRes.GetValue("maGDich") IsNot Nothing Then
                        Return New FTVAN_Result(True, jsonObjRes.GetValue("maGDich").ToString, response.Content)
                    Else
                        If jsonObjRes.GetValue("message") IsNot Nothing Then
                            Return New FTVAN_Result(False, jsonObjRes.GetValue("message").ToString, response.Content)
                        Else
                            Return New FTVAN_Result(False, "Return invalid format", response.Content)
                        End If
                    End If
                Catch ex As Exception
                    Log_PostFail(base64Data, "Lổi truyền nhận lần 2. " & ex.Message, OIDlog)
                    Return New FTVAN_Result(False, ex.Message, valRaw)
                End Try

            Else
                Log_PostFail(base64Data, "Lổi truyền nhận lần 2. TVAN không có phản hồi", OIDlog)
                ' dataStr carries a user-facing error text, and rawResponse carries a fixed note
                ' because there was no body to keep.
                Return New FTVAN_Result(False, "Hệ thống truyền TCT không phản hồi kết quả", "Lổi truyền nhận")
            End If

        Catch ex As Exception
            Log_PostFail(base64Data, "Lổi truyền nhận lần 2. " & ex.Message, OIDlog)
            Return New FTVAN_Result(False, ex.Message, "Lổi truyền nhận")
        End Try
    End Function
    ''' <summary>
    ''' Returns "" for Nothing or DBNull and ToString for anything else. For example, Nothing gives
    ''' "" and "{}" gives "{}".
    ''' </summary>
    Function retString(ByVal ValStr) As String
        Dim val As String = ""
        If ValStr IsNot Nothing Then
            If IsDBNull(ValStr) = False Then
                val = ValStr.ToString
            Else
                val = ""
            End If
        Else
            Return ""
        End If
        Return val
    End Function
End Class
''' <summary>
''' Posts to /hdon/hdonkma using the same two-attempt flow as FTVAN_Post_CapMaHD, except that
''' rawResponse is filled from valRaw.
''' </summary>
Public Class FTVAN_Post_HD_KCoMa
    Inherits FTVAN
    Sub New()
        _action = "/hdon/hdonkma"
    End Sub

    Public Function Post(ByVal base64Data As String, Optional ByVal OIDlog As String = "") As FTVAN_Result
        Dim lstMst() As String = New String() {"3603793523", "0312671405"}
        If lstMst.Contains(mst) Then
            Return New FTVAN_Result(False, "MST -TESTING", "no post request tvan")
        End If
        Try
            Dim request = New RestRequest With {
                .Method = Method.POST,
                .Resource = _action,
                .RequestFormat = DataFormat.Json
            }

            Dim jsonObjInput As JObject = New JObject

            jsonObjInput.Add("base64XML", base64Data)
            Dim jsonStringPayload As String = jsonObjInput.ToString()
            request.AddParameter("application/json; charset=utf-8", jsonStringPayload, ParameterType.RequestBody)
            'response execute
            Dim response As RestResponse = _restClient.Execute(request)

            Dim valRaw As String = retString(response.Content)
            Log_Post(base64Data, valRaw, OIDlog)

            If valRaw <> "" Then
                'json respose message
                Try
                    Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(valRaw)

                    If jsonObjRes.GetValue("maGDich") IsNot Nothing Then
                        Return New FTVAN_Result(True, jsonObjRes.GetValue("maGDich").ToString, valRaw)
                    Else
                        If jsonObjRes.GetValue("message") IsNot Nothing Then
                            Return New FTVAN_Result(False, jsonObjRes.GetValue("message").ToString, valRaw)
                        Else
                            Return New FTVAN_Result(False, "Return invalid format", valRaw)
                        End If
                    End If
                Catch ex As Exception
                    Log_PostFail(base64Data, "Lổi truyền nhận lần 1. " & ex.Message, OIDlog)
                    Return New FTVAN_Result(False, ex.Message, valRaw)
                End Try

            Else
                Log_PostFail(base64Data, "Lần 1 TVAN không phản hồi.... truyền tiếp lần 2 ...", OIDlog)
                ' Only an empty body leads to the second attempt.
                Return PostSecond(base64Data, OIDlog)
            End If

        Catch ex As Exception
            Log_PostFail(base64Data, "Lổi truyền nhận lần 1. " & ex.Message, OIDlog)
            Return New FTVAN_Result(False, ex.Message, "Lổi truyền nhận")
        End Try

    End Function

    ''' <summary>
    ''' The final attempt for this endpoint. It does not retry again when the reply is empty.
    ''' </summary>
    Public Function PostSecond(ByVal base64Data As String, Optional ByVal OIDlog As String = "") As FTVAN_Result
        Dim lstMst() As String = New String() {"3603793523", "0312671405"}
        If lstMst.Contains(mst) Then
            Return New FTVAN_Result(False, "MST -TESTING", "no post request tvan")
        End If
        Try
            Dim request = New RestRequest With {
                .Method = Method.POST,
                .Resource = _action,
                .RequestFormat = DataFormat.Json
            }

            Dim jsonObjInput As JObject = New JObject

            jsonObjInput.Add("base64XML", base64Data)
            Dim jsonStringPayload As String = jsonObjInput.ToString()
            request.AddParameter("application/json; charset=utf-8", jsonStringPayload, ParameterType.RequestBody)
            'response execute
            Dim response As RestResponse = _restClient.Execute(request)

            Dim valRaw As String = retString(response.Content)
            Log_Post(base64Data, valRaw, OIDlog)

            If valRaw <> "" Then
                'json respose message
                Try
                    Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(valRaw)

                    If jsonObjRes.GetValue("maGDich") IsNot Nothing Then
                        Return New FTVAN_Result(True, jsonObjRes.GetValue("maGDich").ToString, valRaw)
                    Else
                        If jsonObjRes.GetValue("message") IsNot Nothing Then
                            Return New FTVAN_Result(False, jsonObjRes.GetValue("message").ToString, valRaw)
                        Else
                            Return New FTVAN_Result(False, "Return invalid format", valRaw)
                        End If
                    End If
                Catch ex As Exception
                    Log_PostFail(base64Data, "Lổi truyền nhận lần 2. " & ex.Message, OIDlog)
                    Return New FTVAN_Result(False, ex.Message, valRaw)
                End Try

            Else
                Log_PostFail(base64Data, "Lổi truyền nhận lần 2. TVAN không có phản hồi", OIDlog)
                Return New FTVAN_Result(False, "Hệ thống truyền TCT không phản hồi kết quả", "Lổi truyền nhận")
            End If

        Catch ex As Exception
            Log_PostFail(base64Data, "Lổi truyền nhận lần 2. " & ex.Message, OIDlog)
            Return New FTVAN_Result(False, ex.Message, "Lổi truyền nhận")
        End Try
    End Function
    ''' <summary>
    ''' Same helper as in FTVAN_Post_CapMaHD: Nothing and DBNull become "".
    ''' </summary>
    Function retString(ByVal ValStr) As String
        Dim val As String = ""
        If ValStr IsNot Nothing Then
            If IsDBNull(ValStr) = False Then
                val = ValStr.ToString
            Else
                val = ""
            End If
        Else
            Return ""
        End If
        Return val
    End Function
End Class
''' <summary>
''' Posts to /hdon/bthhdon in a single attempt. Unlike the other Post methods, it loads the config
''' itself first.
''' </summary>
Public Class FTVAN_Post_BangTongHop
    Inherits FTVAN
    Sub New()
        _action = "/hdon/bthhdon"
    End Sub

    Public Function Post(ByVal base64Data As String) As FTVAN_Result
        ' InitData runs on every call, so each Post re-reads the config row and builds a fresh
        ' client. A missing config throws out of Post, because this call is outside any Try.
        Call InitData()

        Dim lstMst() As String = New String() {"3603793523", "0312671405"}
        If lstMst.Contains(mst) Then
            Return New FTVAN_Result(False, "MST -TESTING", "no post request tvan")
        End If
        ' Request building and Execute are not wrapped in Try here, so any exception they raise
        ' reaches the caller instead of a failure result.
        Dim request = New RestRequest With {
           .Method = Method.POST,
           .Resource = _action,
           .RequestFormat = DataFormat.Json
       }

        Dim jsonObjInput As JObject = New JObject

        jsonObjInput.Add("base64XML", base64Data)
        Dim jsonStringPayload As String = jsonObjInput.ToString()
        request.AddParameter("application/json; charset=utf-8", jsonStringPayload, ParameterType.RequestBody)
        'response execute
        Dim response As RestResponse = _restClient.Execute(request)

        Dim valRaw As String = response.Content
        ' An empty body becomes a marker so the log row is never blank. For example, no body plus
        ' an ErrorException message "timeout" gives "<res_empty> Exception: timeout".
        If String.IsNullOrEmpty(valRaw) Then
            valRaw = "<res_empty>"
            If response.ErrorException IsNot Nothing AndAlso Not String.IsNullOrEmpty(response.ErrorException.Message) Then
                valRaw = valRaw & " Exception: " & response.ErrorException.Message
            End If
        End If
        ' Called without OIDlog, so the key column ends as action::web.
        Log_Post(base64Data, valRaw)
        Try

            'json respose message
            Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(valRaw)

            If jsonObjRes.GetValue("maGDich") IsNot Nothing Then
                Return New FTVAN_Result(True, jsonObjRes.GetValue("maGDich").ToString, valRaw)
            Else
                If jsonObjRes.GetValue("message") IsNot Nothing Then
                    Return New FTVAN_Result(False, jsonObjRes.GetValue("message").ToString, valRaw)
                Else
                    Return New FTVAN_Result(False, "Return invalid format", valRaw)
                End If
            End If
        Catch ex As Exception
            Return New FTVAN_Result(False, ex.Message, valRaw)
        End Try
    End Function
End Class
''' <summary>
''' Posts to /tbao/tbaonnt/tbaossot in a single attempt. It does not call InitData, so the caller
''' must do so first.
''' </summary>
Public Class FTVAN_Post_TBaoSaiSot
    Inherits FTVAN
    Sub New()
        _action = "/tbao/tbaonnt/tbaossot"
    End Sub

    Public Function Post(ByVal base64Data As String) As FTVAN_Result
        Dim lstMst() As String = New String() {"3603793523", "0312671405"}
        If lstMst.Contains(mst) Then
            Return New FTVAN_Result(False, "MST -TESTING", "no post request tvan")
        End If
        Dim request = New RestRequest With {
            .Method = Method.POST,
            .Resource = _action,
            .RequestFormat = DataFormat.Json
        }

        Dim jsonObjInput As JObject = New JObject

        jsonObjInput.Add("base64XML", base64Data)
        Dim jsonStringPayload As String = jsonObjInput.ToString()
        request.AddParameter("application/json; charset=utf-8", jsonStringPayload, ParameterType.RequestBody)
        'response execute
        Dim response As RestResponse = _restClient.Execute(request)

        ' Empty replies get the same "<res_empty>" marker as in FTVAN_Post_BangTongHop, optionally
        ' followed by the transport exception message.
        Dim valRaw As String = response.Content
        If String.IsNullOrEmpty(valRaw) Then
            valRaw = "<res_empty>"
            If response.ErrorException IsNot Nothing AndAlso Not String.IsNullOrEmpty(response.ErrorException.Message) Then
                valRaw = valRaw & " Exception: " & response.ErrorException.Message
            End If
        End If
        Log_Post(base64Data, valRaw)

        'json respose message
        Try
            ' Parse errors, including those caused by the marker, are turned into a failure result
            ' that carries the exception message.
            Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(valRaw)

            If jsonObjRes.GetValue("maGDich") IsNot Nothing Then
                Return New FTVAN_Result(True, jsonObjRes.GetValue("maGDich").ToString, valRaw)
            Else
                If jsonObjRes.GetValue("message") IsNot Nothing Then
                    Return New FTVAN_Result(False, jsonObjRes.GetValue("message").ToString, valRaw)
                Else
                    Return New FTVAN_Result(False, "Return invalid format", valRaw)
                End If
            End If
        Catch ex As Exception
            Return New FTVAN_Result(False, ex.Message, valRaw)
        End Try
    End Function
End Class
''' <summary>
''' Posts to /dkyhddt/dkysdung in a single attempt. It needs InitData beforehand and has no mst
''' check, so every call sends the request.
''' </summary>
Public Class FTVAN_DK_TK_01
    Inherits FTVAN
    Sub New()
        _action = "/dkyhddt/dkysdung"
    End Sub

    Public Function Post(ByVal base64Data As String) As FTVAN_Result
        Dim request = New RestRequest With {
            .Method = Method.POST,
            .Resource = _action,
            .RequestFormat = DataFormat.Json
        }

        Dim jsonObjInput As JObject = New JObject

        jsonObjInput.Add("base64XML", base64Data)
        Dim jsonStringPayload As String = jsonObjInput.ToString()
        request.AddParameter("application/json; charset=utf-8", jsonStringPayload, ParameterType.RequestBody)
        'response execute
        Dim response As RestResponse = _restClient.Execute(request)

        ' An empty reply becomes "<res_empty>", plus " Exception: " and the message when the
        ' transport reported one. The marker is logged and then fails parsing.
        Dim valRaw As String = response.Content
        If String.IsNullOrEmpty(valRaw) Then
            valRaw = "<res_empty>"
            If response.ErrorException IsNot Nothing AndAlso Not String.IsNullOrEmpty(response.ErrorException.Message) Then
                valRaw = valRaw & " Exception: " & response.ErrorException.Message
            End If
        End If
        Log_Post(base64Data, valRaw)
        Try

            'json respose message
            Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(valRaw)

            ' Success is decided only by the presence of maGDich. Its string form becomes dataStr,
            ' and the whole reply is kept as rawResponse.
            If jsonObjRes.GetValue("maGDich") IsNot Nothing Then
                Return New FTVAN_Result(True, jsonObjRes.GetValue("maGDich").ToString, valRaw)
            Else
                If jsonObjRes.GetValue("message") IsNot Nothing Then
                    Return New FTVAN_Result(False, jsonObjRes.GetValue("message").ToString, valRaw)
                Else
                    Return New FTVAN_Result(False, "Return invalid format", valRaw)
                End If
            End If
        Catch ex As Exception
            Return New FTVAN_Result(False, ex.Message, valRaw)
        End Try
    End Function
End Class
