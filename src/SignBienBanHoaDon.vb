Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


''' <summary>
''' Processes queued post_bienban_*.log job files. Each file is decrypted and split into fields. For
''' a "bienban" job, the service is asked how many signing requests are pending, and SignBienBan
''' then fetches, signs and posts them back in batches. One _signerToken is created per instance and
''' reused by every job in a run.
''' </summary>
Public Class SignBienBanHoaDon

    Public _cmpnID As String
    ''' <summary>
    ''' _baseURL and the two credentials are used by every REST call in this class.
    ''' SignClientBienBan_v20 assigns them only under one condition, so otherwise they must be set
    ''' before it runs.
    ''' </summary>
    Public _baseURL As String
    Public _authenUserEctr As String
    Public _authenPasswordEctr As String

    ''' <summary>
    ''' Holds the signing certificate chosen by SelectTokenForMerchant for the current job's tax
    ''' code. SignXml_BienBan signs with it.
    ''' </summary>
    Private _signerToken As SignTokenEx

    Sub New()
        _signerToken = New SignTokenEx
    End Sub
    Public Sub SignClientBienBan_v20()
        Try

            Dim actkey = ""
            ' Jobs are read from the DATA folder beside the executing assembly. If that folder is
            ' missing, GetFiles throws, and the outer Catch ends the whole run.
            Dim appDirectory As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
            Dim savePath = appDirectory & "\DATA"

            Dim filter = "post_bienban_*.log"
            Dim lstFileLog As String() = IO.Directory.GetFiles(savePath, filter)
            For Each fFullname As String In lstFileLog
                If IO.File.Exists(fFullname) = True Then
                    Dim dataEncrypted As String = ""
                    Dim dataDecrypted As String = ""
                    Try
                        'Load data file
                        Util.WriteLogs(True, "BIENBAN | LoadDataFile START", fFullname, Util.CreateLogFile(Util.LogType.INFO), True)
                        ' After a successful read and decrypt, the job is copied to .log.done and
                        ' removed. Later Delete calls on fFullname therefore find nothing, and
                        ' File.Delete does not throw for a missing file.
                        dataEncrypted = IO.File.ReadAllText(fFullname)
                        dataDecrypted = Util.DecryptNORSAVAN(dataEncrypted, actkey)

                        'Backup file
                        IO.File.Copy(fFullname, fFullname.Replace(".log", ".log.done"))
                        IO.File.Delete(fFullname)
                    Catch ex As Exception
                        ' If a .log.done of the same name already exists, Copy throws and the job
                        ' is dropped here.
                        Util.WriteLogs(False, "LoadDataFile", "LoadDataFile error:" & dataEncrypted.ToString & " - " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
                        IO.File.Delete(fFullname)
                        Continue For
                    End Try

                    ' Field positions are 0 type, 1 party, 2 tax code, 3 section id, 4 private
                    ' code, 5–7 SQL server, user and password, and 8–10 user, password and cmpnid.
                    ' At least 11 fields are required, and extra ones are ignored.
                    Dim arrLine As String() = dataDecrypted.Split(";")

                    'OID
                    If arrLine.Length < 11 Then
                        Util.WriteLogs(False, "LoadDataFile", "Missing partition data (only " & arrLine.Length & " / 11 fields", Util.CreateLogFile(Util.LogType.ERROR), True)
                        IO.File.Delete(fFullname)
                        Continue For
                    End If

                    Dim l_type As String = arrLine(0)
                    'Loại bỏ, chỉ xử lý BIENBAN/
                    If l_type.ToLower <> "bienban" Then
                        IO.File.Delete(fFullname)
                        Continue For
                    End If
                    Dim l_partyly As String = arrLine(1)
                    Dim taxcodeToSign As String = arrLine(2)
                    Dim l_sectionid As String = arrLine(3)
                    Dim l_privatecode As String = arrLine(4)

                    Dim l_servername As String = arrLine(5)
                    Dim l_userconnect As String = arrLine(6)
                    Dim l_passconnect As String = arrLine(7)

                    ' This connection string is used only by the signed-request check in
                    ' SignXml_BienBan.
                    Dim pstrCN As String = "Data Source=" & l_servername.Trim() & ";Initial Catalog=NorsavanControlNORVARIA; User Id= " & l_userconnect.Trim() & "; Password=" & l_passconnect.Trim() & ";"

                    Dim u_user As String = arrLine(8)
                    Dim u_pass As String = arrLine(9)
                    Dim u_cmpnid As String = arrLine(10)
                    ' Fields 8–10 are joined with "|-|" and re-encrypted. The result is sent as
                    ' "store" on every request for this job.
                    Dim strEncrypted As String = Util.EncryptNORSAVAN(u_user & "|-|" & u_pass & "|-|" & u_cmpnid, actkey)

                    ' When this condition holds, the endpoint and credentials are overwritten.
                    ' Otherwise the earlier values stay, and an override also persists for later
                    ' jobs in the same run.
                    If (l_servername.Contains("172.22.20.43") = True) Or (taxcodeToSign = "3701842391") Then
                        '.43
                        _baseURL = "http://172.22.20.43"
                        _authenUserEctr = "sys-register"
                        _authenPasswordEctr = "<PASSWORD>"

                    End If


                    ' With an empty tax code nothing is signed, and the file is simply deleted
                    ' below.
                    If taxcodeToSign <> "" Then
                        Dim retSign As String = ""

                        ' If no certificate matches the tax code, the job is logged and discarded
                        ' without contacting the service.
                        If _signerToken.SelectTokenForMerchant(taxcodeToSign, "", False, "") = False Then
                            _signerToken.TaxNumber = "" 'Dummy fill in NewRequest
                            Util.WriteLogs(False, "SelectTokenForMerchant", "Không xác định CKS: " & taxcodeToSign, Util.CreateLogFile(Util.LogType.ERROR), True)
                            IO.File.Delete(fFullname)
                            Continue For
                        End If

                        Dim _param As New JObject From {{"taxcode", taxcodeToSign}, {"party", l_partyly}, {"sectionid", l_sectionid}, {"privateCode", l_privatecode}, {"type", l_type}, {"store", strEncrypted}}
                        Dim rq = _param.ToString
                        Dim oReq As New RestSharp.RestRequest With {
                            .Method = RestSharp.Method.POST,
                            .Resource = "/api/bienban/get_request_counter",
                            .RequestFormat = RestSharp.DataFormat.Json
                        }
                        oReq.AddParameter("application/json; charset=utf-8", rq, RestSharp.ParameterType.RequestBody)

                        Dim restclient As New RestSharp.RestClient(_baseURL) With {
                                .Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_authenUserEctr, _authenPasswordEctr)
                            }
                        Dim oRes As RestSharp.RestResponse = restclient.Execute(oReq)
                        Try
                            Dim jsonObj = CType(JsonConvert.DeserializeObject(oRes.Content), JObject)
                            ' Json.NET renders a boolean true token as "True", which matches
                            ' True.ToString. A JSON false, or a missing isSuccess (which throws
                            ' and is caught), does not reach signing.
                            If jsonObj.GetValue("isSuccess").ToString = True.ToString Then
                                ' "data" is re-parsed from its text, so it must be an object
                                ' holding "total". A non-numeric total throws in Integer.Parse and
                                ' is logged below.
                                Dim jsonData = CType(JsonConvert.DeserializeObject(jsonObj.GetValue("data").ToString), JObject)
                                Dim total = Integer.Parse(jsonData.GetValue("total").Value(Of String)().ToString())
                                ' Signing starts only when the counter reports at least one
                                ' pending request.
                                If total > 0 Then
                                    retSign = SignBienBan(l_partyly, taxcodeToSign, l_sectionid, l_privatecode, strEncrypted, pstrCN)
                                End If
                            Else
                                Util.WriteLogs(False, "/api/bienban/get_request_counter ", "RESPONSE FAIL: " & jsonObj.GetValue("errorMessage").ToString & vbNewLine & "Response RAW: " & oRes.Content, Util.CreateLogFile(Util.LogType.RESPONSE), False)
                            End If
                        Catch ex As Exception
                            Util.WriteLogs(False, "/api/bienban/get_request_counter", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
                        End Try
                    End If

                End If


                IO.File.Delete(fFullname)
            Next
        Catch ex As Exception
            ' An exception outside the per-file handling stops all remaining files in this run.
            Util.WriteLogs(False, "/api/bienban/get_request_counter", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
    End Sub

    ''' <summary>
    ''' Repeats fetch, sign and post until the fetch yields no items ("NOTHING"), a signature check
    ''' fails (that message, e.g. "FAIL"), or any post in a batch fails ("FAIL"). The loop depends
    ''' on the service eventually returning an empty batch. Exceptions end it with "NOTHING".
    ''' </summary>
    Private Function SignBienBan(party As String, taxcodeToSign As String, sessID As String, privateCode As String, serConEnc As String, pstrCn As String) As String
        Try
            Util.WriteLogs(True, "SignBienBan", "SignBienBan begin: " & taxcodeToSign, Util.CreateLogFile(Util.LogType.DEBUG), False)
            Do While True
                Dim invcList As List(Of InvContent) = GetBienBanContent(party, taxcodeToSign, sessID, privateCode, serConEnc)
                If invcList Is Nothing OrElse invcList.Count = 0 Then Return "NOTHING"
                Dim postFailed As Boolean = False
                For Each invc As InvContent In invcList
                    Dim xmlCont As String = invc.xmlContent
                    ' xmlCont is passed ByRef and replaced with the signed XML, which is what gets
                    ' posted. invcCode goes in as the privateCode argument, which names the temp
                    ' file and keys the database check.
                    Dim msg As String = SignXml_BienBan(xmlCont, taxcodeToSign, invc.invcCode, invc.signID, sessID, pstrCn)
                    ' A signing failure stops the run at once, leaving later items unposted. A
                    ' post failure only marks the batch, and the remaining items are still
                    ' processed.
                    If msg.ToUpper <> "OK" Then
                        Return msg
                    End If

                    If PostBienBanContent(xmlCont, taxcodeToSign, serConEnc, party) = True Then
                        Util.WriteLogs(True, "SignBienBan", "Sign " & invc.invcCode & " OK", Util.CreateLogFile(Util.LogType.INFO), False)
                    Else
                        postFailed = True
                    End If
                Next
                If postFailed Then Return "FAIL"

            Loop
        Catch ex As Exception
            Util.WriteLogs(False, "SignBienBan", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            Return "NOTHING"
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when errorMessage is "EMPTY", when isSuccess is not "True", or on any
    ''' exception. A reply without errorMessage makes GetValue return Nothing, and the ToString
    ''' NullReference is caught and logged here.
    ''' </summary>
    Private Function GetBienBanContent(party As String, taxcodeToSign As String, sessID As String, privateCode As String, serConEnc As String) As List(Of InvContent)
        Dim _param As New JObject From {{"taxcode", taxcodeToSign}, {"type", "bienban"}, {"sectionid", sessID}, {"privateCode", privateCode}, {"party", party}, {"store", serConEnc}}
        Dim rq = _param.ToString
        Dim oReq As New RestSharp.RestRequest With {
            .Method = RestSharp.Method.POST,
            .Resource = "/api/bienban/get_request_sign",
            .RequestFormat = RestSharp.DataFormat.Json
        }
        oReq.AddParameter("application/json; charset=utf-8", rq, RestSharp.ParameterType.RequestBody)

        Dim restclient As New RestSharp.RestClient(_baseURL) With {
            .Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_authenUserEctr, _authenPasswordEctr)
        }
        Dim oRes As RestSharp.RestResponse = restclient.Execute(oReq)
        Try
            Dim jsonObj = CType(JsonConvert.DeserializeObject(oRes.Content), JObject)
            If jsonObj.GetValue("errorMessage").ToString = "EMPTY" Then Return Nothing
            If jsonObj.GetValue("isSuccess").ToString = True.ToString Then
                ' "data" must be a JSON array of objects, since the For Each cast to JObject
                ' throws otherwise.
                Dim jsonData = CType(JsonConvert.DeserializeObject(jsonObj.GetValue("data").ToString), JArray)
                Dim lsReturn = New List(Of InvContent)
                For Each jItem As JObject In jsonData
                    Dim invcItem As New InvContent(jItem.GetValue("invContent").ToString, jItem.GetValue("referenceID").ToString, jItem.GetValue("privateCode").ToString, jItem.GetValue("party").ToString, "")
                    ' Party "a" in any case signs as "seller", and every other value signs as
                    ' "buyer".
                    If jItem.GetValue("party").ToString.ToLower = "a" Then
                        invcItem.signID = "seller"
                    Else
                        invcItem.signID = "buyer"
                    End If
                    lsReturn.Add(invcItem)
                Next

                Return lsReturn
            Else
                Util.WriteLogs(False, "GetBienBanContent", jsonObj.GetValue("errorMessage").ToString & vbNewLine & "Response RAW: " & oRes.Content, Util.CreateLogFile(Util.LogType.ERROR), False)
            End If
        Catch ex As Exception
            Util.WriteLogs(False, "GetBienBanContent", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Writes the XML to temp\&lt;safe privateCode&gt;.xml, reloads it with whitespace preserved,
    ''' and signs the loaded document in place with the signID role. When CreateSafeStr yields an
    ''' empty name, a timestamp name is used instead.
    ''' </summary>
    Private Function SignXml_BienBan(ByRef xmlContent As String, customerTaxCode As String, privateCode As String, Optional signID As String = "buyer", Optional SessID As String = "", Optional pstrCN As String = "") As String
        Dim fileName As String = Util.CreateSafeStr(privateCode)
        If fileName = "" Then fileName = Date.Now.ToString("yyyyMMddHis")

        Dim tempPath As String = IO.Path.Combine(Application.StartupPath, "temp")
        IO.Directory.CreateDirectory(tempPath)
        tempPath = IO.Path.Combine(tempPath, fileName & ".xml")
        IO.File.WriteAllText(tempPath, xmlContent)
        Dim xmlDoc As New Xml.XmlDocument()
        xmlDoc.PreserveWhitespace = True
        xmlDoc.Load(tempPath)
        _signerToken.SignXmlFile(xmlDoc, signID, True, Nothing)

        Dim dt As DataTable = Nothing
        ' The signed document is kept only if EMin_Request_Sign, reached through the job's
        ' connection string, has a row for this PrivateCode and SectionID. Otherwise "FAIL" is
        ' returned and xmlContent keeps its unsigned text.
        Dim sqlCheckSigned As String = "select top(1) 1 as Valu from EMin_Request_Sign with(nolock) where PrivateCode ='" & SafeSqlStr(privateCode, True) & "' and SectionID='" & SafeSqlStr(SessID, True) & "'"
        dt = ConnectSQL_SR.getData(sqlCheckSigned, pstrCN, True)
        If dt.Rows.Count <> 0 Then
            xmlDoc.Save(tempPath)
            ' Reading back the saved file makes the returned string exactly what was written to
            ' disk.
            xmlContent = IO.File.ReadAllText(tempPath)
            Return "OK"
        Else
            Return "FAIL"
        End If

    End Function
    ''' <summary>
    ''' Returns True only when isSuccess renders as "True". A non-JSON body, a missing key or a
    ''' network error all end in the Catch and return False.
    ''' </summary>
    Private Function PostBienBanContent(xmlContent As String, taxcodeToSign As String, serConEnc As String, party As String) As Boolean
        Try
            Dim _param As New JObject From {{"invContent", xmlContent}, {"taxcode", taxcodeToSign}, {"type", "bienban"}, {"party", party}, {"store", serConEnc}}
            Dim rq = _param.ToString
            Dim oReq As New RestSharp.RestRequest With {
                .Method = RestSharp.Method.POST,
                .Resource = "api/bienban/post_signed_inv",
                .RequestFormat = RestSharp.DataFormat.Json
            }
            oReq.AddParameter("application/json; charset=utf-8", rq, RestSharp.ParameterType.RequestBody)

            Dim restclient As New RestSharp.RestClient(_baseURL) With {
                .Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_authenUserEctr, _authenPasswordEctr)
            }
            Dim oRes As RestSharp.RestResponse = restclient.Execute(oReq)
            Dim jsonObj = CType(JsonConvert.DeserializeObject(oRes.Content), JObject)
            If jsonObj.GetValue("isSuccess").ToString = True.ToString Then
                Return True
            Else
                Util.WriteLogs(False, "PostBienBanContent", jsonObj.GetValue("errorMessage").ToString & vbNewLine & "Response RAW: " & oRes.Content, Util.CreateLogFile(Util.LogType.ERROR), False)
                Return False
            End If
        Catch ex As Exception
            Util.WriteLogs(False, "PostBienBanContent", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            Return False
        End Try
    End Function

End Class
