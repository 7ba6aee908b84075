' Picks the most recently written encrypted request file from the DATA folder beside the assembly,
' deletes every other request file there, and splits the decrypted text on semicolons into fields.
' If field 5 reads "API", the request goes to SignINV_API, which fetches invoice XML from a web
' API and signs it on a background task. Otherwise the fields name a SQL Server, and the shared
' strCn_NORVARIA/strCn_PVAT are rebuilt from them before any query runs. Queued rows for the OID
' are then signed, cancelled or converted one by one, or, when every row is marked 'M', sent as
' one batch through TranferMTT. GetSigntoken caches the chosen certificate in _signerToken by tax
' code and leaves a reason code in _errorMessage, which callers turn into InsW_Listen status
' reports.
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' One instance keeps its certificate cache and sample cache between calls, so repeated calls for
''' the same tax code skip certificate selection.
''' </summary>
Public Class Sign_Invoice_BySeller
    ''' <summary>
    ''' Set by TranferMTT to the merchant being transferred, and read when it writes the
    ''' TVAN_TD_MTT_Ins record.
    ''' </summary>
    Public CmpnID As String = ""
    ''' <summary>
    ''' Holds only the rows of the last merchant queried, because each query replaces the whole
    ''' table rather than merging into it.
    ''' </summary>
    Private _dataSampleCheck As New DataTable
    ''' <summary>
    ''' Shared by Sign_Invoice, TranferMTT and GetSigntoken. Its TaxNumber records which tax code
    ''' the held certificate was chosen for.
    ''' </summary>
    Private _signerToken As New SignTokenEx
    ''' <summary>
    ''' Reason code left by GetSigntoken or TranferMTT; the Select Case blocks in the callers map it
    ''' to a status sent through InsW_Listen.
    ''' </summary>
    Private _errorMessage As String = ""
    ''' <summary>
    ''' Runs Get_SamplesByCompany only when the cached table has no row for this merchant. An empty
    ''' result or a failed query shows a warning; after a failure the cache becomes Nothing, so the
    ''' next call queries again.
    ''' </summary>
    Public Sub GetCompanyInvSample(pMerchantID As String)
        Dim merchantID = pMerchantID
        ' An empty cached table, such as the one left when a merchant has no active sample, fails
        ' this test, so that merchant is queried again on every call.
        If _dataSampleCheck IsNot Nothing AndAlso _dataSampleCheck.Rows.Count > 0 Then
            ' SqlText doubles apostrophes so the filter expression stays valid, e.g. an ID of
            ' O'Hara becomes CmpnID='O''Hara'.
            Dim dtCheck = _dataSampleCheck.Select("CmpnID='" & SqlText(merchantID) & "'")
            If dtCheck.Length > 0 Then
                Return
            End If
        End If
        Try
            Dim cmd = "exec Get_SamplesByCompany '" & SqlText(merchantID) & "', 1"
            _dataSampleCheck = Funtion.ConnectSQL_SR.getData(cmd, strCn_NORVARIA, True)
            ' An empty result is still stored, so the cache now holds no merchant's rows.
            If _dataSampleCheck Is Nothing OrElse _dataSampleCheck.Rows.Count = 0 Then
                Util.ShowMessage(Util.MessageType.Warning, "Công ty chưa khai báo mẫu hóa đơn hoặc mẫu hóa đơn chưa được kích hoạt", "")
                Return
            End If
        Catch ex As Exception
            _dataSampleCheck = Nothing
            Util.ShowMessage(Util.MessageType.Warning, "LỖI: " & vbNewLine & ex.Message, "")
        End Try
    End Sub
    ''' <summary>
    ''' Processes at most one request file per call. The result is False (Return Nothing converts to
    ''' False for a Boolean) when there is no recent file, when the file is missing, when the signer
    ''' tax code is blank, when the queue has no rows or when certificate selection fails. It
    ''' returns True once the loop ends, even if single rows failed to sign.
    ''' </summary>
    Public Function Sign_Invoice() As Boolean
        Dim cryptKey As String = ""
        Dim AppPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        Dim tmpDir = AppPath & "\DATA"
        DirExistsFolder(tmpDir)
        ' Only files named post_invoice_b*.log are request files; other files in DATA are left
        ' alone.
        Dim allLogFiles = Directory.GetFiles(tmpDir, "post_invoice_b*.log")
        If allLogFiles.Length = 0 Then Return Nothing
        'kiểm tra file mới tạo nhất -> xử lý -> file ko ok xử lý sau
        Dim fileName As String = ""
        ' A file becomes the candidate only if it was last written less than 200 seconds ago, and
        ' each younger file replaces it. For example, with files written 30 s and 120 s ago, the
        ' 30 s file wins. If every file is 200 s or older, nothing is chosen.
        Dim minDiffSeconds As Long = 200
        Dim nowTime As DateTime = Now
        For Each file0 In allLogFiles
            Dim _file As New FileInfo(file0)
            ' DateDiff in seconds truncates, and a write time later than now gives a negative
            ' value, which always beats the current minimum.
            Dim _diff As Long = DateDiff(DateInterval.Second, _file.LastWriteTime, nowTime)
            If _diff < minDiffSeconds Then
                minDiffSeconds = _diff
                fileName = file0
            End If
        Next
        ' No file is young enough, so the call ends with False and the old files are kept for now.
        If fileName = "" Then Return Nothing
        ' The chosen file can vanish between listing and this check, for example when another
        ' instance has already taken it.
        If Not File.Exists(fileName) Then
            Util.WriteLogs(True, "FILE NOT FOUND", "AFTER FILTER", Util.CreateLogFile(Util.LogType.INFO), True)
            Return False
        End If
        ' Every file except the chosen one is deleted unread, so an older request that was never
        ' picked up is dropped here.
        For Each m_File In allLogFiles
            If m_File <> fileName Then
                Util.WriteLogs(True, "Delete EXPIRE FILE", m_File, Util.CreateLogFile(Util.LogType.INFO), True)
                Try
                    ' A failed delete is ignored; that file stays in DATA and is seen again by the
                    ' next call.
                    File.Delete(m_File)
                Catch ex As Exception
                End Try
                Continue For
            End If
            Util.WriteLogs(True, "LoadDataFile START", m_File, Util.CreateLogFile(Util.LogType.INFO), True)
            ' When done.txt exists in the startup folder, a copy of the request is kept with a
            ' .done extension before the file is deleted. Replace changes every ".log" in the full
            ' path, not only the extension.
            If File.Exists(Path.Combine(Application.StartupPath, "done.txt")) Then
                File.Copy(m_File, m_File.Replace(".log", ".done"), True)
            End If
            Dim eStr As String = ""
            Dim strData As String = ""
            Try
                ' A file that cannot be read or decrypted is logged and deleted, so it is never
                ' retried.
                eStr = File.ReadAllText(m_File)
                strData = Util.DecryptNORSAVAN(eStr, cryptKey)
            Catch ex As Exception
                Util.WriteLogs(False, "LoadDataFile", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
                File.Delete(m_File)
                Continue For
            End Try
            ' Field layout: 0 action, 1 request key, 2 signer tax code, 3 session, 4 OID, 5 SQL
            ' host or "API", 6 user, 7 password; API requests also use fields 8 and 9. A semicolon
            ' inside any value shifts every later field.
            Dim dataPart() = strData.Split(";")
            Try
                ' Fewer than eight fields means the connection details are incomplete, so the file
                ' is dropped.
                If dataPart.Length < 8 Then
                    Util.WriteLogs(False, "LoadDataFile", "Missing partition data (only " & dataPart.Length & " / 8 fields", Util.CreateLogFile(Util.LogType.ERROR), True)
                    File.Delete(m_File)
                    Continue For
                Else
                    Dim _action As String = dataPart(0)
                    ' Only the action "invoice", in any letter case, is handled; files with any
                    ' other action are deleted.
                    If (_action.ToLower <> "invoice") Then ''phân biệt hóa đơn bán ra hay bán giùm
                        File.Delete(m_File)
                        Continue For
                    End If
                End If
            Catch ex As Exception
                ' An exception from the deletes above is logged, and the code then goes on to read
                ' the fields below.
                Util.WriteLogs(False, "File.Delete", "Lỗi xóa file: " & m_File, Util.CreateLogFile(Util.LogType.ERROR), True)
            End Try

            Dim _requestKey As String = dataPart(1)
            Dim _signerTaxcode = dataPart(2)

            Dim _Session As String = dataPart(3)
            Dim _oID As String = dataPart(4)

            Dim _SQLIP As String = dataPart(5)
            Dim _SQLUSER As String = dataPart(6)
            Dim _SQLPASS As String = dataPart(7)


            ' The request file is deleted before any work starts, so a failure later on is
            ' reported through InsW_Listen and never retried from the file. The later File.Delete
            ' calls on this path find no file, which File.Delete does not treat as an error.
            File.Delete(m_File)

            ' "API" is matched case-insensitively. The whole field array is passed on, because the
            ' API path reads fields 8 and 9 and gives fields 1 and 4 a different meaning.
            If _SQLIP.ToUpper = "API" Then
                SignINV_API(dataPart)
                Continue For
            End If
            Dim isTT78 = False
            ' Without a tax code no certificate can be chosen. The session is sent in the merchant
            ' position because no merchant is known yet, and returning here ends the whole call.
            If String.IsNullOrWhiteSpace(_signerTaxcode) Then
                norsavanApplicationFunction.InsW_Listen(_Session, "-1", "MISSING_SIGNER_TAXCODE", _Session, "", _oID, "")
                Util.WriteLogs(False, "LoadDataFile", "Missing partition data (only " & dataPart.Length & " / 8 fields", Util.CreateLogFile(Util.LogType.ERROR), True)
                File.Delete(m_File)
                Return Nothing
            End If


            ' These stay empty until the first row is read, so failures before that point are
            ' reported with empty request type, merchant and sample.
            Dim _ValuExc As String = "", _CmpnID As String = "", _SampleID As String = "", _reqUser As String = ""
            Dim _Req_Date As DateTime = Now, isTT78_BTH As Boolean = False

            ' Requests pointing at either of these two listed server values are dropped without
            ' any database work.
            If (_SQLIP = "203.0.113.22" Or _SQLIP = "203.0.113.78,5171") Then
                File.Delete(m_File)
                Continue For
            Else
                Dim sendParams = Util.EncryptNORSAVAN(_SQLIP & "|-|" & _SQLUSER & "|-|" & _SQLPASS, cryptKey)
                ' These shared connection strings are rebuilt for each request. GetSigntoken,
                ' TranferMTT, Norvaria_Response and the queries below all read strCn_NORVARIA, so it must
                ' be set before any of them.
                strCn_NORVARIA = "Data Source=" & _SQLIP.Trim & ";Initial Catalog=NorsavanNORVARIA; User Id= " & _SQLUSER.Trim & "; Password=" & _SQLPASS.Trim & ";"
                ' Uses the same server and credentials as strCn_NORVARIA, but a different catalog.
                strCn_PVAT = "Data Source=" & _SQLIP.Trim & ";Initial Catalog=NorsavanControlNORVARIA; User Id= " & _SQLUSER.Trim & "; Password=" & _SQLPASS.Trim & ";"

                Dim dt As New DataTable
                Dim cmdGet As String = ""
                Try
                    ' The status list holds the same six request types that the Select Case below
                    ' handles, so the query returns only rows this loop can act on.
                    cmdGet = "EXEC getRequest_ByOID_v20 '" & SqlText(_oID) & "', '0|1|3|4|5|6', '" & SqlText(_Session) & "'"
                    dt = Funtion.ConnectSQL_SR.getData(cmdGet, strCn_NORVARIA, True)
                    Util.WriteLogs(True, "SignInvoice_BySeller_v20.[GET THONG TIN]", _oID & "|" & _Session & "-->" & dt.Rows.Count, Util.CreateLogFile(Util.LogType.INFO), False)
                    ' Returning here ends the call without handling any other work in this file.
                    If dt.Rows.Count = 0 Then
                        Util.WriteLogs(False, "EXEC getRequest_ByOID_v20, Rows = 0", cmdGet, Util.CreateLogFile(Util.LogType.ERROR), False)
                        norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "INVALID", _CmpnID, _SampleID, _oID, "Không tìm thấy dữ liệu, vui lòng kiểm tra.")
                        Return False
                    End If
                    ' The first row's merchant and sample feed the certificate-list refresh and
                    ' TranferMTT, even when later rows differ.
                    _CmpnID = dt.Rows(0)("MerchantID")
                    _SampleID = dt.Rows(0)("SampleID")
                    ' Counts rows whose TT78CharIdent is not 'M'. A count of zero means every row
                    ' is marked 'M', and the whole set goes through the batch transfer instead of
                    ' the row loop.
                    Dim tt78Request As Integer = dt.Select("TT78CharIdent <> 'M'").Count
                    If tt78Request = 0 Then
                        ' TranferMTT signs as TT78 too, so it needs the registered-certificate list the row loop below reads.
                        If merchantRegisToken.taxCode <> _signerTaxcode Or DateDiff(DateInterval.Hour, merchantRegisToken.lastUpdate, Now) > 1 Then merchantRegisToken = New RegisTokenByMerchant() With {.lastUpdate = Now, .taxCode = _signerTaxcode, .tokenList = norsavanApplicationFunction.GetTT78RegisToken(_CmpnID, _signerTaxcode)}
                        ' The result of TranferMTT is not checked, because it already reports its
                        ' own failures through InsW_Listen.
                        TranferMTT(_Session, _CmpnID, _signerTaxcode, dt, m_File, _ValuExc, _SampleID, _oID)
                        File.Delete(m_File)
                        Continue For
                    End If

                    HasSignTemp = False
                    ' Rows are handled in query order. Each row overwrites the shared variables
                    ' above, so any later report uses the values of the row being handled.
                    For Each row As DataRow In dt.Rows
                        Try
                            _ValuExc = row("ValuExc")
                            _CmpnID = row("MerchantID")
                            _SampleID = row("SampleID")
                            _reqUser = row("ValuExc")
                            _Req_Date = row("Req_Date")
                            isTT78 = CBool(row("IsTT78"))
                            isTT78_BTH = retBoolean(row("IsUseBTH"))
                            _oID = row("OID")
                        Catch ex As Exception
                            Util.WriteLogs(False, "SignInvoice_BySeller_v20.[GET THONG TIN]", cmdGet & vbNewLine & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
                            File.Delete(m_File)
                            ' Continue For here skips only the row with unreadable fields; the
                            ' remaining rows are still processed.
                            Continue For
                        End Try
                        Util.WriteLogs(True, "Init Sign", _oID & "|" & _ValuExc & "|IsTT78: " & isTT78.ToString & "|IsTT78_BTH: " & isTT78_BTH.ToString, Util.CreateLogFile(Util.LogType.INFO), False)
                        ' _ValuExc is a string compared with numbers, so VB converts it. Types 4
                        ' and 6 count as revocations, and _revoke is passed to GetSigntoken as
                        ' allowPreToken.
                        Dim _revoke As Boolean = _ValuExc = 4 Or _ValuExc = 6

                        ' Fetches the registered serials again when the tax code changes or the
                        ' list is stale. DateDiff in hours truncates, so a list fetched 90 minutes
                        ' ago gives 1 and is kept, while one fetched 2 hours ago is refreshed.
                        If isTT78 And (merchantRegisToken.taxCode <> _signerTaxcode Or DateDiff(DateInterval.Hour, merchantRegisToken.lastUpdate, Now) > 1) Then
                            merchantRegisToken = New RegisTokenByMerchant() With {
                                                                            .lastUpdate = Now,
                                                                            .taxCode = _signerTaxcode,
                                                                            .tokenList = norsavanApplicationFunction.GetTT78RegisToken(_CmpnID, _signerTaxcode)
                                                                            }
                        End If
                        ' _signerToken keeps its certificate across requests of the same tax code
                        ' once TaxNumber is set. Any failure stops all remaining rows and leaves
                        ' TaxNumber empty, so the next request selects again.
                        If Not GetSigntoken(_Session, _CmpnID, _signerTaxcode, isTT78, _revoke) Then
                            ' An Exception code arrives as "Exception|message", so the Replace
                            ' keeps "|message", e.g. "Exception|Access denied" is sent as "|Access
                            ' denied".
                            Select Case _errorMessage.ToUpper
                                Case "NO_TOKEN_FOUND"
                                    Util.WriteLogs(False, "SelectTokenForMerchant", "Không tìm thấy CKS với mst: " & _signerTaxcode & " trên máy - file:" & m_File, Util.CreateLogFile(Util.LogType.ERROR), True)
                                    norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, _errorMessage.ToUpper, _CmpnID, _SampleID, _oID, "")
                                Case "NO_REGIS_CQT", "TOKEN_NOT_VALID"
                                    Util.WriteLogs(False, "SelectTokenForMerchant", "CKS: " & IIf(_signerToken.IsNoRegisToken, " chưa đăng ký với cơ quan thuế.", " đã hết hạn hoặc chưa tới thời điểm sử dụng.") & " > " & _signerTaxcode & "  - file:" & m_File, Util.CreateLogFile(Util.LogType.ERROR), True)
                                    norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, _errorMessage.ToUpper, _CmpnID, _SampleID, _oID, "")
                                Case "NO_TOKEN_SELECTED"
                                    Util.WriteLogs(False, "frmNorvaria_TokenSelect", "Chưa chọn cks/ không có cks " & _signerTaxcode & "  - file:" & m_File, Util.CreateLogFile(Util.LogType.ERROR), True)
                                    norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, _errorMessage.ToUpper, _CmpnID, _SampleID, _oID, "")
                                Case Else
                                    If _errorMessage.StartsWith("Exception") Then
                                        norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "Exception", _CmpnID, _SampleID, _oID, _errorMessage.Replace("Exception", ""))
                                    Else
                                        norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "UNKNOW", _CmpnID, _SampleID, _oID, _errorMessage.ToUpper)
                                    End If
                            End Select
                            File.Delete(m_File)
                            ' Any certificate failure ends the whole call, and the rows not yet
                            ' handled stay in the queue.
                            Return False
                        End If

                        Util.WriteLogs(True, "Exec Valuexc", _oID & "|" & _ValuExc, Util.CreateLogFile(Util.LogType.INFO), False)
                        ' GetSigntoken selects again when the cached certificate is for another
                        ' tax code, so after its success TaxNumber is this tax code.
                        If _signerToken.TaxNumber = _signerTaxcode Then
                            ' Any type other than 0, 1, 3, 4, 5 or 6 matches no case and gets no
                            ' Norvaria_Response call, so its queue row is left in place.
                            Select Case CInt(_ValuExc)
                                'sử dụng 1 token để forcus giữ phiên cks
                                Case 0, 1, 3
                                    Dim resDesc As String = ""
                                    Dim _transID As String = "", _manualNo As String = "", retKey As String = ""
                                    If norsavanApplicationFunction.NORVARIA_Sign(_oID, _signerToken, 0, "", 0, resDesc, False, _transID, _manualNo, retKey) Then
                                        Util.WriteLogs(True, "NORVARIA_Sign", _oID & "-> SIGN - DONE ", Util.CreateLogFile(Util.LogType.INFO), False)

                                        ''TVAN
                                        If isTT78_BTH Then
                                            Util.WriteLogs(True, "NORVARIA_Sign", _oID & "-> Use BTH -> NO TRANFER TO TCT ", Util.CreateLogFile(Util.LogType.INFO), False)
                                        End If
                                        ' Only TT78 rows without BTH are sent on through TVAN,
                                        ' after the signature has succeeded.
                                        If isTT78 And isTT78_BTH = False Then
                                            Util.WriteLogs(True, "NORVARIA_Sign", _oID & "-> TVAN START", Util.CreateLogFile(Util.LogType.INFO), False)
                                            Dim resErr As String = ""
                                            Dim tvanCode As String = ""
                                            Dim mccqt As String = ""
                                            Dim dtInvoice As DataTable
                                            Dim tvanBaseURL As String = ""
                                            Dim dbTVANConnStr As String = ""
                                            ' Rows(0) requires the signed invoice to exist in
                                            ' Norvaria_Invoices under this OID.
                                            dtInvoice = Funtion.ConnectSQL_SR.getDataDs("select top(1) InvcCode,invcSign from Norvaria_Invoices with(nolock) where OID= '" & SqlText(_oID) & "'", strCn_NORVARIA, True).Tables(0)
                                            retKey = ""
                                            ' An empty or Nothing mID counts as a failed send, and
                                            ' resErr supplies the text for that report.
                                            Dim mID As String = norsavanApplicationFunction.InsTVANRequest(_oID, dtInvoice.Rows(0)("InvcCode"), _SampleID, dtInvoice.Rows(0)("invcSign"), _CmpnID, "", "", resErr, dbTVANConnStr, retKey, mccqt, tvanCode, tvanBaseURL, _signerToken)
                                            Util.WriteLogs(True, "NORVARIA_Sign", _oID & "-> TVAN - MTDiep>>" & mID, Util.CreateLogFile(Util.LogType.INFO), False)
                                            If resErr <> "" Then Util.WriteLogs(False, "NORVARIA_Sign", _oID & "-> TVAN - ERROR>>" & resErr, Util.CreateLogFile(Util.LogType.INFO), False)

                                            If mID IsNot Nothing AndAlso mID <> "" Then
                                                ' When the TVAN code is W.VAN (in any letter case),
                                                ' ReLoad_MCCQT is not called; the message is only
                                                ' logged as OK.
                                                If tvanCode.ToUpper <> "W.VAN" Then ReLoad_MCCQT(mID, dbTVANConnStr, tvanBaseURL)
                                                Util.WriteLogs(True, "NORVARIA_Sign", _oID & "-> TVAN - OK: " & tvanCode.ToUpper, Util.CreateLogFile(Util.LogType.INFO), False)
                                            Else
                                                ' The invoice is already signed at this point, so
                                                ' the row is still completed below, and a DONE or
                                                ' warning status follows this ERROR report.
                                                norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "ERROR", _CmpnID, _SampleID, _oID, "Lỗi gửi dữ liệu đến CQT: ".ToUpper & vbNewLine & resErr)
                                                Util.WriteLogs(False, "NORVARIA_Sign", _oID & "-> OK | TVAN - ERR: " & resErr, Util.CreateLogFile(Util.LogType.ERROR), False)
                                            End If
                                        End If

                                        ' Norvaria_Response removes the queue row and records the
                                        ' response in one batch.
                                        Norvaria_Response(True, _oID, _ValuExc, _CmpnID, _SampleID, _reqUser, _Req_Date)

                                        ' The warning text after "TOKEN_EXP_WARNING|" is passed on
                                        ' as the message, and DONE is not sent for this row.
                                        If resDesc.ToUpper.Contains("TOKEN_EXP_WARNING".ToUpper) Then
                                            norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "TOKEN_EXP_WARNING".ToUpper, _CmpnID, _SampleID, _oID, resDesc.Replace("TOKEN_EXP_WARNING|", ""))
                                        Else
                                            norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "DONE".ToUpper, _CmpnID, _SampleID, _oID, "OK")
                                        End If

                                        Util.WriteLogs(True, "NORVARIA_Sign", _oID & "-> COMPLETED", Util.CreateLogFile(Util.LogType.INFO), False)

                                    Else
                                        ' A failed signature still removes the queue row, because
                                        ' Norvaria_Response with False deletes it without
                                        ' recording a response.
                                        Norvaria_Response(False, _oID, _ValuExc, _CmpnID, _SampleID, _reqUser, _Req_Date)
                                        Util.WriteLogs(False, "NORVARIA_Sign", _oID & "-> FAIL: " & resDesc, Util.CreateLogFile(Util.LogType.ERROR), False)

                                        ' The first matching substring decides the status. A
                                        ' resDesc containing both INVALID and PaymObjcATypeID
                                        ' therefore gets the INVALID branch with its own text, not
                                        ' the fixed message.
                                        If resDesc.ToUpper.Contains("was cancelled by the user".ToUpper) Then
                                            norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "USERCANCEL", _CmpnID, _SampleID, _oID, "")
                                        ElseIf resDesc.ToUpper.Contains("TOKEN_NOT_FOUND".ToUpper) Then
                                            norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "TOKEN_NOT_FOUND", _CmpnID, _SampleID, _oID, "")
                                        ElseIf resDesc.ToUpper.Contains("NOT_BEFORE_DATE".ToUpper) Then
                                            norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "NOT_BEFORE_DATE".ToUpper, _CmpnID, _SampleID, _oID, resDesc.Replace("NOT_BEFORE_DATE|", ""))
                                        ElseIf resDesc.ToUpper.Contains("REQUIRED_SIGN_BEFORE".ToUpper) Then
                                            norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "REQUIRED_SIGN_BEFORE".ToUpper, _CmpnID, _SampleID, _oID, resDesc.Replace("REQUIRED_SIGN_BEFORE|", ""))
                                        ElseIf resDesc.ToUpper.Contains("INVALID".ToUpper) Then
                                            norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "INVALID", _CmpnID, _SampleID, _oID, resDesc.Replace("INVALID|", ""))
                                        ElseIf resDesc.ToUpper.Contains("PaymObjcATypeID".ToUpper) Then
                                            norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "INVALID", _CmpnID, _SampleID, _oID, "Số hóa đơn đã phát sinh, vui lòng kiểm tra hoặc liên hệ bộ phận hỗ trợ.")
                                        Else
                                            norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "ERR.UNKNOW", _CmpnID, _SampleID, _oID, resDesc)
                                        End If
                                    End If

                                ' Types 4 and 6 both cancel the invoice. As with signing, the
                                ' queue row is removed whether or not the cancel succeeds.
                                Case 4, 6
                                    Dim retKey As String = ""
                                    If norsavanApplicationFunction.NORVARIA_Cancel(_oID, "Auto on server", _signerToken, retKey) Then
                                        Norvaria_Response(True, _oID, _ValuExc, _CmpnID, _SampleID, _reqUser, _Req_Date)
                                        Util.WriteLogs(True, "NORVARIA_Cancel", _oID & "-> OK", Util.CreateLogFile(Util.LogType.INFO), False)
                                    Else
                                        Norvaria_Response(False, _oID, _ValuExc, _CmpnID, _SampleID, _reqUser, _Req_Date)
                                        Util.WriteLogs(False, "NORVARIA_Cancel", _oID & "-> FAIL", Util.CreateLogFile(Util.LogType.ERROR), False)
                                    End If
                                ' Type 5 converts the invoice, and its queue row is handled the
                                ' same way as for a cancel.
                                Case 5
                                    Dim retKey As String = ""
                                    If norsavanApplicationFunction.NORVARIA_Convert(_oID, "Auto on server", _signerToken, retKey) Then
                                        Norvaria_Response(True, _oID, _ValuExc, _CmpnID, _SampleID, _reqUser, _Req_Date)
                                        Util.WriteLogs(True, "NORVARIA_Convert", _oID & "-> OK", Util.CreateLogFile(Util.LogType.INFO), False)
                                    Else
                                        Norvaria_Response(False, _oID, _ValuExc, _CmpnID, _SampleID, _reqUser, _Req_Date)
                                        Util.WriteLogs(False, "NORVARIA_Convert", _oID & "-> FAIL", Util.CreateLogFile(Util.LogType.ERROR), False)
                                    End If
                            End Select
                        End If
                    Next
                Catch ex As Exception
                    ' Any other exception stops the rows of this request. It is reported with
                    ' whichever row values were read last.
                    norsavanApplicationFunction.InsW_Listen(_Session, _ValuExc, "ERROR EXCEPTION", _CmpnID, _SampleID, _oID, ex.Message)
                    Util.WriteLogs(False, "SignInvoice_BySeller_v20.getRequest_ByOID", cmdGet & vbNewLine & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
                End Try
                File.Delete(m_File)
            End If
        Next

        ' Reached after the single chosen file has been handled, whatever the outcome of its
        ' single rows.
        Return True
    End Function
    ''' <summary>
    ''' Sends every requested invoice in one TVAN message. It selects the certificate in TT78 mode
    ''' with allowPreToken False, checks and builds XML for each OID row, then calls
    ''' InsTVANRequest_POS once. After that it records the MCCQT values and logs the message with
    ''' its OIDs. If any row fails, the method returns before anything is sent; once the send
    ''' succeeds it returns True even if logging the message fails.
    ''' </summary>
    Private Function TranferMTT(sessID As String, MerchantID As String, signerTaxcode As String, dtRequest As DataTable, dataFile As String, Optional ValuExc As String = "", Optional SampleID As String = "", Optional _OID As String = "") As Boolean
        ' CmpnID is read later by the TVAN_TD_MTT_Ins command, so it must be set before that
        ' command is built.
        CmpnID = MerchantID
        ' Mapping failures to statuses here matches Sign_Invoice, except that the file name passed
        ' in appears only in the log text.
        If Not GetSigntoken(sessID, MerchantID, signerTaxcode, True, False) Then
            Select Case _errorMessage.ToUpper
                Case "NO_TOKEN_FOUND"
                    Util.WriteLogs(False, "SelectTokenForMerchant", "Không tìm thấy CKS với mst: " & signerTaxcode & " trên máy - file:" & dataFile, Util.CreateLogFile(Util.LogType.ERROR), True)
                    norsavanApplicationFunction.InsW_Listen(sessID, ValuExc, _errorMessage.ToUpper, MerchantID, SampleID, _OID, "")
                Case "NO_REGIS_CQT", "TOKEN_NOT_VALID"
                    Util.WriteLogs(False, "SelectTokenForMerchant", "CKS: " & IIf(_signerToken.IsNoRegisToken, " chưa đăng ký với cơ quan thuế.", " đã hết hạn hoặc chưa tới thời điểm sử dụng.") & " > " & signerTaxcode & "  - file:" & dataFile, Util.CreateLogFile(Util.LogType.ERROR), True)
                    norsavanApplicationFunction.InsW_Listen(sessID, ValuExc, _errorMessage.ToUpper, MerchantID, SampleID, _OID, "")
                Case "NO_TOKEN_SELECTED"
                    Util.WriteLogs(False, "frmNorvaria_TokenSelect", "Chưa chọn cks/ không có cks " & signerTaxcode & "  - file:" & dataFile, Util.CreateLogFile(Util.LogType.ERROR), True)
                    norsavanApplicationFunction.InsW_Listen(sessID, ValuExc, _errorMessage.ToUpper, MerchantID, SampleID, _OID, "")
                Case Else
                    If _errorMessage.StartsWith("Exception") Then
                        norsavanApplicationFunction.InsW_Listen(sessID, ValuExc, "Exception", MerchantID, SampleID, _OID, _errorMessage.Replace("Exception", ""))
                    Else
                        norsavanApplicationFunction.InsW_Listen(sessID, ValuExc, "UNKNOW", MerchantID, SampleID, _OID, _errorMessage.ToUpper)
                    End If
            End Select
            Return False
        End If


        ''chuyển dữ liệu đi TCT
        Dim dataXML As New List(Of String)
        Dim dataMDH As New List(Of String)
        Dim curOID As String = ""
        ''tìm tên lưu trữ
        Dim norvaria_SampleName As String = ""
        Dim mCompanyName As String = ""
        Dim dt_MCCQT As New List(Of InvMaCQT)
        Dim m_SignInv As New SignInvoice
        m_SignInv.sellerTaxcode = signerTaxcode
        m_SignInv.norvariaConnectionStr = strCn_NORVARIA
        Dim mRunDir = Application.StartupPath

        For Each row As DataRow In dtRequest.Rows
            curOID = row("OID")
            Dim dsInv As DataSet = Nothing
            ' A Nothing result means ValidToSign rejected the OID; its error message is reported
            ' and the whole batch stops.
            Dim m_Inv As EInvoiceEx = m_SignInv.ValidToSign(row("OID"), dsInv)
            If m_Inv Is Nothing Then
                _errorMessage = m_SignInv.GetErrorMessage
                Util.WriteLogs(False, "ValidToSign", _errorMessage, Util.CreateLogFile(Util.LogType.ERROR), False)
                norsavanApplicationFunction.InsW_Listen(sessID, ValuExc, "INVALID", MerchantID, SampleID, curOID, "Lỗi lấy dữ liệu: " & _errorMessage)
                Return False
            End If
            Dim _StoreName As String = m_Inv.CreateStoreName
            ' This is overwritten on every row, so the batch message carries the last row's sample
            ' name and sign.
            norvaria_SampleName = (m_Inv.Norvaria_SampleName & m_Inv.Norvaria_InvcSign).ToUpper

            ' Each row gets its own folder under temp\<today as yyyyMMdd>, and the five random
            ' characters keep names apart when two rows share a store name.
            Dim tmpXMLDir = (Path.Combine(mRunDir, "temp", Format(Today(), "yyyyMMdd"), _StoreName & "_" & Format(Now(), "HHii") & Util.RandomString(5, True)))
            Dim exeDir As String = Path.Combine(mRunDir, "NORVARIA", "Template")
            Directory.CreateDirectory(tmpXMLDir)

            Dim strXMLPath As String = (Path.Combine(tmpXMLDir, _StoreName & ".xml"))
            ' CreateXMLData writes the invoice file to strXMLPath, which is then loaded back here
            ' for editing.
            If m_Inv.CreateXMLData(strXMLPath, exeDir, EInvoiceEx.InvStatus.PREPARE, "") Then
                Dim xDoc As New XmlDocument
                xDoc.Load(strXMLPath)
                ' If the XML has no //HDon/DLHDon, tmpHDon is Nothing, and the exception on the
                ' next lines goes up to Sign_Invoice's handler.
                Dim tmpHDon As XmlElement = xDoc.SelectSingleNode("//HDon/DLHDon")
                Dim _docIdAttr As XmlAttribute = xDoc.CreateAttribute("Id")
                ' The Id is "hd-" + sample name and sign + "-" + retNumeric of the invoice code,
                ' all in lower case. For example, sample name "1C25TAB" gives an Id starting
                ' "hd-1c25tab-".
                _docIdAttr.Value = ("hd-" & norvaria_SampleName & "-" & Funtion.retNumeric(m_Inv.Norvaria_InvcCode)).ToLower
                ' All existing attributes of DLHDon are removed, so Id is its only attribute.
                tmpHDon.Attributes.RemoveAll()
                tmpHDon.Attributes.Append(_docIdAttr)
                _signerToken.RemoveEmptyXMLTag(xDoc, True)
                ' dataXML and dataMDH are filled together, so entry i of each refers to the same
                ' invoice.
                dataXML.Add(xDoc.InnerXml)
                dataMDH.Add(m_Inv.OID)
            Else
                _errorMessage = m_Inv.GetErrorMessage
                Util.WriteLogs(False, "ValidToSign", _errorMessage, Util.CreateLogFile(Util.LogType.ERROR), False)
                norsavanApplicationFunction.InsW_Listen(sessID, ValuExc, "TranferMTT", MerchantID, SampleID, curOID, "Lỗi tạo dữ liệu: " & _errorMessage)
                Return False
            End If
            ''update HMCQT nếu xác nhận QT937 với gửi kèm hóa đơn
            dt_MCCQT.Add(New InvMaCQT(curOID, m_Inv.MTT_GenCode, m_Inv.Norvaria_ReferenNo))
            mCompanyName = m_Inv.MerchantInfo.Norvaria_MerchantName
        Next
        ' The loop above either adds one entry per row or returns, so this case is reached only
        ' when dtRequest has no rows.
        If dataXML.Count = 0 Then
            _errorMessage = "Không tạo được dữ liệu hóa đơn"
            Util.WriteLogs(False, "ValidToSign", _errorMessage, Util.CreateLogFile(Util.LogType.ERROR), False)
            norsavanApplicationFunction.InsW_Listen(sessID, ValuExc, "INVALID", MerchantID, SampleID, curOID, "Lỗi lấy dữ liệu: " & _errorMessage)
            Return False
        End If


        Dim mID As String = ""

        'thêm giao dịch chuyển bảng kê vào TVAN_TDiepHD_MTT
        Dim _FKey = ""
        Dim _mID = ""
        Dim oRequest As String = ""

        Dim m_Tranfer As New TVANTranfer
        m_Tranfer.sellerTaxcode = signerTaxcode
        m_Tranfer.norvariaConnectionStr = strCn_NORVARIA
        ' Returns the message code on success or Nothing on failure; the code becomes the key for
        ' the records written below.
        Dim retMTDiep As String = m_Tranfer.InsTVANRequest_POS(dataXML, norvaria_SampleName, MerchantID, mCompanyName, _signerToken)
        If retMTDiep Is Nothing Then
            _errorMessage = m_Tranfer.GetErrorMessage
            ' Reported with the _OID argument, not curOID, so the report names the OID that
            ' Sign_Invoice passed in.
            norsavanApplicationFunction.InsW_Listen(sessID, ValuExc, "ERROR", MerchantID, SampleID, _OID, "Lỗi gửi dữ liệu đến CQT: ".ToUpper & vbNewLine & _errorMessage)
            Return False
        End If

        'update mcqt 
        Dim cmd_updMCCQT = ""
        ' One UPDATE per invoice is joined into a single batch. It runs only after a successful
        ' send and sits outside the Try, so its exceptions go up to the caller.
        For Each itm In dt_MCCQT
            cmd_updMCCQT &= " update norvaria_invoices set MCCQT='" & SqlText(itm.maCQT) & "' where oid ='" & SqlText(itm.oid) & "' ;"
        Next
        Dim dBase As New DBHelpEx(strCn_NORVARIA, 36000, True)
        If cmd_updMCCQT <> "" Then dBase.ExeQuery(cmd_updMCCQT, Nothing, CommandType.Text)

        Try
            ' The record is stamped with the server time held in _signerToken, formatted with an
            ' unpadded hour (e.g. 9:05:07).
            cmd_updMCCQT = "Exec TVAN_TD_MTT_Ins '" & SqlText(CmpnID) & "', '" & SqlText(retMTDiep) & "','" & Format(_signerToken.dateNow, "yyyy-MM-dd H:mm:ss") & "', 'appsign', 1; " & vbNewLine
            ' Existing details for this message code are deleted before they are inserted again,
            ' so a repeated run does not add the same rows twice.
            cmd_updMCCQT &= " Delete from TVAN_TDiepHD_MTT_Details where MaTDiep = '" & SqlText(retMTDiep) & "'; "
            dBase.ExeQuery(cmd_updMCCQT, Nothing, CommandType.Text)
            Dim totalOID As Integer = dataMDH.Count
            Dim idx As Integer = 0
            Dim oidJoined As String = String.Join(",", dataMDH)
            ' All OIDs are passed in one comma-joined string, e.g. "A1,B2", and dataMDH keeps the
            ' same order as the XML that was sent.
            cmd_updMCCQT = "exec TVAN_TD_MTT_InsDetails_Multi '" & SqlText(retMTDiep) & "', '" & SqlText(oidJoined) & "', '" & SqlText(SampleID) & "', N'';"
            dBase.ExeQuery(cmd_updMCCQT, Nothing, CommandType.Text)
        Catch ex As Exception
            ' A failure here is reported, but the invoices have already been sent, so the method
            ' still returns True.
            norsavanApplicationFunction.InsW_Listen(sessID, ValuExc, "TranferMTT/ERROR EXCEPTION", MerchantID, SampleID, _OID, Util.GetExMsg(ex))
            Util.WriteLogs(False, "SignInvoice_BySeller.TranferMTT/Save LogTranfer POS", Util.GetExMsg(ex), Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Selects the signing certificate unless one is already cached for signerTaxcode (TaxNumber).
    ''' TaxNumber is set only on success, and every failure path leaves it empty.
    ''' </summary>
    Private Function GetSigntoken(sessID As String, MerchantID As String, signerTaxcode As String, IsTT78 As Boolean, allowPreToken As Boolean) As Boolean

        Try
            _signerToken.norvariaDBConnStr = strCn_NORVARIA
            _signerToken.GetServerDate()
            _signerToken.IsSignInvTT78 = IsTT78
            _signerToken.tt78RegisTokenSerial = merchantRegisToken.tokenList.ToArray

            If _signerToken.TaxNumber <> signerTaxcode Then

                Util.WriteLogs(True, "Get Token", "INIT", Util.CreateLogFile(Util.LogType.INFO), False)
                ' No certificate for this tax code on the machine gives NO_TOKEN_FOUND before any
                ' merchant setting is read.
                Dim _tokens As X509Certificate2Collection = _signerToken.GetAllTokenOfMerchant(signerTaxcode, False)
                If _tokens Is Nothing OrElse _tokens.Count = 0 Then
                    _signerToken.TaxNumber = ""
                    _errorMessage = "NO_TOKEN_FOUND"
                    Return False
                End If
                ' A Nothing result means the merchant has no stored "default" setting, so the
                ' certificate is chosen by GetDefault_Token from the ones found.
                Dim dtTokenSetting As DataTable = _signerToken.getTokenSetting(MerchantID, strCn_NORVARIA, "default")
                If dtTokenSetting Is Nothing Then
                    If Not _signerToken.GetDefault_Token(_tokens, signerTaxcode, allowPreToken) Then
                        _signerToken.TaxNumber = ""
                        ' IsNoRegisToken decides which code is reported: NO_REGIS_CQT when it is
                        ' True, TOKEN_NOT_VALID otherwise.
                        _errorMessage = IIf(_signerToken.IsNoRegisToken, "NO_REGIS_CQT", "TOKEN_NOT_VALID")
                        Return False
                    End If
                    ' Except in revoke mode, the chosen certificate's serial, subject and validity
                    ' dates are saved for the merchant through SaveTokenForMerchant.
                    If Not allowPreToken Then
                        Dim primaryToken As X509Certificate2 = _signerToken.Get_X509Verity()
                        _signerToken.SaveTokenForMerchant(MerchantID, strCn_NORVARIA, primaryToken.SerialNumber, primaryToken.Subject, primaryToken.NotAfter, primaryToken.NotBefore, "mosignture")
                    End If
                    _signerToken.TaxNumber = signerTaxcode
                Else
                    ' When the stored setting matches no usable certificate, the user is asked to
                    ' choose one, unless this is TT78 signing with an unregistered certificate,
                    ' which fails at once.
                    If Not _signerToken.GetToken_ByPreConfig(dtTokenSetting, _tokens, allowPreToken) Then
                        ' Cleared before the dialog opens, so a value read afterwards can only
                        ' have been set while the dialog was open.
                        selectedTokenSerialNumber = ""
                        If _signerToken.IsSignInvTT78 And _signerToken.IsNoRegisToken Then
                            _errorMessage = "NO_REGIS_CQT"
                            Return False
                        End If
                        With New Norvaria_TokenSelect()
                            ' ShowDialog is modal, so this thread waits until the user closes the
                            ' selection window.
                            .ShowDialog()
                        End With
                        If selectedTokenSerialNumber <> "" Then
                            ' The serial the user picked must still match one of the certificates
                            ' found for this tax code and pass GetToken_BySerialNumber.
                            If Not _signerToken.GetToken_BySerialNumber(selectedTokenSerialNumber, _tokens, signerTaxcode, allowPreToken) Then
                                _signerToken.TaxNumber = ""
                                _errorMessage = IIf(_signerToken.IsNoRegisToken, "NO_REGIS_CQT", "TOKEN_NOT_VALID")
                                Return False
                            End If
                            If Not allowPreToken Then
                                Dim primaryToken As X509Certificate2 = _signerToken.Get_X509Verity()
                                _signerToken.SaveTokenForMerchant(MerchantID, strCn_NORVARIA, primaryToken.SerialNumber, primaryToken.Subject, primaryToken.NotAfter, primaryToken.NotBefore, "mosignture")
                            End If
                            _signerToken.TaxNumber = signerTaxcode
                        Else
                            _signerToken.TaxNumber = ""
                            _errorMessage = "NO_TOKEN_SELECTED"
                            Return False
                        End If
                    Else
                        _signerToken.TaxNumber = signerTaxcode
                    End If
                End If
                ''Nếu dang kí rồi chưa thay đỏi CKS
            Else
                ' The cached certificate is reused without being checked again, and only the reuse
                ' is logged.
                Util.WriteLogs(True, "SelectTokenForMerchant", "MST: " & signerTaxcode & "-> Đã nhập trước đó OK", Util.CreateLogFile(Util.LogType.INFO), False)
            End If
        Catch ex As Exception
            ' The "Exception|" prefix is what the callers' StartsWith("Exception") test looks for.
            _errorMessage = "Exception|" & ex.Message
            Util.WriteLogs(False, "SignInvoice_BySeller_v20.SelectTokenForMerchant", retString(_signerToken.TaxNumber) & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            _signerToken.TaxNumber = ""
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Deletes the queue row for this OID and request type. On success it also inserts a
    ''' Norvaria_Response record with IsAgain 1, the server's getdate() and the original request
    ''' user and date. Both statements run as one batch through a single setData call.
    ''' </summary>
    Private Sub Norvaria_Response(_isResponse As Boolean, _OID As String, ValuExc As String, MerchantID As String, SampleID As String, Req_User As String, Req_Date As Date)
        Dim strCmd As String = ""

        strCmd = " Delete Norvaria_Request where OID = '" & SqlText(_OID) & "' and ValuExc = '" & SqlText(ValuExc) & "'"

        If _isResponse Then
            ' The request date is written with milliseconds (yyyy-MM-dd HH:mm:ss.fff), so the
            ' stored value keeps the original precision.
            strCmd &= " Insert into Norvaria_Response (OID, ValuExc, IsAgain, Crt_Date, CmpnID, SampleID, Req_User, Req_Date) values('" & SqlText(_OID) & "', '" & SqlText(ValuExc) & "', 1, getdate(), '" & SqlText(MerchantID) & "', '" & SqlText(SampleID) & "', '" & SqlText(Req_User) & "', '" & Format(Req_Date, "yyyy-MM-dd HH:mm:ss.fff") & "' ) " & vbCr
        End If

        Funtion.ConnectSQL_SR.setData(strCmd, strCn_NORVARIA, True, 0)
    End Sub

    ''' <summary>
    ''' Returns at once when no message code is given. Every exception is swallowed, so a failure
    ''' here never changes the outcome of the signing that called it.
    ''' </summary>
    Public Sub ReLoad_MCCQT(Optional mTDiep As String = "", Optional dbTVANConnStr As String = "", Optional pbaseURL As String = "")
        If mTDiep = "" Then Exit Sub
        Try
            Dim dBase As New DBHelpEx(dbTVANConnStr, 36000, True)
            ' This query runs inside the same Try, so if it fails, GetUpdate below is skipped as
            ' well.
            Dim dtTranfer As DataTable = dBase.SelectQuery("Exec MonitorINVProcessDetails_CheckCMa_Err '" & SqlText(mTDiep) & "', 1", Nothing, CommandType.Text).Tables(0)
            Dim dGiai As String
            Dim crt_date As Date
            If dtTranfer.Rows.Count > 0 Then
                dGiai = dtTranfer.Rows(0)("DGiai")
                crt_date = CDate(dtTranfer.Rows(0)("crt_date"))
            End If

            Dim _update_MCCQT As New ReUpdate_MCCQT()
            ' The default base URL of ReUpdate_MCCQT is kept unless the TVAN request returned one.
            If pbaseURL <> "" Then _update_MCCQT._baseURL = pbaseURL
            _update_MCCQT.maTDiep = mTDiep
            _update_MCCQT.GetUpdate()
            _update_MCCQT = Nothing
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Reads fields up to index 9, so an API request must have at least ten fields. Field 1 is
    ''' taken as an OID, field 4 is a comma-separated OID list or "%", and fields 6 to 9 are the API
    ''' user, password, URL and report action.
    ''' </summary>
    Private Function SignINV_API(dataPart() As String) As Boolean
        Dim c_oID = dataPart(1)
        Dim signerTaxcode = dataPart(2)
        Dim mSignSession As String = dataPart(3)
        Dim oidList = dataPart(4)
        Dim merchantAPIUSer = dataPart(6)
        Dim merchantAPIPass As String = dataPart(7)
        Dim apiURL As String = dataPart(8)
        Dim merchantAPIURL As String = apiURL
        Dim reportAction As String = dataPart(9)
        Dim reportSession As String = mSignSession

        Dim _processInv As New InvoiceProcess(apiURL, merchantAPIUSer, merchantAPIPass)
        Dim mOid() As String = {}
        ' "%" asks the API for every OID pending in this signing session. An empty answer is
        ' reported as NOTFOUND and nothing is signed.
        If oidList <> "%" Then
            mOid = oidList.Split(",")
        Else
            Dim dtOid = _processInv.GetOIDToSign(mSignSession)
            If dtOid Is Nothing OrElse dtOid.Count = 0 Then
                Util.ReportSignStatus(reportSession, apiURL, reportAction, mSignSession, "NOTFOUND", "No data request found.", "")
                Return False
            End If
            Dim tmp As New List(Of String)
            For Each item In dtOid
                tmp.Add(item.oid)
            Next
            mOid = tmp.ToArray
        End If


        ' The certificate is chosen through InvoiceProcess, not GetSigntoken, so _signerToken and
        ' its cache are not used on this path.
        If Not _processInv.GetSigntoken(signerTaxcode) Then
            Util.ReportSignStatus(reportSession, apiURL, reportAction, mSignSession, "TOKEN_NOT_FOUND", _processInv.GetMessage, "")
            Return False
        End If
        Try
            ' A test signature runs before any invoice is fetched. A cancelled PIN prompt shows up
            ' as an exception whose message contains "cancelled by the user" and is reported as
            ' SIGN_CANCELLED.
            If Not _processInv.CheckSignDigital() Then
                Util.ReportSignStatus(reportSession, apiURL, reportAction, mSignSession, "TOKEN_NOT_VALID", "SIGN_INIT_FAIL", "")
                Util.WriteLogs(False, "CheckSignDigital", _processInv.GetMessage, Util.CreateLogFile(Util.LogType.ERROR), False)
                Return False
            End If
        Catch ex As Exception
            Dim exmsg = Util.GetExMsg(ex)
            If exmsg.Contains("cancelled by the user") Then
                Util.ReportSignStatus(reportSession, apiURL, reportAction, mSignSession, "SIGN_CANCELLED", Util.GetExMsg(ex), "")
                Util.WriteLogs(False, "CheckSignDigital", exmsg, Util.CreateLogFile(Util.LogType.ERROR), False)
                Return False
            Else
                Util.ReportSignStatus(reportSession, apiURL, reportAction, mSignSession, "SIGN_EXCEPTION", Util.GetExMsg(ex), "")
                Util.WriteLogs(False, "CheckSignDigital", exmsg, Util.CreateLogFile(Util.LogType.ERROR), False)
                Return False
            End If
        End Try

        Dim _maxThread As Integer = 2
        Const m_Multisign As Boolean = False
        If m_Multisign And mOid.Count >= 2 Then
            Dim _task0 As Task = Task.Factory.StartNew(Sub() TaskSignInv(0, _maxThread, mSignSession, mOid, apiURL, merchantAPIUSer, merchantAPIPass, reportAction))
            Dim _task1 As Task = Task.Factory.StartNew(Sub() TaskSignInv(1, _maxThread, mSignSession, mOid, apiURL, merchantAPIUSer, merchantAPIPass, reportAction))
            Task.WaitAll(New Task() {_task0, _task1})
        Else
            ' With one task, idx Mod 1 is always 0, so that task handles every OID in order.
            _maxThread = 1
            Dim _task0 As Task = Task.Factory.StartNew(Sub() TaskSignInv(0, _maxThread, mSignSession, mOid, apiURL, merchantAPIUSer, merchantAPIPass, reportAction))
            ' WaitAll blocks until signing is finished, so SignINV_API returns True only after
            ' every OID has been tried, whatever the outcome of each.
            Task.WaitAll(New Task() {_task0})
        End If
        Return True
    End Function

    ''' <summary>
    ''' Handles the OIDs whose index falls to this task. Each one is reported PENDING, its XML is
    ''' fetched, invoices already signed are skipped, and the rest are signed and posted. Each OID
    ''' gets its own DONE or ERROR report, and a failure moves on to the next OID.
    ''' </summary>
    Private Sub TaskSignInv(exeThreadSeprID As Integer, totalThread As Integer, keyID As String, oidList() As String, apiURL As String, apiUser As String, apiPass As String, reportAction As String)
        Dim mSession As String = ""
        Dim oRequest As String = ""
        Dim sXML As String = ""
        Dim mInvoice As New InvoiceProcess(apiURL, apiUser, apiPass)

        For idx = 0 To oidList.Length - 1

            ' Indexes are split by remainder: with totalThread 2, task 0 takes indexes 0, 2, 4 and
            ' task 1 takes 1, 3, 5.
            If idx Mod totalThread <> exeThreadSeprID Then Continue For
            oRequest = oidList(idx)
            ' Status reports use the OID as their session and carry the signing session in keyID.
            mSession = oRequest
            Util.ReportSignStatus(mSession, apiURL, reportAction, keyID, "PENDING", oRequest, oRequest)

            Dim get_res = mInvoice.GetXML_ToSign(New InvParam(oRequest, "", ""))
            If Not get_res.isSuccess Then
                Util.ReportSignStatus(mSession, apiURL, reportAction, keyID, "ERROR", "GET_XML_FAIL", oRequest)
                Util.WriteLogs(False, "InvoiceProcess/GetXML_ToSign", mSession & "-> " & get_res.dataStr & "|" & get_res.rawResponse, Util.CreateLogFile(Util.LogType.ERROR), False)
                Continue For
            Else
                sXML = get_res.dataStr
                Util.WriteLogs(True, "InvoiceProcess/GetXML_ToSign", mSession & "-> Get XML OK", Util.CreateLogFile(Util.LogType.INFO), False)
            End If
            ' A rawResponse of "1" means the invoice was signed before; this is checked only after
            ' a successful fetch.
            If get_res.rawResponse = "1" Then
                Util.ReportSignStatus(mSession, apiURL, reportAction, keyID, "ERROR", "INV_SIGNED", oRequest)
                Util.WriteLogs(False, "InvoiceProcess/GetXML_ToSign", mSession & "-> INV_SIGNED_BEFORE", Util.CreateLogFile(Util.LogType.ERROR), False)
                Continue For
            End If
            Dim mXML As New XmlDocument
            Try
                mXML.LoadXml(sXML)

                Dim returnDate As DateTime = get_res.returnDate
                ' get_res is replaced by the signing result. A parse or signing exception is
                ' reported with its message, and the loop moves on.
                get_res = mInvoice.SignNPostXML(mXML, returnDate, Nothing)
            Catch ex As Exception
                Util.ReportSignStatus(mSession, apiURL, reportAction, keyID, "ERROR", Util.GetExMsg(ex), oRequest)
                Continue For
            End Try
            If get_res.isSuccess Then
                Util.WriteLogs(True, "InvoiceProcess/GetXML_ToSign", mSession & "-> SIGN OK", Util.CreateLogFile(Util.LogType.INFO), False)
                Util.ReportSignStatus(mSession, apiURL, reportAction, keyID, "DONE", "OK", oRequest)
            Else
                Util.WriteLogs(False, "InvoiceProcess/GetXML_ToSign", mSession & "-> SIGN FAIL", Util.CreateLogFile(Util.LogType.ERROR), False)
                Util.ReportSignStatus(mSession, apiURL, reportAction, keyID, "ERROR", mInvoice.GetMessage, oRequest)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Returns "" for Nothing and doubles each apostrophe, e.g. O'Hara becomes O''Hara, so the
    ''' value can sit inside a quoted SQL literal or DataTable filter.
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

End Class
