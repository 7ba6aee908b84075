' Handles one download request: it reads the first matching request log from the DATA folder
' beside the running assembly, decrypts it, splits it into eight semicolon fields and a
' pipe-separated invoice filter, then deletes the request file. It calls GetDownloadINV_Init on
' the SQL Server named in the request to get invoice rows, sample info and other sample content,
' then starts four tasks running ExecDownloadInvFiles. Each task handles the invoice rows whose ID
' modulo 4 equals its index and writes XML, XSLT, HTML and, optionally, PDF files into one folder
' per invoice under _storeDownloadPath. Once every task has finished, the signed PDFs can be
' merged into one file named by invoice-number range, the section's Norvaria_Request rows are
' deleted, and the folder is opened. _storeDownloadPath is settled before the tasks start, and the
' tasks only read it.
Imports System.IO
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Xml
Imports SelectPdf

Public Class DownloadInvFiles
    ''' <summary>
    ''' Download root, which a caller may set before DownloadInvFile runs. If it is blank or its
    ''' drive root does not exist, DownloadInvFile replaces it with a "download" folder beside the
    ''' executable, and every invoice folder is built under it.
    ''' </summary>
    Public _storeDownloadPath As String


    ''' <summary>
    ''' Each call handles at most one request file: the first one Directory.GetFiles returns. When
    ''' none is found it returns without logging.
    ''' </summary>
    Public Sub DownloadInvFile()
        Dim xorkey = ""
        Dim folderPath = IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        Dim dataFolderFile = folderPath & "\DATA"
        Funtion.DirExistsFolder(dataFolderFile)
        ' Matches names such as download_invfiles_01.log in the DATA folder; any other files there
        ' are ignored.
        Dim files = Directory.GetFiles(dataFolderFile, "download_invfiles*.log")
        If files.Length = 0 Then
            Return
        End If
        ' Only files(0) is handled; other matching files stay for later calls.
        Dim xFile = files(0)

        Util.WriteLogs(True, "DownloadInvFile-> LoadDataFile START", xFile, Util.CreateLogFile(Util.LogType.INFO), True)
        Dim encryptedText = ""
        Dim allDataLog = ""
        ' A read or decrypt failure deletes the request, so a file that cannot be decrypted is not
        ' retried on every call.
        Try
            encryptedText = File.ReadAllText(xFile)
            allDataLog = Util.DecryptNORSAVAN(encryptedText, xorkey)
        Catch ex As Exception

            Util.WriteLogs(False, "LoadDataFile", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
            File.Delete(xFile)
            Return
        End Try

        ' Expected layout is command;merchant;sample;section;invoice filter;server;user;password.
        ' Fields after the eighth are ignored.
        Dim cmcData = allDataLog.Split(";"c)
        Try
            If cmcData.Length < 8 Then
                Util.WriteLogs(False, "LoadDataFile", "Missing partition data (only " & cmcData.Length & " / 8 fields", Util.CreateLogFile(Util.LogType.ERROR), True)
                File.Delete(xFile)
                Return
            End If
            Dim cmd As String
            cmd = cmcData(0)
            ' The comparison ignores case; a request with any other command is deleted without a
            ' log entry.
            If Not cmd.ToLower = "download_inv" Then
                File.Delete(xFile)
                Return
            End If
        Catch ex As Exception
            Util.WriteLogs(False, "File.Delete", "Lỗi xóa file: " & xFile, Util.CreateLogFile(Util.LogType.ERROR), True)
            Return
        End Try

        Dim cmMerchantId As String = cmcData(1)
        Dim cmSampleID As String = cmcData(2)
        Dim cmSectionID As String = cmcData(3)
        Dim cmDataInvStr As String = cmcData(4)
        Dim cmIP As String = cmcData(5)
        Dim cmUser As String = cmcData(6)
        Dim cmPass As String = cmcData(7)

        ' The request file is removed here, before any database work, so a later failure does not
        ' cause the same request to run again.
        File.Delete(xFile)

        ' Filter layout is tax code | mode | from | to | sample code | optional PDF flag, where
        ' the mode is either "date" or anything else for a number range.
        Dim dataInv() = cmDataInvStr.Split("|"c)
        Dim mTaXuatHoaDon As String
        Dim fromDateType As String
        Dim FromDate As String
        Dim toDate As String
        Dim FromNo As String
        Dim ToNo As String
        Dim SampleCode As String
        Dim withPdf As Boolean
        If dataInv.Length < 5 Then
            Util.WriteLogs(False, "LoadDataFile", "Missing dataInvStr data (only " & dataInv.Length & " / 5 fields", Util.CreateLogFile(Util.LogType.ERROR), True)
            File.Delete(xFile)
            Return
        End If
        mTaXuatHoaDon = dataInv(0)
        fromDateType = dataInv(1).ToLower()
        ' Example: "T|num|15|20|S|1" gives FromNo "15", ToNo "20", FromDate and toDate both set to
        ' today in yyyy/MM/dd, and withPdf True. In "date" mode the numbers are "0" and "0"
        ' instead.
        FromDate = IIf(fromDateType = "date", dataInv(2), Now.ToString("yyyy/MM/dd"))
        toDate = IIf(fromDateType = "date", dataInv(3), Now.ToString("yyyy/MM/dd"))
        FromNo = IIf(fromDateType <> "date", dataInv(2), "0")
        ToNo = IIf(fromDateType <> "date", dataInv(3), "0")
        SampleCode = dataInv(4)
        withPdf = False
        ' When the sixth field is absent, the index throws and the empty catch leaves withPdf
        ' False. PDFs are made only when the field is exactly "1".
        Try
            withPdf = dataInv(5) = "1"
        Catch ex As Exception

        End Try

        ' The server, user and password come from the request and are trimmed; the database name
        ' is fixed.
        Dim connStr As String = "Data Source=" & cmIP.Trim() & ";Initial Catalog=NorsavanNORVARIA; User Id= " & cmUser.Trim() & "; Password=" & cmPass.Trim() & ";Pooling=true;"
        ' SqlValue doubles quotes inside each literal, while the sample code has its quotes
        ' stripped.
        Dim sqlInitdata = "Exec GetDownloadINV_Init '" & SqlValue(cmMerchantId) & "','" & SqlValue(mTaXuatHoaDon) & "','" & SampleCode.Replace("'", "") & "','" & SqlValue(fromDateType) & "','" & SqlValue(FromDate) & "','" & SqlValue(toDate) & "','" & SqlValue(FromNo) & "','" & SqlValue(ToNo) & "','" & SqlValue(cmSectionID) & "';"
        Dim initDs = Funtion.ConnectSQL_SR.getDataDs(sqlInitdata, connStr, True)
        Util.WriteLogs(True, "GetDownloadINV_Init", "OK", Util.CreateLogFile(Util.LogType.DEBUG), True)
        ' With no invoices the job stops here. The request file is already gone, and Norvaria_Request
        ' is not cleared.
        If initDs.Tables.Count = 0 OrElse initDs.Tables(0).Rows.Count = 0 Then
            Util.WriteLogs(False, "LoadDataFile", "Không tìm thấy dữ liệu kí.", Util.CreateLogFile(Util.LogType.ERROR), True)
            Return

        End If


        ' Fallback: a blank path, or a path whose root drive is missing, is redirected to the
        ' download folder beside the executable.
        If String.IsNullOrWhiteSpace(_storeDownloadPath) Then
            _storeDownloadPath = Path.Combine(folderPath, "download")
        Else
            Dim driveUsed = Path.GetPathRoot(_storeDownloadPath)
            Dim isFolderExists = Directory.Exists(driveUsed)
            If Not isFolderExists Then
                _storeDownloadPath = Path.Combine(folderPath, "download")
            End If
        End If
        ' Kiểm tra thư mục tồn tại
        Directory.CreateDirectory(_storeDownloadPath)

        ' The init result needs at least three tables. Table 1 supplies the sample info (only its
        ' first row is used), and table 2 supplies the other sample content for XSLT building.
        If initDs.Tables(1).Rows.Count = 0 Then
            Util.WriteLogs(False, "LoadDataFile", "Lỗi mẫu hóa đơn, vui lòng kiểm tra.", Util.CreateLogFile(Util.LogType.ERROR), True)
            Return
        End If

        Dim tbInv As DataTable = initDs.Tables(0)
        Dim rowSampleInfo As DataRow = initDs.Tables(1).Rows(0)
        Dim tbOtherSampleContent As DataTable = initDs.Tables(2)

        ' This count must equal the number of tasks started below. Each task passes its index 0 to
        ' 3, and ExecDownloadInvFiles keeps only the rows where ID mod totalThread equals that
        ' index, so each ID lands in exactly one task. For example, ID 10 gives 10 mod 4 = 2,
        ' which goes to task3.
        Dim totalThread As Integer = 4

        Dim task1 = Task.Factory.StartNew(Sub()
                                              ExecDownloadInvFiles(connStr, 0, totalThread, tbInv, rowSampleInfo, tbOtherSampleContent, withPdf, cmSectionID)
                                          End Sub)

        Dim task2 = Task.Factory.StartNew(Sub()
                                              ExecDownloadInvFiles(connStr, 1, totalThread, tbInv, rowSampleInfo, tbOtherSampleContent, withPdf, cmSectionID)
                                          End Sub)

        Dim task3 = Task.Factory.StartNew(Sub()
                                              ExecDownloadInvFiles(connStr, 2, totalThread, tbInv, rowSampleInfo, tbOtherSampleContent, withPdf, cmSectionID)
                                          End Sub)

        Dim task4 = Task.Factory.StartNew(Sub()
                                              ExecDownloadInvFiles(connStr, 3, totalThread, tbInv, rowSampleInfo, tbOtherSampleContent, withPdf, cmSectionID)
                                          End Sub)

        ' The merge below reads the PDFs the tasks wrote, so it must wait for all of them. A
        ' failure on one invoice only skips that invoice, because ExecDownloadInvFiles catches
        ' it per invoice.
        Task.WaitAll(task1, task2, task3, task4)

        Util.WriteLogs(True, "Store All Done", "OK", Util.CreateLogFile(Util.LogType.INFO), False)

        ' The merge runs only when the request's PDF flag was "1".
        If withPdf Then
            Dim pdfFiles As New List(Of String)
            ' The merged pages follow this sort order, by sign and then by code.
            Dim selectRows = tbInv.Select("1=1", "InvcSign ASC, Invccode ASC")
            Dim xForderPath = ""
            Dim formName = ""

            Dim fromNo2 As Integer = 0
            Dim toNo2 As Integer = 0

            For index = 0 To selectRows.Count - 1
                ' The folder and file names must be built the same way as the paths written in
                ' ExecDownloadInvFiles, or File.Exists finds nothing and the invoice is left out
                ' of the merge.
                formName = (selectRows(index)("InvcSign") + "_" + selectRows(index)("Invccode")).Replace("/", "_").ToUpper()
                xForderPath = Path.Combine(_storeDownloadPath, formName, formName + "signed.pdf")
                If File.Exists(xForderPath) Then
                    ' fromNo2 comes from the first existing PDF in sort order, and toNo2 is the
                    ' largest code seen. If retNumeric gives 15 for the first and 20 for the
                    ' largest, the merged file is 15-20.pdf.
                    If fromNo2 = 0 Then
                        fromNo2 = Funtion.retNumeric(selectRows(index)("Invccode"))
                    End If
                    If Funtion.retNumeric(selectRows(index)("Invccode")) > toNo2 Then
                        toNo2 = Funtion.retNumeric(selectRows(index)("Invccode"))
                    End If
                    pdfFiles.Add(xForderPath)
                End If
            Next

            If pdfFiles.Count > 0 Then
                'Merge file
                Try
                    ' The source documents stay open until the merged document is saved, because
                    ' it appends them; they are closed only afterwards. A merge failure is logged
                    ' and the Norvaria_Request delete still runs.
                    Dim MergePdf = New PdfDocument()
                    Dim mergePdfFiles As New List(Of PdfDocument)
                    For Each pdfLink In pdfFiles
                        If Not File.Exists(pdfLink) Then
                            Continue For
                        End If
                        Dim mergePdfFile = New PdfDocument(pdfLink)
                        MergePdf.Append(mergePdfFile)
                        mergePdfFiles.Add(mergePdfFile)
                    Next
                    MergePdf.Save(Path.Combine(_storeDownloadPath, fromNo2.ToString() & "-" & toNo2.ToString() & ".pdf"))
                    MergePdf.Close()
                    For Each mergePdfFile In mergePdfFiles
                        mergePdfFile.Close()
                    Next
                    Util.WriteLogs(True, "Merge All PDFs Done", "OK", Util.CreateLogFile(Util.LogType.INFO), False)
                Catch ex As Exception
                    Util.WriteLogs(False, "Merge All PDFs FAIL", ex.Message, Util.CreateLogFile(Util.LogType.INFO), False)
                End Try
            End If
        End If

        'Delete Norvaria_Request where SectionID = @SectionID and ValuExc = '10'
        Funtion.ConnectSQL_SR.ExeQuery(connStr, "Delete from Norvaria_Request where SectionID = '" & SqlValue(cmSectionID) & "' and ValuExc = '10' ", Nothing, CommandType.Text, "", 0)

        Util.WriteLogs(True, "DownloadFile_completed", "OK", Util.CreateLogFile(Util.LogType.INFO), False)
        ' Opening the folder is best effort, as in DownloadInvFiles_API: a shell error must not stop timer 7.
        Try
            Process.Start(_storeDownloadPath)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Prepares a value for a single-quoted T-SQL literal by doubling every quote, so a'b becomes
    ''' a''b. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function SqlValue(value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Worker for one partition, running at the same time as three other calls on the same
    ''' DataTables and only reading them. Each invoice has its own Try, so one failure is logged and
    ''' the loop moves on. The outer catch covers failures while reading sample info or selecting
    ''' rows, and such a failure abandons the whole partition.
    ''' </summary>
    Private Sub ExecDownloadInvFiles(connStr As String,
                                        exeThreadSeprID As Integer,
                                        _totalTask As Integer,
                                        _tbInv As DataTable,
                                        _rowSampleInfo As DataRow,
                                        _tbOtherSampleContent As DataTable,
                                        withPdf As Boolean,
                                        requestSessionID As String)
        Try
            Dim mSampleID = _rowSampleInfo("SampleID").ToString
            Dim merchantID = _rowSampleInfo("MerchantID").ToString
            Dim invcSign = _rowSampleInfo("govInvcSign").ToString
            Dim sampleSign = _rowSampleInfo("govSampleSign").ToString
            Dim usingNewXmlTemplate As Boolean = Funtion.retBoolean(_rowSampleInfo("IsUsingNewXmlTemplate"))

            ' For task index 1 with four tasks the filter reads "ID % 4=1".
            Dim _signInvRows As DataRow() = _tbInv.Select("ID % " & _totalTask & "=" & exeThreadSeprID)
            Dim totalTaskThread = _signInvRows.Count
            Util.WriteLogs(True, "DownloadFile_Thread: " & exeThreadSeprID, totalTaskThread & " inv", Util.CreateLogFile(Util.LogType.INFO), False)
            For i = 0 To totalTaskThread - 1

                Dim subRow = _signInvRows(i)
                Dim subOid = subRow("OID").ToString
                Dim invcode = subRow("Invccode").ToString
                Try
                ' Example: sign "1c23/ab" with code "0000015" gives "1C23_AB_0000015", which names
                ' both the folder and each file prefix.
                Dim formName = (invcSign + "_" + invcode).Replace("/", "_").ToUpper()
                Dim xForderPath = Path.Combine(_storeDownloadPath, formName)
                Funtion.DirExistsFolder(xForderPath)
                Util.WriteLogs(True, "DownloadFile_Thread: " & exeThreadSeprID, "invcode:" & invcode & "-OID: " & subOid, Util.CreateLogFile(Util.LogType.INFO), False)

                ' All five files share the invoice folder; the temp XML is used only for deleted
                ' invoices.
                Dim invcFilePath As String = Path.Combine(xForderPath, formName & "signed.xml")
                Dim invcFilePathTemp As String = Path.Combine(xForderPath, formName & "temp.xml")
                Dim invcXSLTPath As String = Path.Combine(xForderPath, formName & "signed.xslt")
                Dim invcPDFPath As String = Path.Combine(xForderPath, formName & "signed.pdf")
                Dim invcHTMLPath As String = Path.Combine(xForderPath, formName & "signed.html")


                Dim getInvContentCmd As String = "exec GetInvoiceSignedContent '" & SqlValue(subOid) & "', '" & SqlValue(mSampleID) & "', '" & SqlValue(merchantID) & "', '" & SqlValue(invcode) & "'"
                Dim getInvContentData As DataTable = Funtion.ConnectSQL_SR.getData(getInvContentCmd, connStr, True)
                ' Missing content is written to the SQL log and the invoice is skipped, so no
                ' progress row is recorded for it.
                If getInvContentData.Rows.Count = 0 Then
                    norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể truy cập dữ liệu content hóa đơn đã ký để tạo file ", subOid)
                    Continue For
                End If
                Dim invcRow As DataRow = getInvContentData.Rows(0)
                Dim xContentIsBynary = Funtion.retBoolean(getInvContentData.Rows(0)("IsInvcContentbinary"))
                Dim xIsDeletedInvoice = Funtion.retBoolean(getInvContentData.Rows(0)("Invc_IsDelete"))
                ' Binary content is passed to InvContentHelper to write into the folder. String
                ' content is base64-decoded, and when it contains <TDiep only the inner XML of
                ' //TDiep/DLieu is saved. If that node is missing nothing is written, and the
                ' existence check below skips the invoice.
                If xContentIsBynary Then
                    Dim xContentByte = DirectCast(invcRow("InvcContent"), Byte())
                    InvContentHelper.CreateXmlFileFromContent(xContentByte, xForderPath)
                Else
                    Dim xContentString As String = invcRow("InvcContent")
                    Dim xmlContent As String = Util.DecodeBase64(xContentString)
                    If xmlContent.Contains("<TDiep") Then
                        Dim xDocument As XmlDocument = New XmlDocument()
                        xDocument.LoadXml(xmlContent)
                        Dim node As XmlNode = xDocument.SelectSingleNode("//TDiep/DLieu")
                        If Not node Is Nothing Then
                            File.WriteAllText(invcFilePath, node.InnerXml)
                        End If
                    Else
                        File.WriteAllText(invcFilePath, xmlContent)
                    End If

                End If

                If Not File.Exists(invcFilePath) Then

                    norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể truy cập dữ liệu xml hóa đơn đã ký để tạo file" & vbCrLf & vbCrLf & "PATH: " & invcFilePath, subOid)
                    Util.WriteLogs(True, "DownloadFile_Thread: " & exeThreadSeprID, "invcode:" & invcode & "-OID: " & subOid & "-> Không thể truy cập dữ liệu xml hóa đơn đã ký để tạo file", Util.CreateLogFile(Util.LogType.INFO), False)
                    Continue For
                End If

                ' The XSLT is built from the saved XML together with the sample info and the other
                ' sample content; Nothing means the invoice is skipped.
                Dim oldXmlFileContent As String = File.ReadAllText(invcFilePath)

                Dim changedXslt As String = InvContentHelper.GetRealXsltContent(oldXmlFileContent, _rowSampleInfo, _tbOtherSampleContent)
                If changedXslt Is Nothing Then
                    norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể tạo file xslt" & vbCrLf & vbCrLf & "PATH: " & invcFilePath, subOid)
                    Util.WriteLogs(True, "DownloadFile_Thread: " & exeThreadSeprID, "invcode:" & invcode & "-OID: " & subOid & "-> Không thể tạo file xslt.", Util.CreateLogFile(Util.LogType.INFO), False)
                    Continue For
                End If

                File.WriteAllText(invcXSLTPath, changedXslt)

                ' For a deleted invoice the signed XML is left as it is. A temp copy gets its
                ' tChat element replaced by one whose DLieu is 7, rendering uses that copy, and
                ' the copy is then deleted, with delete errors ignored.
                If xIsDeletedInvoice Then
                    'create new xml file for the removing tchat element from xml date
                    Dim xRemoveTChatXml As New XmlDocument
                    xRemoveTChatXml.Load(invcFilePath)
                    Dim xNodeWithTChatId As XmlElement = xRemoveTChatXml.SelectSingleNode("//*[@Id='tChat']")
                    Dim xNodeGhiChu As XmlElement = xRemoveTChatXml.SelectSingleNode("//HDon/DLHDon/TTKhac")
                    If Not xNodeWithTChatId Is Nothing Then
                        xNodeGhiChu.RemoveChild(xNodeWithTChatId)
                    End If

                    'add  <TTin Id="tChat">
                    '<TTruong>Tính chất hóa đơn (nội bộ)</TTruong>
                    '<KDLieu>numeric</KDLieu>
                    '<DLieu>7</DLieu>
                    '</TTin>
                    xNodeWithTChatId = xRemoveTChatXml.CreateElement("TTin")
                    xNodeWithTChatId.SetAttribute("Id", "tChat")
                    xNodeWithTChatId.InnerXml = "<TTruong>Tính chất hóa đơn (nội bộ)</TTruong><KDLieu>numeric</KDLieu><DLieu>7</DLieu>"
                    xNodeGhiChu.AppendChild(xNodeWithTChatId)
                    xRemoveTChatXml.Save(invcFilePathTemp)

                    ' The PDF path is passed only when PDFs were requested; otherwise an empty
                    ' string is passed.
                    InvContentHelper.CreateHtml(invcFilePathTemp, invcXSLTPath, invcHTMLPath, IIf(withPdf, invcPDFPath, ""))
                    Try
                        File.Delete(invcFilePathTemp)
                    Catch ex As Exception

                    End Try
                Else
                    InvContentHelper.CreateHtml(invcFilePath, invcXSLTPath, invcHTMLPath, IIf(withPdf, invcPDFPath, ""))
                End If

                ' Success is judged only by the HTML file existing. GetDownloadINV_Progess is
                ' called with the section ID and invoice code only on that path.
                If Not File.Exists(invcHTMLPath) Then
                    norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể tạo file html/pdf." & vbCrLf & vbCrLf & "PATH: " & invcHTMLPath, subOid)
                    Util.WriteLogs(True, "DownloadFile_Thread: " & exeThreadSeprID, "invcode:" & invcode & "-OID: " & subOid & "-> Không thể tạo file html/pdf.", Util.CreateLogFile(Util.LogType.INFO), False)
                    Continue For
                Else
                    Funtion.ConnectSQL_SR.ExeQuery(connStr, "exec GetDownloadINV_Progess '" & SqlValue(requestSessionID) & "', '" & SqlValue(invcode) & "'", Nothing, CommandType.Text, "", 0)

                End If
                Util.WriteLogs(True, "DownloadFile", invcode, Util.CreateLogFile(Util.LogType.INFO), False)
                Catch ex As Exception
                    Util.WriteLogs(False, "DownloadFile_Thread: " & exeThreadSeprID, "invcode:" & invcode & "-OID: " & subOid & "-> " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
                End Try

            Next
        Catch ex As Exception
            Util.WriteLogs(False, "DownloadFile", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
    End Sub
End Class
