' Scans the DATA folder beside the executing assembly for post_contract_*.log jobs and decrypts
' each into eight semicolon-separated fields. For a contract job with a tax code, it selects the
' matching certificate on the shared _signerToken. A get_request_counter call reports how many
' documents are waiting; when the total is positive, SignContract repeatedly fetches batches from
' get_request_sign, signs each XML through SignXml_ECtr (which also needs a matching
' ECtr_Request_Sign row) and posts it to post_signed_inv. Every HTTP call uses _baseURL with basic
' authentication from _authenUserEctr and _authenPasswordEctr, so these must be set before
' SignClientContract_v20 runs.
Option Strict Off

Imports System.Xml
Imports System.IO
Imports System.Data
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp

''' <summary>
''' Same queue flow for contracts. It reads post_contract_*.log, uses the NorsavanControlNORVARIA
''' catalog and the _authenUserEctr credentials, and receives documents from the service in batches.
''' </summary>
Public Class Sign_HopDong_HoaDon
    ''' <summary>
    ''' Mã tổ chức sử dụng
    ''' </summary>
    Public CmpnID As String

    ''' <summary>
    ''' Địa chỉ đến WS cho plugin
    ''' </summary>
    Public _baseURL As String

    ''' <summary>
    ''' Thông tin chứng thực để thực hiện kết nối với WS
    ''' </summary>
    Public _authenUserEctr As String
    Public _authenPasswordEctr As String

    ''' <summary>
    ''' Phiên ký số thực thể
    ''' </summary>
    Private _signerToken As SignTokenEx = New SignTokenEx()

    ''' <summary>
    ''' Handles each file listed when the call starts. Every path through the loop body ends by
    ''' deleting the file, so a job is not retried from disk. Only an exception that reaches the
    ''' outer handler leaves the current file in place and skips the rest of the list. The
    ''' certificate selected for one file stays on _signerToken for the next.
    ''' </summary>
    Public Sub SignClientContract_v20()
        Try
            Dim cust_ID As String = ""
            ' The folder comes from the assembly's location, not the working directory.
            ' Funtion.DirExistsFolder runs before Directory.GetFiles, which throws
            ' DirectoryNotFoundException for a missing folder.
            Dim dirInv As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Dim InDir As String = dirInv & "\DATA"
            Funtion.DirExistsFolder(InDir)
            Dim arrFile() As String = System.IO.Directory.GetFiles(InDir, "post_contract_*.log")
            For Each filePath As String In arrFile
                If File.Exists(filePath) Then
                    Dim strData As String = ""
                    Dim decData As String = ""
                    Try
                        strData = File.ReadAllText(filePath)
                        ' A read or decryption failure is logged with the raw text, and the file
                        ' is deleted, so that job is dropped rather than retried.
                        decData = Util.DecryptNORSAVAN(strData, cust_ID)
                    Catch ex As Exception
                        Util.WriteLogs(False, "LoadDataFile", "LoadDataFile error:" & strData.ToString & " - " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
                        File.Delete(filePath)
                        Continue For
                    End Try

                    ' Fields are positional: type;party;taxcode;session;code;server;user;password.
                    ' For example, "contract;B;T1;S1;C1;srv;u;p" gives eight parts and passes.
                    ' Fewer parts are logged and the file is deleted, while any extra fields after
                    ' the eighth are ignored.
                    Dim partData As String() = decData.Split(";"c)
                    If partData.Length < 8 Then
                        Util.WriteLogs(False, "LoadDataFile", "Missing partition data (only " & partData.Length & " / 8 fields", Util.CreateLogFile(Util.LogType.ERROR), True)
                        File.Delete(filePath)
                        Continue For
                    End If

                    Dim type As String = partData(0)
                    If type.ToLower <> "contract" Then 'invoice, contract
                        Util.WriteLogs(False, "LoadDataFile", "LoadDataFile Type <> contract: " & type, Util.CreateLogFile(Util.LogType.ERROR), True)
                        File.Delete(filePath)
                        Continue For
                    End If

                    Dim party As String = partData(1)
                    Dim taxcodeToSign As String = partData(2)
                    Dim sessID As String = partData(3)
                    Dim invcCode As String = partData(4)
                    Dim pstrServerName As String = partData(5)
                    Dim pstrUsrName As String = partData(6)
                    Dim pstrPwrd As String = partData(7)
                    ' The connection string takes trimmed values, while serConEnc encrypts the
                    ' untrimmed ones joined by "|-|", for example "srv|-|u|-|p". serConEnc is sent
                    ' as "store" in every service request, and pstrCn only reaches the local
                    ' request-row check.
                    Dim pstrCn As String = "Data Source=" & pstrServerName.Trim & ";Initial Catalog=NorsavanControlNORVARIA; User Id= " & pstrUsrName.Trim & "; Password=" & pstrPwrd.Trim & ";"
                    Dim serConEnc As String = Util.EncryptNORSAVAN(pstrServerName & "|-|" & pstrUsrName & "|-|" & pstrPwrd, cust_ID)

                    If taxcodeToSign <> "" Then
                        '1. Xac dinh taxcodeToSign bên ký
                        Dim retSign As String = ""
                        ' When no certificate matches the tax code, the shared token's TaxNumber
                        ' is cleared, the file is deleted and nothing is requested from the
                        ' service.
                        If Not _signerToken.SelectTokenForMerchant(taxcodeToSign, "", False, "") Then
                            _signerToken.TaxNumber = ""
                            Util.WriteLogs(False, "SelectTokenForMerchant", "Không xác định CKS: <" & taxcodeToSign & "> - file:" & filePath, Util.CreateLogFile(Util.LogType.ERROR), True)

                            File.Delete(filePath)
                            Continue For
                        End If
                        Dim request = New JObject From {
                            {"taxcode", taxcodeToSign},
                            {"party", party},
                            {"sectionid", sessID},
                            {"invcode", invcCode},
                            {"type", type},
                            {"store", serConEnc}
                        }

                        Dim jsonObj As String = request.ToString()
                        Dim postReq = New RestRequest With {
                           .Method = Method.POST,
                           .Resource = "/api/invoice/get_request_counter",
                           .RequestFormat = DataFormat.Json
                       }
                        postReq.AddParameter("application/json; charset=utf-8", jsonObj, ParameterType.RequestBody)

                        Dim client = New RestClient(_baseURL) With {
                            .Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_authenUserEctr, _authenPasswordEctr)
                        }
                        ' RestSharp's Execute reports transport and HTTP errors on the response
                        ' instead of throwing. An empty or error body then fails in the parsing
                        ' below and is logged with the raw content.
                        Dim response = client.Execute(postReq)

                        Dim responseContent As String = response.Content
                        'reading response JSON
                        Try
                            Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(response.Content)
                            ' isSuccess is compared as text: a JSON true becomes "True" and
                            ' matches True.ToString(). A missing key makes GetValue return
                            ' Nothing, and the ToString call throws into the handler below.
                            If jsonObjRes.GetValue("isSuccess").ToString() = True.ToString() Then
                                'successfull
                                Dim jsonObjData As JObject = JsonConvert.DeserializeObject(jsonObjRes.GetValue("data").ToString())
                                ' total is read as text and then parsed. {"total":3} gives 3 and
                                ' starts signing, and 0 skips signing. A missing or non-numeric
                                ' total throws into the handler below without signing.
                                Dim total As Integer = Integer.Parse(jsonObjData.GetValue("total").Value(Of String).ToString())

                                If total > 0 Then
                                    Util.WriteLogs(True, "SignClientContract_v20", "CHECKPOINT: CKS>" & taxcodeToSign & ">file:" & filePath, Util.CreateLogFile(Util.LogType.INFO), False)

                                    retSign = SignContract(party, taxcodeToSign, sessID, invcCode, serConEnc, pstrCn)
                                End If
                            Else
                                Util.WriteLogs(False, "get_request_counter contract", "RESPONSE FAIL: " & jsonObjRes.GetValue("errorMessage").ToString() + vbNewLine & "Response RAW: " & response.Content, Util.CreateLogFile(Util.LogType.INFO), True)
                                'failed
                            End If

                        Catch ex As Exception
                            Util.WriteLogs(False, "get_request_counter contract", ex.Message + vbNewLine & "RAW: " & responseContent, Util.CreateLogFile(Util.LogType.ERROR), True)
                        End Try

                    End If
                End If

                'xu ly file xong xoa di
                File.Delete(filePath)
            Next
        Catch ex As Exception
            ' Reached only by exceptions outside the inner handlers, for example from
            ' Directory.GetFiles or File.Delete. Files not yet handled wait for the next call.
            Util.WriteLogs(False, "get_request_counter contract", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches and signs batches until GetECtrContent returns Nothing or an empty list. The first
    ''' item that does not sign "OK" ends the whole call, and later items in that batch are left
    ''' unsigned. Any exception returns "NOTHING". A batch with a failed post ends the call with
    ''' "FAIL" once the batch is done, as those items stay pending and would be fetched again.
    ''' </summary>
    Private Function SignContract(party As String, taxcodeToSign As String, sessID As String, invcCode As String, serConEnc As String, pstrCn As String) As String
        Try
            ' The loop has no counter or exit test. It ends only through a Return or an exception,
            ' so it keeps going until get_request_sign returns no items or an item fails.
            Do While True
                Dim contractGet As List(Of InvContent) = GetECtrContent(party, taxcodeToSign, sessID, invcCode, serConEnc)
                If contractGet Is Nothing OrElse contractGet.Count = 0 Then
                    Util.WriteLogs(False, "GetECtrContent", "invGet is NOTHING", Util.CreateLogFile(Util.LogType.ERROR), True)
                    Return "NOTHING"
                End If

                Dim postFailed As Boolean = False
                For Each itmCont As InvContent In contractGet
                    Dim xmlContent As String = itmCont.xmlContent
                    Dim invcDate As String = itmCont.invcDate

                    ' xmlContent is passed ByRef, so after an "OK" result it holds the signed XML
                    ' that PostECtrContent sends next. On any other result, the unsigned text is
                    ' never posted.
                    Dim retSign = SignXml_ECtr(xmlContent, taxcodeToSign, itmCont.invcCode, itmCont.signID, sessID, pstrCn, invcDate)

                    If retSign.ToUpper() <> "OK" Then
                        ' dua vao retSign quyet dinh tro ve.
                        Return retSign
                    End If

                    ' A failed post only sets postFailed. The remaining items of this batch are
                    ' still signed and posted before the check after the loop.
                    If PostECtrContent(xmlContent, taxcodeToSign, serConEnc) Then

                    Else
                        postFailed = True
                    End If
                Next
                If postFailed Then Return "FAIL"
            Loop
        Catch ex As Exception
            Util.WriteLogs(False, "SignContract", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            Return "NOTHING"
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing on "EMPTY", on a parse error, and also on a failure response without
    ''' "EMPTY", which is not logged. A success with an empty data array returns an empty list, and
    ''' SignContract then stops.
    ''' </summary>
    Private Function GetECtrContent(party As String, taxcodeToSign As String, sessID As String, invcCode As String, serConEnc As String) As List(Of InvContent)
        Dim request = New JObject From {
            {"taxcode", taxcodeToSign},
            {"type", "contract"},
            {"sectionid", sessID},
            {"invcode", invcCode},
            {"party", party},
            {"store", serConEnc}
        }
        Dim jsonObj As String = request.ToString()
        Dim postReq = New RestRequest With {
           .Method = Method.POST,
           .Resource = "/api/invoice/get_request_sign",
           .RequestFormat = DataFormat.Json
       }
        postReq.AddParameter("application/json; charset=utf-8", jsonObj, ParameterType.RequestBody)

        Dim client = New RestClient(_baseURL) With {
            .Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_authenUserEctr, _authenPasswordEctr)
        }
        Dim response = client.Execute(postReq)
        'reading response JSON
        Try
            Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(response.Content)
            ' errorMessage is checked before isSuccess, so "EMPTY" wins even when isSuccess is
            ' true. If errorMessage is absent, GetValue returns Nothing, ToString throws, and the
            ' method logs the error and returns Nothing.
            If jsonObjRes.GetValue("errorMessage").ToString() = "EMPTY" Then
                'do not nothing
            ElseIf jsonObjRes.GetValue("isSuccess").ToString() = True.ToString() Then
                ' data is turned into text and parsed again, which works whether the service sends
                ' a JSON array or a string holding one. Any other shape fails the JArray cast and
                ' is logged.
                Dim jArray = CType(JsonConvert.DeserializeObject(jsonObjRes.GetValue("data").ToString()), JArray)

                Dim contentList As List(Of InvContent) = New List(Of InvContent)()
                ' Each element must carry invContent, invName, invCode, party and invDate. One
                ' missing key throws and discards the whole batch, returning Nothing.
                For Each invObj As JObject In jArray
                    contentList.Add(New InvContent(invObj.GetValue("invContent").ToString(), invObj.GetValue("invName").ToString(), invObj.GetValue("invCode").ToString(), invObj.GetValue("party").ToString(), invObj.GetValue("invDate").ToString()))
                Next
                Return contentList
            End If
        Catch ex As Exception
            Util.WriteLogs(False, "GetECtrContent", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends the signed XML to post_signed_inv with the tax code, the literal type "contract" and
    ''' the encrypted store value. Returns True only when isSuccess reads "True". A failure response
    ''' is logged with its message, and any exception, such as an unparseable body, is logged and
    ''' gives False.
    ''' </summary>
    Private Function PostECtrContent(xmlContent As String, taxcodeToSign As String, serConEnc As String) As Boolean
        Try
            Dim request = New JObject From {
                {"invContent", xmlContent},
                {"taxcode", taxcodeToSign},
                {"type", "contract"},
                {"store", serConEnc}
            }
            Dim jsonObj As String = request.ToString()
            Dim postReq = New RestRequest With {
               .Method = Method.POST,
               .Resource = "/api/invoice/post_signed_inv",
               .RequestFormat = DataFormat.Json
           }
            postReq.AddParameter("application/json; charset=utf-8", jsonObj, ParameterType.RequestBody)

            Dim client = New RestClient(_baseURL) With {
                .Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_authenUserEctr, _authenPasswordEctr)
            }
            Dim response = client.Execute(postReq)

            'reading response JSON
            Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(response.Content)
            If jsonObjRes.GetValue("isSuccess").ToString() = True.ToString() Then
                Return True
            Else
                Util.WriteLogs(False, "PostECtrContent", jsonObjRes.GetValue("errorMessage").ToString() + vbNewLine & "Response RAW: " & response.Content, Util.CreateLogFile(Util.LogType.ERROR), True)
            End If
        Catch ex As Exception
            Util.WriteLogs(False, "PostECtrContent", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Signs one document under signID with the certificate currently selected on _signerToken,
    ''' working on a temp copy in the startup folder. The signed document replaces xmlContent and
    ''' "OK" is returned only when ECtr_Request_Sign has a row for this code and session. Otherwise
    ''' the result is "FAIL" and xmlContent stays unsigned. Exceptions propagate to SignContract.
    ''' </summary>
    Private Function SignXml_ECtr(ByRef xmlContent As String, customerTaxCode As String, invCode As String, Optional signID As String = "buyer", Optional SessID As String = "", Optional pstrCN As String = "", Optional invDate As String = "") As String
        Dim fileName As String = Util.CreateSafeStr(invCode)
        ' When Util.CreateSafeStr yields an empty string, the current time names the file. Codes
        ' that reduce to the same safe name share one temp file, and each call overwrites it
        ' before loading.
        If fileName = "" Then fileName = DateTime.Now.ToString("yyyyMMddHis")

        Dim tmpPath As String = System.IO.Path.Combine(Application.StartupPath, "temp")
        Directory.CreateDirectory(tmpPath)
        Dim tmpFile As String = System.IO.Path.Combine(tmpPath, fileName & ".xml")
        File.WriteAllText(tmpFile, xmlContent)

        Dim xmlDoc As XmlDocument = New XmlDocument() With {
          .PreserveWhitespace = True
                }
        xmlDoc.Load(tmpFile)

        Util.WriteLogs(True, "SignXml_ECtr", "CHECKPOINT1:" & _signerToken.GetSerialNumber, Util.CreateLogFile(Util.LogType.INFO), False)
        _signerToken.SignXmlFile(xmlDoc, signID, True, Util.ymdTodmy(invDate))

        Dim tblRequestSign As DataTable = Nothing
        ' Single quotes are doubled so each value stays inside its SQL literal; for example, code
        ' O'1 becomes 'O''1'. The query only tests whether a row exists.
        Dim squery = "select top(1) 1 as Valu from ECtr_Request_Sign with(nolock) where InvCode ='" & invCode.Replace("'", "''") & "' and SectionID='" & SessID.Replace("'", "''") & "'"
        tblRequestSign = Funtion.ConnectSQL_SR.getData(squery, pstrCN, True)

        If tblRequestSign.Rows.Count <> 0 Then
            xmlDoc.Save(tmpFile)
            xmlContent = File.ReadAllText(tmpFile)
            Return "OK"
        Else
            Return "FAIL"
        End If
    End Function
End Class
