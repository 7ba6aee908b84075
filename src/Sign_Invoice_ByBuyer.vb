' Scans the DATA folder beside the executing assembly for post_invoice_a*.log jobs and decrypts
' each into eight semicolon-separated fields. It accepts only type "invoice" with party "A". After
' selecting the certificate for the tax code, it asks get_request_counter for a pending total;
' when that is positive, SignInvoice fetches one document at a time from get_request_sign, signs
' it as buyer through SignXml and posts it to post_signed_inv. SignXml chooses a tax-format path,
' signed into a separate output file, or an enterprise path that signs in memory and needs a
' matching Norvaria_Request row. All HTTP calls use _baseURL with basic authentication from
' _authenUser and _authenPassword.
Option Strict Off

Imports System.Xml
Imports System.IO
Imports System.Data
Imports System.Security.Cryptography.X509Certificates

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports RestSharp

Public Class Sign_Invoice_ByBuyer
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
    Public _authenUser As String
    Public _authenPassword As String

    ''' <summary>
    ''' Phiên ký số thực thể
    ''' </summary>
    Private _signerToken As SignTokenEx = New SignTokenEx()

#Region "XU LY DU LIEU - HOA DON THUONG"

    ''' <summary>
    ''' Follows the same per-file flow as the contract reader, with an optional .done copy, an
    ''' error_ copy on decrypt failure and a check that party is A. Exceptions from SignInvoice are
    ''' caught by the counter-response handler below, so the file is still deleted afterwards.
    ''' </summary>
    Public Sub SignInvoice_ByBuyer_v20()
        Try
            Dim cryptKey As String = ""
            Dim dirInv As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Dim InDir As String = dirInv & "\DATA"
            Funtion.DirExistsFolder(InDir)
            Dim arrFile() As String = System.IO.Directory.GetFiles(InDir, "post_invoice_a*.log")
            For Each filePath As String In arrFile
                ' When done.txt exists in the startup folder, each job is first copied to the same
                ' name with ".done" in place of ".log", replacing any earlier copy. The original
                ' is still processed and deleted.
                If File.Exists(IO.Path.Combine(Application.StartupPath, "done.txt")) Then
                    File.Copy(filePath, filePath.Replace(".log", ".done"), True)
                End If
                Dim strData As String = ""
                Dim decData As String = ""

                Try
                    strData = File.ReadAllText(filePath)
                    decData = Util.DecryptNORSAVAN(strData, cryptKey)
                Catch ex As Exception
                    Util.WriteLogs(False, "LoadDataFile", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)

                    Dim fName As String = IO.Path.GetFileName(filePath)
                    ' The error_ prefix no longer matches post_invoice_a*, so the next scan skips
                    ' it. An earlier error_ copy of the same name is overwritten.
                    File.Copy(filePath, filePath.Replace(fName, "error_" & fName), True)
                    File.Delete(filePath)

                    Continue For
                End Try

                Dim partData As String() = decData.Split(";"c)
                ' A short record is logged and deleted without an error_ copy, unlike a decrypt
                ' failure.
                If partData.Length < 8 Then
                    Util.WriteLogs(False, "LoadDataFile", "Missing partition data (only " & partData.Length & " / 8 fields", Util.CreateLogFile(Util.LogType.ERROR), True)

                    File.Delete(filePath)

                    Continue For
                End If

                Dim type As String = partData(0)
                ' Any type other than "invoice", in any letter case, is deleted without a log
                ' entry.
                If type.ToLower <> "invoice" Then 'invoice, contract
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
                Dim pstrCn As String = "Data Source=" & pstrServerName.Trim & ";Initial Catalog=NorsavanNORVARIA; User Id= " & pstrUsrName.Trim & "; Password=" & pstrPwrd.Trim & ";"
                Dim serConEnc As String = Util.EncryptNORSAVAN(pstrServerName & "|-|" & pstrUsrName & "|-|" & pstrPwrd, cryptKey)

                Dim retSign As String = ""
                If taxcodeToSign <> "" Then
                    '1. Xac dinh taxcodeToSign bên ký
                    If party.ToUpper <> "A" Then
                        Util.WriteLogs(True, "SignClientInvoice_v20", "party Not Valid :" & party, Util.CreateLogFile(Util.LogType.ERROR), False)

                        File.Delete(filePath)

                        Continue For
                    End If
                    ' A missing certificate clears TaxNumber on the shared token, logs under the
                    ' RESPONSE log type and drops the file.
                    If Not _signerToken.SelectTokenForMerchant(taxcodeToSign, "", False, "") Then
                        _signerToken.TaxNumber = ""
                        Util.WriteLogs(False, "SelectTokenForMerchant", "SelectToken FAIL: " & taxcodeToSign & " - SignClientInvoice_v20 for: " & filePath, Util.CreateLogFile(Util.LogType.RESPONSE), False)
                        File.Delete(filePath)

                        Continue For
                    End If
                    ' This counter request carries only the tax code, session, code and literal
                    ' type, with no party or store fields.
                    Dim request = New JObject From {
                        {"taxcode", taxcodeToSign},
                        {"sectionid", sessID},
                        {"invcode", invcCode},
                        {"type", "invoice"}
                    }

                    Dim jsonObj As String = request.ToString()
                    Dim postReq = New RestRequest With {
                        .Method = Method.POST,
                        .Resource = "/api/invoice/get_request_counter",
                        .RequestFormat = DataFormat.Json
                    }
                    postReq.AddParameter("application/json; charset=utf-8", jsonObj, ParameterType.RequestBody)

                    Dim client = New RestClient(_baseURL) With {
                       .Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_authenUser, _authenPassword)
                   }
                    Dim response = client.Execute(postReq)
                    'reading response JSON
                    Try
                        Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(response.Content)
                        If jsonObjRes.GetValue("isSuccess").ToString() = True.ToString() Then
                            'successfull
                            Dim jsonObjData As JObject = JsonConvert.DeserializeObject(jsonObjRes.GetValue("data").ToString())
                            Dim total As Integer = Integer.Parse(jsonObjData.GetValue("total").Value(Of String).ToString())

                            If total > 0 Then
                                ' SignInvoice receives only the tax code, session and connection
                                ' string. The code from the file reaches only the counter request
                                ' above.
                                retSign = SignInvoice(taxcodeToSign, sessID, pstrCn)
                            End If
                        Else
                            Util.WriteLogs(False, "SignClientInvoice.get_request_counter", "RESPONSE FAIL: " & jsonObjRes.GetValue("errorMessage").ToString() + vbNewLine & "Response RAW: " & response.Content, Util.CreateLogFile(Util.LogType.RESPONSE), False)
                        End If

                    Catch ex As Exception
                        Util.WriteLogs(False, "SignClientInvoice.get_request_counter", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
                    End Try
                End If

                'xu ly file xong xoa di
                File.Delete(filePath)
            Next
        Catch ex As Exception
            ' Reached only by exceptions outside the inner handler. The current file, and any
            ' .done copy, stay on disk, and the remaining files wait for the next call.
            Util.WriteLogs(False, "get_request_counter contract", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try
    End Sub

    ''' <summary>
    ''' Pulls and signs one document per round until GetInvContent returns Nothing ("NOTHING") or
    ''' SignXml returns anything but OK, which is then returned. A failed PostInvContent ends the
    ''' loop with "POST_FAIL", since the service would hand out the same document again.
    ''' </summary>
    Private Function SignInvoice(customerTaxCode As String, sessID As String, pstrCn As String) As String
        Do While True
            Dim invToSign = GetInvContent(customerTaxCode)
            If invToSign Is Nothing Then
                Return "NOTHING"
            End If

            Dim xmlContent As String = invToSign.xmlContent
            ' The fetched invName is passed as the code, so it names the temp file and is matched
            ' against InvcCode in Norvaria_Request.
            Dim ret As String = SignXml(xmlContent, customerTaxCode, invToSign.invName, "buyer", sessID, pstrCn)
            If ret.ToUpper() <> "OK" Then
                Return ret
            End If

            ' xmlContent was replaced ByRef by SignXml, so the signed text is what gets posted.
            If PostInvContent(xmlContent) Then

            Else
                Return "POST_FAIL"
            End If
        Loop
    End Function

    ''' <summary>
    ''' Asks get_request_sign for a single document using only the tax code. On success, it wraps
    ''' invContent and invName in an InvContent whose code and date are empty and whose fourth
    ''' argument is "a". An "EMPTY" message, a logged failure response or any parse exception
    ''' returns Nothing, which makes SignInvoice return "NOTHING".
    ''' </summary>
    Private Function GetInvContent(customerTaxCode As String) As InvContent
        Dim request = New JObject From {
            {"taxcode", customerTaxCode}
        }
        Dim jsonObj As String = request.ToString()
        Dim postReq = New RestRequest With {
           .Method = Method.POST,
           .Resource = "/api/invoice/get_request_sign",
           .RequestFormat = DataFormat.Json
       }
        postReq.AddParameter("application/json; charset=utf-8", jsonObj, ParameterType.RequestBody)

        Dim client = New RestClient(_baseURL) With {
            .Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_authenUser, _authenPassword)
        }
        Dim response = client.Execute(postReq)
        'reading response JSON
        Try
            Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(response.Content)
            If jsonObjRes.GetValue("errorMessage").ToString() = "EMPTY" Then
                'do not nothing
            Else
                If jsonObjRes.GetValue("isSuccess").ToString() = True.ToString() Then
                    'successfull
                    Dim jsonObjData As JObject = JsonConvert.DeserializeObject(jsonObjRes.GetValue("data").ToString())

                    ' Xử lý
                    Return New InvContent(jsonObjData.GetValue("invContent").ToString(), jsonObjData.GetValue("invName").ToString(), "", "a", "")
                Else
                    'failed
                    Util.WriteLogs(False, "SignInvoice", jsonObjRes.GetValue("errorMessage").ToString() + vbNewLine & "Response RAW: " & response.Content, Util.CreateLogFile(Util.LogType.ERROR), False)
                End If
            End If

        Catch ex As Exception
            Util.WriteLogs(False, "SignInvoice", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends only the signed XML. There is no exception handler here, so an unparseable or empty
    ''' response throws up through SignInvoice to the counter-response handler in
    ''' SignInvoice_ByBuyer_v20. A failure response is logged and gives False.
    ''' </summary>
    Private Function PostInvContent(xmlContent As String) As Boolean
        Dim request = New JObject From {
            {"invContent", xmlContent}
        }
        Dim jsonObj As String = request.ToString()
        Dim postReq = New RestRequest With {
           .Method = Method.POST,
           .Resource = "/api/invoice/post_signed_inv",
           .RequestFormat = DataFormat.Json
       }
        postReq.AddParameter("application/json; charset=utf-8", jsonObj, ParameterType.RequestBody)

        Dim client = New RestClient(_baseURL) With {
            .Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_authenUser, _authenPassword)
        }
        Dim response = client.Execute(postReq)

        'reading response JSON
        Dim jsonObjRes As JObject = JsonConvert.DeserializeObject(response.Content)
        If jsonObjRes.GetValue("isSuccess").ToString() = True.ToString() Then
            Return True
        Else
            Util.WriteLogs(False, "PostInvContent", jsonObjRes.GetValue("errorMessage").ToString() + vbNewLine & "Response RAW: " & response.Content, Util.CreateLogFile(Util.LogType.ERROR), False)
        End If
        Return False
    End Function
#End Region

#Region "XU LY - KY SO"

    ''' <summary>
    ''' Writes xmlContent to a temp file named from the safe code and picks a signing path from the
    ''' text. On "OK", xmlContent is replaced ByRef with the signed XML read back from disk. On
    ''' "FAIL", it keeps the unsigned text. Exceptions are not caught here.
    ''' </summary>
    Private Function SignXml(ByRef xmlContent As String, customerTaxCode As String, invCode As String, Optional signID As String = "buyer", Optional SessID As String = "", Optional pstrCN As String = "") As String
        Dim safeName As String = Util.CreateSafeStr(invCode)
        If safeName = "" Then safeName = DateTime.Now.ToString("yyyyMMddHis")

        Dim tmpPath As String = Path.Combine(Application.StartupPath, "temp")
        Directory.CreateDirectory(tmpPath)
        Dim tmpFile As String = Path.Combine(tmpPath, safeName & ".xml")
        File.WriteAllText(tmpFile, xmlContent)

        ' Both markers must appear literally, so a tag with attributes, such as <HDon Id="x">,
        ' does not match and the document takes the enterprise path instead. And evaluates both
        ' Contains calls.
        If (xmlContent.Contains("<HDon>") And xmlContent.Contains("<DSCKS>")) Then
            '== ky vào hoadon--thue.gov.vn
            Dim fileOut = tmpFile.Replace(".xml", "_buyersigned.xml")
            ' The output goes to a second file, for example temp\C1.xml becomes
            ' temp\C1_buyersigned.xml, signed as BUYER at the current time. This path does not
            ' query Norvaria_Request.
            Dim signed = _signerToken.SignXmlFile_Tax(tmpFile, SignTokenEx.SignParty.BUYER, fileOut, Now, "")
            If signed Then
                xmlContent = File.ReadAllText(fileOut)
                Return "OK"
            Else
                Return "FAIL"
            End If
        Else
            '== ky vao btdp--enterprise
            Dim xmlDoc As XmlDocument = New XmlDocument() With {
                    .PreserveWhitespace = True
                    }
            xmlDoc.Load(tmpFile)
            ' No document date is passed here, unlike the contract signer, which converts one.
            _signerToken.SignXmlFile(xmlDoc, signID, True, Nothing)

            Dim tblRequestSign As DataTable = Nothing
            ' Quotes are doubled so each value stays inside its SQL literal. The query only tests
            ' whether a row exists.
            Dim squery = "select top(1) 1 as Valu from Norvaria_Request with(nolock) where InvcCode ='" & invCode.Replace("'", "''") & "' and SectionID='" & SessID.Replace("'", "''") & "'"
            tblRequestSign = Funtion.ConnectSQL_SR.getData(squery, pstrCN, True)

            ' The in-memory signature is saved and returned only when Norvaria_Request has a row for
            ' this code and session. Otherwise "FAIL" stops SignInvoice.
            If tblRequestSign.Rows.Count <> 0 Then
                xmlDoc.Save(tmpFile)
                xmlContent = File.ReadAllText(tmpFile)
                Return "OK"
            Else
                Return "FAIL"
            End If
        End If
    End Function
#End Region '-- XU LY - KY SO

End Class
