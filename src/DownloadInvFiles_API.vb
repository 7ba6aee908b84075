' Runs one batch download of signed e-invoices, driven by an encrypted job file in the DATA folder
' beside the assembly. DownloadInvFile decrypts and splits that file, loads API credentials from
' cfg_api.ini, and builds a table of invoices. It hands that table to one or four parallel
' ExecDownloadInvFiles workers, which fetch each signed XML and its sample's XSLT through
' GetSignedInvContent and GetXsltContent, write the files and render HTML and PDF. After every
' worker finishes, the PDFs are merged and progress is posted through ReportSignStatus. The class
' fields carry endpoints, credentials and process identity from the job file to the workers, so
' they are set before any task starts.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Runtime.InteropServices
Imports MyINI
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports RestSharp.Authenticators
Imports System.Xml
Imports SelectPdf

Public Class DownloadInvFiles_API

    ''' <summary>
    ''' A caller may set this root before DownloadInvFile runs. It falls back to a download folder
    ''' beside the assembly when blank or when its drive root is missing, then it is replaced by a
    ''' timestamped subfolder, so a second call on the same instance nests inside the first run's
    ''' folder.
    ''' </summary>
    Public _storeDownloadPath As String


    ''' <summary>
    ''' These are the base URL and relative action paths from fields 4 to 8 of the job file, read by
    ''' the workers and the API helpers.
    ''' </summary>
    Private _baseAPIURL As String, _getSignedXmlAction As String, _getXsltAction As String, _updateProcessAction As String, _insertProcessAction As String

    ''' <summary>
    ''' Basic-auth user, key and password from the api section of cfg_api.ini; every request builds
    ''' its password from these.
    ''' </summary>
    Private _apiUser, _apiKey, _apiPass As String
    ''' <summary>
    ''' Process identity from the job file, sent with every per-invoice status report the workers
    ''' post.
    ''' </summary>
    Private _processID As String, _processName As String

    ''' <summary>
    ''' Handles at most one job per call, the first api_download_invfiles*.log found in DATA. Every
    ''' early exit returns without contacting the API, and status is posted only after the workers
    ''' have run.
    ''' </summary>
    Sub DownloadInvFile()
        Dim decryptKey As String = ""

        Dim currentPath As String = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim dataPath As String = currentPath & "\DATA"
        Funtion.DirExistsFolder(dataPath)
        'Check file
        Dim fsData As String() = Directory.GetFiles(dataPath, "api_download_invfiles*.log")
        If fsData.Length = 0 Then
            Exit Sub
        End If


        Dim dataFile As String = fsData(0)


        Util.WriteLogs(True, "DownloadInvFile-> LoadDataFile START", dataFile, Util.CreateLogFile(Util.LogType.INFO), True)
        ' The job is copied to a .done file before it is read, and the .log itself is deleted
        ' later, so a later call does not pick it up again while the copy remains.
        System.IO.File.Copy(dataFile, dataFile.Replace(".log", ".done"), True)

        Dim downloadData As String = ""
        Dim downloadDataDecrypted As String = ""
        Try
            downloadData = System.IO.File.ReadAllText(dataFile)
            downloadDataDecrypted = Util.DecryptNORSAVAN(downloadData, decryptKey)
        Catch ex As Exception
            Util.WriteLogs(False, "LoadDataFile", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
            System.IO.File.Delete(dataFile)
            Exit Sub
        End Try

        ' The decrypted job is semicolon-separated: action, processID, processName, invoice list,
        ' base URL, then the signed-XML, XSLT, update and insert action paths. Fields past the
        ' ninth are ignored, and an empty text splits into one field, so it fails the count check.
        Dim aryData As String() = downloadDataDecrypted.Split(";")
        Try
            If aryData.Length < 9 Then
                Util.WriteLogs(False, "LoadDataFile", "Missing partition data (only " & aryData.Length & " / 9 fields", Util.CreateLogFile(Util.LogType.ERROR), True)
                System.IO.File.Delete(dataFile)
                Exit Sub
            End If

            Dim actionStr As String = aryData(0)
            ' The action must equal api_download_inv, ignoring case; any other job is discarded
            ' without a log entry.
            If Not actionStr.ToLower = "api_download_inv" Then
                System.IO.File.Delete(dataFile)
                Exit Sub
            End If
        Catch ex As Exception
            Util.WriteLogs(False, "File.Delete", "Lỗi xóa file: " & dataFile, Util.CreateLogFile(Util.LogType.ERROR), True)
            Exit Sub
        End Try

        Dim processID As String = aryData(1)
        Dim processName As String = aryData(2)
        Dim downloadListStr As String = aryData(3)
        Dim withPdf As Boolean = True

        _baseAPIURL = aryData(4)
        _getSignedXmlAction = aryData(5)
        _getXsltAction = aryData(6)
        _updateProcessAction = aryData(7)
        _insertProcessAction = aryData(8)

        _processID = processID
        _processName = processName

        ' The job file is removed before the config is checked, so a missing or undecryptable
        ' cfg_api.ini loses this job except for its .done copy.
        System.IO.File.Delete(dataFile)
        '=============== LOAD CONFIG API =========================
        Dim configFile As String = Path.Combine(currentPath, "cfg_api.ini")
        If Not System.IO.File.Exists(configFile) Then
            Util.WriteLogs(False, "LoadConf API File", "File not found>" & configFile, Util.CreateLogFile(Util.LogType.ERROR), True)
            Exit Sub
        End If

        Dim ini As New IniFile
        ini.Load(configFile)

        _apiUser = ini.GetKeyValue("api", "user")
        _apiKey = Util.DecryptNORSAVAN(ini.GetKeyValue("api", "key"), "")
        _apiPass = Util.DecryptNORSAVAN(ini.GetKeyValue("api", "pass"), "")

        ' Any of the three values that is empty after decryption ends the run, because every
        ' request needs all three to build its Basic-auth header.
        If String.IsNullOrEmpty(_apiUser) Or String.IsNullOrEmpty(_apiKey) Or String.IsNullOrEmpty(_apiPass) Then
            Util.WriteLogs(False, "LoadConf API File", "Config Decrypt FAIL>" & configFile, Util.CreateLogFile(Util.LogType.ERROR), True)
            Exit Sub
        End If
        '=========================================================

        Dim aryInvForDown As String() = downloadListStr.Split(",")
        If aryInvForDown.Length = 0 Then
            Util.WriteLogs(False, "LoadDataFile", "Missing/Empty downloadData fields", Util.CreateLogFile(Util.LogType.ERROR), True)
            Exit Sub
        End If

        If String.IsNullOrWhiteSpace(Me._storeDownloadPath) Then
            Me._storeDownloadPath = Path.Combine(currentPath, "download")
        Else
            ' Only the drive root is tested, because CreateDirectory below creates any missing
            ' folders beneath it.
            Dim storeDisk As String = Path.GetPathRoot(Me._storeDownloadPath)
            If Not Directory.Exists(storeDisk) Then
                Me._storeDownloadPath = Path.Combine(currentPath, "download")
            End If
        End If

        ' The timestamp goes down to the minute, so two runs in the same minute share one folder
        ' and CreateDirectory leaves it as it is.
        Dim bigFolder As String = Now.ToString("yyyMMdd_HHmm")
        Me._storeDownloadPath = Path.Combine(Me._storeDownloadPath, bigFolder)
        Directory.CreateDirectory(Me._storeDownloadPath)

        ' ID is 1-based and decides the split between workers, while SampleName starts empty and
        ' is filled by a worker once the signed XML arrives.
        Dim _tbInv As New DataTable
        With _tbInv
            .Columns.Add("ID", GetType(Integer))
            .Columns.Add("SampleID", GetType(String))
            .Columns.Add("InvcCode", GetType(String))
            .Columns.Add("SampleName", GetType(String))
        End With

        For i As Integer = 0 To aryInvForDown.Length - 1
            Dim tmpInv As String() = aryInvForDown(i).Split("|")
            ' Each list item is an invoice code and a sample ID separated by a pipe, in that
            ' order, and the code is passed through Util.AddZero with width 8.
            _tbInv.Rows.Add(i + 1, tmpInv(1), Util.AddZero(tmpInv(0), 8, True), "")
        Next

        Dim totalTask As Integer = 4

        ' Four workers run only with at least four invoices, each taking the rows whose ID mod 4
        ' equals its index, so 10 invoices split as IDs 4,8 / 1,5,9 / 2,6,10 / 3,7. With fewer
        ' rows one worker takes them all, since any ID mod 1 is 0.
        If _tbInv.Rows.Count >= totalTask Then
            Dim task1 As Task = Task.Factory.StartNew(Sub() ExecDownloadInvFiles(0, totalTask, _tbInv, withPdf, _baseAPIURL, _getSignedXmlAction, _updateProcessAction))
            Dim task2 As Task = Task.Factory.StartNew(Sub() ExecDownloadInvFiles(1, totalTask, _tbInv, withPdf, _baseAPIURL, _getSignedXmlAction, _updateProcessAction))
            Dim task3 As Task = Task.Factory.StartNew(Sub() ExecDownloadInvFiles(2, totalTask, _tbInv, withPdf, _baseAPIURL, _getSignedXmlAction, _updateProcessAction))
            Dim task4 As Task = Task.Factory.StartNew(Sub() ExecDownloadInvFiles(3, totalTask, _tbInv, withPdf, _baseAPIURL, _getSignedXmlAction, _updateProcessAction))

            ' WaitAll has to return before the merge below, which reads the SampleName each worker
            ' wrote.
            Task.WaitAll(task1, task2, task3, task4)
        Else
            totalTask = 1
            Dim singleTask As Task = Task.Factory.StartNew(Sub() ExecDownloadInvFiles(0, totalTask, _tbInv, withPdf, _baseAPIURL, _getSignedXmlAction, _updateProcessAction))
            Task.WaitAll(singleTask)
        End If

        Util.WriteLogs(True, "Store All Done", "OK", Util.CreateLogFile(Util.LogType.INFO), False)
        ' This goes through the update action, while the per-invoice reports from the workers use
        ' the insert action.
        ReportSignStatus(processName, _baseAPIURL, _updateProcessAction, processID, processName, "DOWNLOAD DONE", "CREATE PDF")

        Dim allInvPDFFile As String = ""
        If withPdf Then

            'Merge file
            Dim allInvcPDFPath As New List(Of String)
            ' Sorting by SampleID and then InvcCode, both as strings, sets the page order of the
            ' merged PDF.
            Dim rowInfoList As DataRow() = _tbInv.Select("1=1", "SampleID ASC, InvcCode ASC")
            Dim invCode As String = "", filePath As String = ""
            Dim invcCodeMin As Integer = 0, invcCodeMax As Integer = 0

            For i As Integer = 0 To rowInfoList.Count - 1
                ' Rebuilds the folder and file name the worker used. A row whose worker failed
                ' before the API answered still has an empty SampleName, so its name starts with
                ' an underscore, no such file exists, and it is left out.
                invCode = rowInfoList(i)("SampleName") + "_" + rowInfoList(i)("InvcCode")
                invCode = invCode.Replace("/", "_").ToUpper

                filePath = Path.Combine(_storeDownloadPath, invCode, invCode & "signed.pdf")
                If IsInsideFolder(_storeDownloadPath, filePath) AndAlso File.Exists(filePath) Then
                    If invcCodeMin = 0 Then
                        invcCodeMin = Funtion.retNumeric(rowInfoList(i)("InvcCode"))
                    End If

                    If Funtion.retNumeric(rowInfoList(i)("InvcCode")) > invcCodeMax Then
                        invcCodeMax = Funtion.retNumeric(rowInfoList(i)("InvcCode"))
                    End If
                    allInvcPDFPath.Add(filePath)
                End If
            Next

            If allInvcPDFPath.Count > 0 Then
                Try
                    Dim newDoc As PdfDocument = New PdfDocument
                    ' Each path is checked again just before it is opened, and each source
                    ' document is closed after its pages are appended.
                    For Each p As String In allInvcPDFPath
                        If Not File.Exists(p) Then
                            Continue For
                        End If
                        Dim tempDoc As PdfDocument = New PdfDocument(p)
                        newDoc.Append(tempDoc)
                        tempDoc.Close()
                    Next
                    ' The merged file sits in the run folder under the same timestamp; a merge
                    ' failure is only logged, and the run still reports COMPLETE.
                    allInvPDFFile = Path.Combine(_storeDownloadPath, "All_Invoice_" & bigFolder & ".pdf")
                    newDoc.Save(allInvPDFFile)
                    newDoc.Close()

                    Util.WriteLogs(True, "Merge All PDFs Done", "OK", Util.CreateLogFile(Util.LogType.INFO), False)
                Catch ex As Exception

                    Util.WriteLogs(False, "Merge All PDFs FAIL", ex.Message, Util.CreateLogFile(Util.LogType.INFO), False)
                End Try
            End If
        End If

        ReportSignStatus(processName, _baseAPIURL, _updateProcessAction, processID, processName, "COMPLETE", "OK")

        Util.WriteLogs(True, "DownloadFile_completed", "OK", Util.CreateLogFile(Util.LogType.INFO), False)

        Try
            ' Opens the run folder and then the merged PDF in the shell, and failures here are
            ' ignored, so they cannot affect a run already reported complete.
            System.Diagnostics.Process.Start(_storeDownloadPath)
        Catch ex As Exception
        End Try

        Try
            If Not String.IsNullOrEmpty(allInvPDFFile) AndAlso File.Exists(allInvPDFFile) Then
                System.Diagnostics.Process.Start(allInvPDFFile)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Worker for one task. Processes only rows whose ID mod _totalTask equals exeThreadSeprID. Any
    ''' failure skips that invoice; an unexpected exception is logged and skips only that invoice
    ''' too. The shared table is read and written under SyncLock _tbInv, as the tasks run at once.
    ''' </summary>
    Private Sub ExecDownloadInvFiles(exeThreadSeprID As Integer, _totalTask As Integer, _tbInv As DataTable, withPdf As Boolean, apiBaseURL As String, apiGetSignedURL As String, apiChangeStatusURL As String)
        Try
            Dim sampleID As String = ""
            Dim invcCode As String = ""
            Dim invcCodeTmp As String = ""
            Dim sampleName As String = ""

            Dim decryptAtHomeOK As Boolean = True
            Dim contentXml As String = ""

            Dim rowInfoList As DataRow()
            SyncLock _tbInv
                ' Builds a DataTable filter such as ID % 4=1; Select runs under the lock because
                ' other workers write SampleName into the same table.
                rowInfoList = _tbInv.Select("ID % " & _totalTask & "=" & exeThreadSeprID)
            End SyncLock
            Dim total As Integer = rowInfoList.Count
            Util.WriteLogs(True, "Thread download start>" & exeThreadSeprID, total & " inv", Util.CreateLogFile(Util.LogType.INFO), False)

            ' Each worker keeps its own cache keyed by SampleID, so a sample's XSLT is requested
            ' at most once per worker. A failed fetch is not cached and is retried on that
            ' sample's next invoice.
            Dim sampleXsltCache As New DataTable
            With sampleXsltCache
                .Columns.Add("SampleID", GetType(String))
                .Columns.Add("Xslt", GetType(String))
            End With

            For i As Integer = 0 To total - 1
                Dim row As DataRow = rowInfoList(i)
                SyncLock _tbInv
                    sampleID = row.Item("SampleID").ToString
                    invcCode = row.Item("InvcCode").ToString
                End SyncLock
                invcCodeTmp = sampleID + "|" + invcCode
                Try

                ' sampleName is filled through the ByRef parameter, and an empty or Nothing result
                ' means the call or its parse failed, leaving the row's SampleName empty.
                Dim contentInv As String = GetSignedInvContent(sampleID, invcCode, sampleName)
                If String.IsNullOrEmpty(contentInv) Then
                    Util.WriteLogs(False, "GetSignedInvContent FAIL: " & exeThreadSeprID, invcCodeTmp, Util.CreateLogFile(Util.LogType.ERROR), False)
                    Continue For
                End If

                SyncLock _tbInv
                    row.Item("SampleName") = sampleName
                End SyncLock
                ' Slashes become underscores and the result is upper-cased, then used as both
                ' folder name and file prefix: sample ab/12 with code 77 gives folder AB_12_77
                ' holding AB_12_77signed.xml.
                Dim invName As String = (sampleName & "_" & invcCode).Replace("/", "_").ToUpper
                Dim downloadInvFolder As String = Path.Combine(Me._storeDownloadPath, invName)

                Dim xmlFile As String = Path.Combine(downloadInvFolder, invName & "signed.xml")
                Dim xsltFile As String = Path.Combine(downloadInvFolder, invName & "signed.xslt")
                Dim pdfFile As String = Path.Combine(downloadInvFolder, invName & "signed.pdf")
                Dim htmlFile As String = Path.Combine(downloadInvFolder, invName & "signed.html")

                ' The sample name comes from the API, so every path must resolve inside the run
                ' folder; otherwise a name containing .. or separators could place files
                ' elsewhere.
                If Not (IsInsideFolder(Me._storeDownloadPath, downloadInvFolder) AndAlso IsInsideFolder(Me._storeDownloadPath, xmlFile) AndAlso
                        IsInsideFolder(Me._storeDownloadPath, xsltFile) AndAlso IsInsideFolder(Me._storeDownloadPath, pdfFile) AndAlso
                        IsInsideFolder(Me._storeDownloadPath, htmlFile)) Then
                    Util.WriteLogs(False, "DownloadFile_Thread: " & exeThreadSeprID, invcCodeTmp & "-> Invalid file name: " & invName, Util.CreateLogFile(Util.LogType.ERROR), False)
                    Continue For
                End If

                Funtion.DirExistsFolder(downloadInvFolder)

                ' The XML is written before the XSLT is fetched, so an XSLT failure leaves the XML
                ' without any HTML or PDF beside it.
                System.IO.File.WriteAllText(xmlFile, contentInv)

                Dim contentXslt As String = ""
                Dim arySample As DataRow() = sampleXsltCache.Select("SampleID='" & sampleID & "'")
                If arySample.Length = 0 Then
                    contentXslt = GetXsltContent(sampleID)
                    If String.IsNullOrEmpty(contentXslt) Then
                        Util.WriteLogs(False, "GetXsltContent FAIL: " & exeThreadSeprID, invcCodeTmp, Util.CreateLogFile(Util.LogType.ERROR), False)
                        Continue For
                    End If
                    sampleXsltCache.Rows.Add(sampleID, contentXslt)
                Else
                    contentXslt = arySample(0).Item("Xslt")
                End If

                System.IO.File.WriteAllText(xsltFile, contentXslt)
                ' The PDF path is passed only when withPdf is set, and afterwards the HTML file's
                ' existence is the only success test.
                InvContentHelper.CreateHtml(xmlFile, xsltFile, htmlFile, If(withPdf, pdfFile, ""))

                If Not System.IO.File.Exists(htmlFile) Then
                    Util.WriteLogs(True, "DownloadFile_Thread: " & exeThreadSeprID, invcCodeTmp & "-> Không thể tạo file html/pdf.", Util.CreateLogFile(Util.LogType.INFO), False)
                    Continue For
                End If

                Util.WriteLogs(True, "DownloadFile", invcCodeTmp, Util.CreateLogFile(Util.LogType.INFO), False)
                ReportSignStatus(_processName, _baseAPIURL, _insertProcessAction, _processID, _processName, "DOWNLOAD FILE", invcCode & " " & sampleName)
                Catch ex As Exception
                    Util.WriteLogs(False, "DownloadFile_Thread: " & exeThreadSeprID, invcCodeTmp & "-> " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
                End Try
            Next
            Util.WriteLogs(True, "Thread download done>" & exeThreadSeprID, "", Util.CreateLogFile(Util.LogType.INFO), False)
        Catch ex As Exception
            Util.WriteLogs(False, "Thread download FAIL>" & exeThreadSeprID, ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
    End Sub

    ''' <summary>
    ''' Both paths are resolved to full form, and the target is compared case-insensitively with the
    ''' base plus one trailing separator. With base C:\out\run, C:\out\run\A\A.xml passes,
    ''' C:\out\run2\x fails thanks to the separator, C:\out\run\..\x fails after normalising, and
    ''' the base itself fails. Any path GetFullPath rejects gives False.
    ''' </summary>
    Private Function IsInsideFolder(baseFolder As String, target As String) As Boolean
        Try
            Dim baseFull As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim targetFull As String = Path.GetFullPath(target)
            Return targetFull.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Posts sampleID and invcCode as JSON, returns the XML decoded from data.base64 and sets
    ''' sampleName from data.sampleName. XML wrapped in TDiep yields only the inner XML of DLieu.
    ''' The result is Nothing on an empty reply, a parse error, a missing field or node, or when
    ''' isSuccess is not true.
    ''' </summary>
    Private Function GetSignedInvContent(sampleID As String, invcCode As String, Optional ByRef sampleName As String = "") As String
        Dim requestID As String = sampleID & "|" & invcCode
        Dim apiUser As String = _apiUser, apiKey As String = _apiKey, apiPass As String = _apiPass

        Dim request1 As RestSharp.RestRequest = New RestRequest(_getSignedXmlAction, Method.POST)
        request1.AddJsonBody(New With {.sampleID = sampleID, .invcCode = invcCode})

        Dim client1 As RestClient = New RestClient(_baseAPIURL)
        ' The Basic-auth password is built fresh for each request from 10 random characters plus
        ' the password, passed through EncryptNORSAVAN with the API key.
        client1.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(apiUser, Util.EncryptNORSAVAN(Util.RandomString(10, True) + apiPass, apiKey))

        Dim response1 As IRestResponse = client1.Execute(request1)
        Dim content1 As String = response1.Content
        If String.IsNullOrEmpty(content1) Then
            Util.WriteLogs(False, "GetSignedInvContent", requestID & " | API RS NULL", Util.CreateLogFile(Util.LogType.ERROR), True)
        End If

        Try
            Dim jsonObj As JObject = JObject.Parse(content1)
            ' A JSON boolean true renders as True through ToString, so only that matches, and a
            ' string value "true" does not.
            Dim rsStatus As Boolean = jsonObj("isSuccess").ToString() = True.ToString
            If rsStatus Then

                Dim jData As JObject = jsonObj("data")
                sampleName = jData("sampleName")
                Dim signedXml As String = Util.DecodeBase64(jData("base64"))
                If signedXml.Contains("<TDiep") Then 'neu co TDiep -> lay Dlieu
                    Dim xml As XmlDocument = New XmlDocument()
                    xml.LoadXml(signedXml)
                    ' The XPath searches the whole document and takes the first DLieu directly
                    ' under any TDiep; if there is none, node is Nothing and the resulting
                    ' exception is caught below.
                    Dim node As XmlNode = xml.SelectSingleNode("//TDiep/DLieu")
                    Return node.InnerXml
                Else
                    Return signedXml

                End If
            End If
        Catch ex As Exception
            Util.WriteLogs(False, "ReportSignStatus", requestID & " | " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same request and reply handling as GetSignedInvContent, posting only sampleID and
    ''' returning the decoded data.xslt, or Nothing on any failure.
    ''' </summary>
    Private Function GetXsltContent(sampleID As String) As String
        Dim requestID As String = sampleID
        Dim apiUser As String = _apiUser, apiKey As String = _apiKey, apiPass As String = _apiPass

        Dim request1 As RestSharp.RestRequest = New RestRequest(_getXsltAction, Method.POST)
        request1.AddJsonBody(New With {.sampleID = sampleID})

        Dim client1 As RestClient = New RestClient(_baseAPIURL)
        client1.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(apiUser, Util.EncryptNORSAVAN(Util.RandomString(10, True) + apiPass, apiKey))

        Dim response1 As IRestResponse = client1.Execute(request1)
        Dim content1 As String = response1.Content
        If String.IsNullOrEmpty(content1) Then
            Util.WriteLogs(False, "GetXsltContent", requestID & " | API RS NULL", Util.CreateLogFile(Util.LogType.ERROR), True)
        End If

        Try
            Dim jsonObj As JObject = JObject.Parse(content1)
            Dim rsStatus As Boolean = jsonObj("isSuccess").ToString() = True.ToString
            If rsStatus Then

                Dim jData As JObject = jsonObj("data")
                Dim xsltBase64 As String = jData("xslt")
                Return Util.DecodeBase64(xsltBase64)
            End If
        Catch ex As Exception
            Util.WriteLogs(False, "GetXsltContent", requestID & " | " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Posts processID, processName, status and message to the given action, and requestID only
    ''' labels the log lines. The outcome is logged and never returned, so callers carry on whatever
    ''' the API answers.
    ''' </summary>
    Private Sub ReportSignStatus(requestID As String, baseAPI As String, action As String, processID As String, processName As String, status As String, message As String)


        Dim apiUser As String = _apiUser, apiKey As String = _apiKey, apiPass As String = _apiPass

        Dim request1 As RestSharp.RestRequest = New RestRequest(action, Method.POST)
        request1.AddJsonBody(New With {.processID = processID, .processName = processName, .status = status, .message = message})
        Dim client1 As RestClient = New RestClient(baseAPI)
        client1.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(apiUser, Util.EncryptNORSAVAN(Util.RandomString(10, True) + apiPass, apiKey))

        Dim response1 As IRestResponse = client1.Execute(request1)
        Dim content1 As String = response1.Content
        If String.IsNullOrEmpty(content1) Then
            Util.WriteLogs(False, "ReportSignStatus", requestID & " | API RS NULL", Util.CreateLogFile(Util.LogType.ERROR), True)
        End If

        Try
            Dim jsonObj As JObject = JObject.Parse(content1)
            Dim rsStatus As Boolean = jsonObj("isSuccess").ToString() = True.ToString
            If rsStatus Then
                Util.WriteLogs(True, "ReportSignStatus", requestID & " | API OK: " & status, Util.CreateLogFile(Util.LogType.INFO), True)
            End If
        Catch ex As Exception
            Util.WriteLogs(False, "ReportSignStatus", requestID & " | " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
        End Try
    End Sub

End Class
