' Turns a dataset of signed invoices into one folder per invoice holding the extracted XML, a
' chosen XSLT, the transformed HTML and, when withPdf is set, a PDF. When the form is shown it
' caches the three tables, then three thread-pool timers each take the invoices whose ID modulo
' three equals their session number and run DownloadInvFiles once, reporting to their own label
' and progress bar through Invoke. For each invoice, the signed content is queried and unzipped by
' CreateXmlFileFromContent, GetRealXsltContent picks a stylesheet from the XML's elements, and
' CreateHtml transforms it. The BackgroundWorker handlers do the same steps serially over all rows
' and report to ProgressBar1. connStr and storePath are read by every run, so they must be set
' before the form is shown.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class Norvaria_DownloadInvFiles_T2
    ''' <summary>
    ''' Expected layout: table 0 holds invoice rows with ID, OID and Invccode; table 1 must have at
    ''' least one row with the sample fields and InvcXslt; table 2 holds alternative stylesheet rows
    ''' with IdentXmlNode and InvcXslt.
    ''' </summary>
    Public dsInv As DataSet
    Public connStr, storePath As String
    ''' <summary>
    ''' When False, CreateHtml receives an empty PDF path and writes only the HTML.
    ''' </summary>
    Public withPdf As Boolean = True

    ''' <summary>
    ''' These three are set from dsInv in the Shown handler before any timer starts, and the timer
    ''' sessions then read them concurrently without locking.
    ''' </summary>
    Private _tbInv As DataTable
    Private _rowSampleInfo As DataRow
    Private _tbOtherSampleContent As DataTable

    'thread process DownloadBKFile
    Private _periodTime_minute As Short = 30
    ''' <summary>
    ''' Divisor for splitting invoices among sessions. It has to match the three timers and the
    ''' controls lblTh1..lblTh3 and ProgressBar1..ProgressBar3, because SetProcessStatusLabel and
    ''' SetProcessStatusProgress look those up by session number.
    ''' </summary>
    Private _totalThread As Integer = 3
    Private _thTimer1 As Threading.Timer
    Private _thTimer2 As Threading.Timer
    Private _thTimer3 As Threading.Timer

    Private Sub DownloadBKFile_ThTimer1(ByVal state As Object)
        Dim sessionID As Short = 0

        ' Stops this timer before the work starts, so the 30-minute period never launches a second
        ' run for the same session. An error (the form closed under the run) ends the session here,
        ' as it must not escape a thread-pool callback.
        Try
            _thTimer1.Change(-1, -1)
            DownloadInvFiles(sessionID)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same as the first callback, for session 1.
    ''' </summary>
    Private Sub DownloadBKFile_ThTimer2(ByVal state As Object)
        Dim sessionID As Short = 1

        Try
            _thTimer2.Change(-1, -1)
            DownloadInvFiles(sessionID)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Same as the first callback, for session 2.
    ''' </summary>
    Private Sub DownloadBKFile_ThTimer3(ByVal state As Object)
        Dim sessionID As Short = 2

        Try
            _thTimer3.Change(-1, -1)
            DownloadInvFiles(sessionID)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub InitDownloadThread()
        ' Due time -1 creates the timers disarmed, so nothing runs until StartDownloadThread; that
        ' method uses the timers, so InitDownloadThread must be called first.
        _thTimer1 = New Threading.Timer(AddressOf DownloadBKFile_ThTimer1, Nothing, -1, -1)
        _thTimer2 = New Threading.Timer(AddressOf DownloadBKFile_ThTimer2, Nothing, -1, -1)
        _thTimer3 = New Threading.Timer(AddressOf DownloadBKFile_ThTimer3, Nothing, -1, -1)
    End Sub
    Public Sub StartDownloadThread()
        ' The start times are one, two and three seconds apart so the sessions begin staggered.
        ' The 30-minute period never repeats a run because each callback disarms its own timer at
        ' once.
        _thTimer1.Change(TimeSpan.FromSeconds(1), TimeSpan.FromMinutes(_periodTime_minute))
        _thTimer2.Change(TimeSpan.FromSeconds(2), TimeSpan.FromMinutes(_periodTime_minute))
        _thTimer3.Change(TimeSpan.FromSeconds(3), TimeSpan.FromMinutes(_periodTime_minute))
    End Sub
    Private Sub Norvaria_DownloadInvFiles_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' A missing or unreadable icon is ignored so the form still opens.
        Try
            Me.Icon = New Icon(Path.Combine(Application.StartupPath, "applogo.ico"))
        Catch ex As Exception

        End Try

        'check data
        If dsInv Is Nothing OrElse dsInv.Tables(0).Rows.Count = 0 Then
            ' Reached when dsInv is unset or has no invoice rows. OrElse keeps Tables(0) from
            ' being read on Nothing, and the form closes before any timer is created.
            Util.ShowMessage(Util.MessageType.Warning, "Không tìm thấy hóa đơn để tải files." & vbCrLf &
                             "Vui lòng kiểm tra: " & vbCrLf &
                             " - Hệ thống chỉ tải file hóa đơn đã ký số" & vbCrLf &
                             " - Bạn chưa xuất hóa đơn nào thõa điều kiện tìm.", "")

            Me.Close()
            Exit Sub
        End If

        _tbInv = dsInv.Tables(0)
        ' Throws here on the UI thread if table 1 is empty, before the timers start.
        _rowSampleInfo = dsInv.Tables(1).Rows(0)
        _tbOtherSampleContent = dsInv.Tables(2)

        'start process
        InitDownloadThread()
        StartDownloadThread()
    End Sub
    Private Sub DownloadInvFiles(sessionID As Integer)
        Dim sampleID As String = _rowSampleInfo("SampleID").ToString()
        Dim merchantID As String = _rowSampleInfo("MerchantID").ToString()
        Dim invcSign As String = _rowSampleInfo("govInvcSign").ToString()
        Dim govSampleSign As String = _rowSampleInfo("govSampleSign").ToString()
        Dim isUsingNewXmlTemplate As Boolean = Funtion.retBoolean(_rowSampleInfo("IsUsingNewXmlTemplate"))

        ' DataTable expression such as "ID % 3=1", so ID must be numeric. For example, ID 7 gives
        ' 7 % 3 = 1, so that row goes to session 1, which is timer two, lblTh2 and ProgressBar2.
        Dim thDtr() As DataRow = _tbInv.Select("ID % " & _totalThread & "=" & sessionID)

        Dim totalInvInBatch = thDtr.Count
        For i As Integer = 0 To totalInvInBatch - 1
            Dim drInv = thDtr(i)
            Dim id As String = drInv("OID").ToString()
            Dim invCompleteNo As String = drInv("Invccode").ToString()

            ' The remaining count includes the current invoice: with 4 rows the first shows 4 / 4
            ' and the last shows 1 / 4.
            SetProcessStatusLabel($"Đang tải hóa đơn {invCompleteNo}  (còn lại {totalInvInBatch - i} / {totalInvInBatch} )", sessionID)
            ' Percent done before this invoice, rounded up. With 3 rows, i = 2 gives ceil(66.67) =
            ' 67, and 100 only appears after the loop. An empty batch never enters the loop, so
            ' there is no division by zero.
            SetProcessStatusProgress(Math.Ceiling((i * 100) / totalInvInBatch), sessionID)
            Try

            ' Folder and file stem are the invoice sign and number joined by an underscore, with
            ' slashes turned into underscores and the result upper-cased, so invoices never share
            ' a folder unless that stem is equal.
            Dim invFileName As String = (invcSign & "_" & invCompleteNo).Replace("/", "_").ToUpper
            Dim thStorePath As String = Path.Combine(storePath, invFileName)
            Funtion.DirExistsFolder(thStorePath)

            Dim invXmlFilePath As String = Path.Combine(thStorePath, invFileName & "signed.xml")
            Dim invXsltFilePath As String = Path.Combine(thStorePath, invFileName & "signed.xslt")
            Dim invPdfFilePath As String = Path.Combine(thStorePath, invFileName & "signed.pdf")
            Dim invHtmlFilePath As String = Path.Combine(thStorePath, invFileName & "signed.html")

            ' Single quotes are doubled so each value stays inside its T-SQL string literal.
            Dim sql As String = $"exec GetInvoiceSignedContent '{id.Replace("'", "''")}', '{sampleID.Replace("'", "''")}', '{merchantID.Replace("'", "''")}', '{invCompleteNo.Replace("'", "''")}'"
            Dim getContentDtb As DataTable = Funtion.ConnectSQL_SR.getData(sql, connStr, True)
            If getContentDtb.Rows.Count = 0 Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể truy cập dữ liệu content hóa đơn đã ký để tạo file ", id)

                Continue For
            End If

            Dim contentRow = getContentDtb.Rows(0)

            ' InvcContent must hold binary data; any other value makes CType throw, and the Catch
            ' below logs it and moves on.
            Dim contentBytes() As Byte = CType(contentRow("InvcContent"), Byte())

            'create xml file 
            CreateXmlFileFromContent(contentBytes, thStorePath)

            If Not File.Exists(invXmlFilePath) Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể truy cập dữ liệu xml hóa đơn đã ký để tạo file" & vbCrLf & vbCrLf &
                                        "PATH: " & invXmlFilePath, id)

                Continue For
            End If

            'tao moi file xslt
            Dim invXmlContent = File.ReadAllText(invXmlFilePath)
            ' Nothing means no alternative stylesheet matched the XML.
            Dim xsltContent As String = GetRealXsltContent(invXmlContent, _rowSampleInfo, _tbOtherSampleContent)
            If xsltContent Is Nothing Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể tạo file xslt" & vbCrLf & vbCrLf &
                                                        "PATH: " & invXmlFilePath, id)

                Continue For
            End If

            File.WriteAllText(invXsltFilePath, xsltContent)

            'create html file
            CreateHtml(invXmlFilePath, invXsltFilePath, invHtmlFilePath, IIf(withPdf, invPdfFilePath, ""))

            ' Existence of the HTML is the only success test, and a successful invoice writes no
            ' log entry.
            If Not File.Exists(invHtmlFilePath) Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể tạo file html/pdf." & vbCrLf & vbCrLf &
                                                        "PATH: " & invHtmlFilePath, id)

                Continue For
            End If
            Catch ex As Exception
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, ex.Message, id)
            End Try

        Next i

        ' Shown after the loop even when some invoices were skipped; the skips are only in the SQL
        ' log.
        SetProcessStatusLabel("ĐÃ TẢI XONG", sessionID)
        SetProcessStatusProgress(100, sessionID)
    End Sub
    Delegate Sub SetProcessStatusLabelDelegate(ByVal content As String, ByVal sessionFilter As Integer)
    ''' <summary>
    ''' Session 0 maps to lblTh1. From a timer thread InvokeRequired is True, so the method calls
    ''' itself again on the UI thread through Me.Invoke, which blocks the session until the label is
    ''' updated. Find(...)(0) throws if no control has that name.
    ''' </summary>
    Private Sub SetProcessStatusLabel(ByVal content As String, sessionFilter As Integer)
        Dim lblName As String = "lblTh" & sessionFilter + 1

        Dim lblTh = CType(Me.Controls.Find(lblName, True)(0), Label)
        If (lblTh.InvokeRequired) Then
            Dim d As New SetProcessStatusLabelDelegate(AddressOf SetProcessStatusLabel)
            Me.Invoke(d, New Object() {content, sessionFilter})
        Else
            lblTh.Text = content
        End If
    End Sub
    Delegate Sub SetProcessStatusProgressDelegate(ByVal percent As Short, ByVal sessionFilter As Integer)
    Private Sub SetProcessStatusProgress(ByVal percent As Short, ByVal sessionFilter As Integer)
        Dim proName As String = "ProgressBar" & sessionFilter + 1

        Dim processBar = CType(Me.Controls.Find(proName, True)(0), ProgressBar)
        If (processBar.InvokeRequired) Then
            Dim d As New SetProcessStatusProgressDelegate(AddressOf SetProcessStatusProgress)
            Me.Invoke(d, New Object() {percent, sessionFilter})
        Else
            ' ProgressBar.Value throws outside its range, so values above 100 are clamped.
            If percent > 100 Then percent = 100

            processBar.Value = percent
        End If
    End Sub
    'XU LY DOWNLOAD FILE
    Private Sub bgwDownloadFiles_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgwDownloadFiles.DoWork
        ' Same per-invoice steps as DownloadInvFiles, but over every row on one thread and without
        ' a Try, so the first exception ends the whole run and reaches RunWorkerCompleted as
        ' e.Error.
        Dim tbInv As DataTable = dsInv.Tables(0)
        Dim rowSampleInfo As DataRow = dsInv.Tables(1).Rows(0)
        Dim tbOtherSampleContent As DataTable = dsInv.Tables(2)

        Dim totalInvs As Integer = tbInv.Rows.Count
        Dim sampleID As String = rowSampleInfo("SampleID").ToString()
        Dim merchantID As String = rowSampleInfo("MerchantID").ToString()
        Dim invcSign As String = rowSampleInfo("govInvcSign").ToString()
        Dim govSampleSign As String = rowSampleInfo("govSampleSign").ToString()
        Dim isUsingNewXmlTemplate As Boolean = Funtion.retBoolean(rowSampleInfo("IsUsingNewXmlTemplate"))

        ' 0 resets the bar. 50 is used below only as a tag meaning "invoice finished", with the
        ' detail carried in UserState.
        bgwDownloadFiles.ReportProgress(0)
        For myIndex As Integer = 0 To totalInvs - 1
            Dim rowInv = tbInv.Rows(myIndex)
            Dim id As String = rowInv("OID").ToString() 'dung de query content!
            Dim invCompleteNo As String = rowInv("Invccode").ToString()

            Dim invFileName As String = (invcSign & "_" & invCompleteNo).Replace("/", "_").ToUpper
            Dim thStorePath As String = Path.Combine(storePath, invFileName)
            Funtion.DirExistsFolder(thStorePath)

            Dim invXmlFilePath As String = Path.Combine(thStorePath, invFileName & "signed.xml")
            Dim invXsltFilePath As String = Path.Combine(thStorePath, invFileName & "signed.xslt")
            Dim invPdfFilePath As String = Path.Combine(thStorePath, invFileName & "signed.pdf")
            Dim invHtmlFilePath As String = Path.Combine(thStorePath, invFileName & "signed.html")

            Dim sql As String = $"exec GetInvoiceSignedContent '{id.Replace("'", "''")}', '{sampleID.Replace("'", "''")}', '{merchantID.Replace("'", "''")}', '{invCompleteNo.Replace("'", "''")}'"
            Dim getContentDtb As DataTable = Funtion.ConnectSQL_SR.getData(sql, connStr, True)

            If getContentDtb.Rows.Count = 0 Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể truy cập dữ liệu content hóa đơn đã ký để tạo file ", id)

                Continue For
            End If

            Dim contentRow = getContentDtb.Rows(0)

            Dim contentBytes() As Byte = CType(contentRow("InvcContent"), Byte())

            'create xml file 
            CreateXmlFileFromContent(contentBytes, thStorePath)

            If Not File.Exists(invXmlFilePath) Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể truy cập dữ liệu xml hóa đơn đã ký để tạo file" & vbCrLf & vbCrLf &
                                        "PATH: " & invXmlFilePath, id)

                Continue For
            End If

            'tao moi file xslt
            Dim invXmlContent = File.ReadAllText(invXmlFilePath)
            Dim xsltContent As String = GetRealXsltContent(invXmlContent, rowSampleInfo, tbOtherSampleContent)
            If xsltContent Is Nothing Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể tạo file xslt" & vbCrLf & vbCrLf &
                                                        "PATH: " & invXmlFilePath, id)

                Continue For
            End If


            File.WriteAllText(invXsltFilePath, xsltContent)

            'create html file
            CreateHtml(invXmlFilePath, invXsltFilePath, invHtmlFilePath, IIf(withPdf, invPdfFilePath, ""))

            If Not File.Exists(invHtmlFilePath) Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể tạo file html/pdf." & vbCrLf & vbCrLf &
                                                        "PATH: " & invHtmlFilePath, id)

                Continue For
            End If


            ' Sends "number|index|total" and is sent only after the HTML exists, so skipped
            ' invoices do not move the bar.
            bgwDownloadFiles.ReportProgress(50, String.Join("|", invCompleteNo, myIndex, totalInvs))
        Next
    End Sub

    Private Sub bgwDownloadFiles_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles bgwDownloadFiles.ProgressChanged
        If e.ProgressPercentage = 0 Then
            ProgressBar1.Value = 0

            Exit Sub
        End If

        ' For example, "X|1|4" gives ceil(1*100/4) = 25.
        If e.ProgressPercentage = 50 Then
            Dim userState() As String = e.UserState.ToString.Split("|"c)
            Dim invCompleteNo As String = userState(0)
            Dim currentIndex As Integer = CInt(userState(1))
            Dim totalRows As Integer = CInt(userState(2))

            'update percent
            ProgressBar1.Value = CInt(Math.Ceiling((currentIndex * 100) / totalRows))

            Exit Sub
        End If
    End Sub

    Private Sub bgwDownloadFiles_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgwDownloadFiles.RunWorkerCompleted
        lblTitle.Text = "ĐÃ TẢI TOÀN BỘ HÓA ĐƠN."
        ProgressBar1.Value = 100

        ' Opens the output folder in the shell once the run finishes.
        System.Diagnostics.Process.Start(storePath)
    End Sub
    ''' <summary>
    ''' Writes the bytes to content_zip.zip in the invoice folder, overwriting any earlier copy,
    ''' then extracts and deletes it. A failed delete is ignored, and the function returns True
    ''' whatever happens, so callers check for the files instead.
    ''' </summary>
    Public Function CreateXmlFileFromContent(ByVal invContent() As Byte, ByVal storePath As String) As Boolean
        Dim contentZipFilePath As String = Path.Combine(storePath, "content_zip.zip")
        Dim fsWrite As New FileStream(contentZipFilePath, FileMode.Create, IO.FileAccess.Write)
        fsWrite.Write(invContent, 0, invContent.Length)
        fsWrite.Close()

        Call Funtion.ExtractZipFile(contentZipFilePath, "")

        Try
            File.Delete(contentZipFilePath)
        Catch ex As Exception

        End Try

        Return True
    End Function
    Public Function GetRealXsltContent(ByVal xmlContent As String, ByVal sampleRow As DataRow, ByVal tblOtherXsltVersion As DataTable) As String
        Dim invXmlData As New XmlDocument()
        ' With no resolver, loading does not fetch external DTDs or entities.
        invXmlData.XmlResolver = Nothing
        invXmlData.LoadXml(xmlContent)

        ' With no alternatives, the sample's default stylesheet is returned without inspecting the
        ' XML.
        If tblOtherXsltVersion.Rows.Count = 0 Then
            Return sampleRow("InvcXslt").ToString()
        End If


        'duyet qua tung XsltVersion 
        Dim mainXmlNode As String = ""

        For Each drXsltVersion As DataRow In tblOtherXsltVersion.Rows
            ' IdentXmlNode is a comma-separated list such as "<A/>,<B/>"; each entry is stripped
            ' of "<" and "/>" to give a bare tag name.
            Dim identXmlNodes As String() = Funtion.retString(drXsltVersion("IdentXmlNode")).Split(","c)
            If identXmlNodes.Length = 0 Then Continue For

            'kiem tra du lieu co chua
            Dim isOK As Boolean = True

            For Each strNode In identXmlNodes
                strNode = strNode.Replace("<", "").Replace("/>", "").Trim

                If invXmlData.GetElementsByTagName(strNode).Count = 0 Then
                    isOK = False

                    Exit For
                End If
            Next

            ' The first row whose listed tags all occur somewhere in the document wins, so row
            ' order in table 2 decides ties. For example, "<A/>,<B/>" matches only if both an A
            ' and a B element exist.
            If isOK Then
                Return Funtion.retString(drXsltVersion("InvcXslt"))
            End If
        Next

        ' When alternatives exist but none match, the default InvcXslt is not used; the callers
        ' log the invoice and skip it.
        Return Nothing
    End Function
    Public Function CreateHtml(ByVal xmlFilePath As String,
                               ByVal xsltFilePath As String,
                               ByVal htmlFilePath As String,
                               ByVal pdfFilePath As String) As Boolean
        ' Create a new XslTransform object
        Dim xslt As New System.Xml.Xsl.XslCompiledTransform()
        Dim args As New System.Xml.Xsl.XsltArgumentList()
        ' The stylesheet is loaded from the file just written; args stays empty, so no parameters
        ' are passed.
        xslt.Load(xsltFilePath)

        'Tạo file 
        Dim sb As New StringBuilder()
        Dim sw As New StringWriter(sb)
        Dim xr As XmlReader = XmlReader.Create(xmlFilePath)

        ' The output is buffered in memory because the PDF step needs the same HTML text.
        xslt.Transform(xr, args, sw)
        Dim htmlContent As String = sb.ToString
        File.WriteAllText(htmlFilePath, htmlContent)
        sw.Close()
        sb.Clear()

        xr.Close()

        'Tạo pdf
        If Not String.IsNullOrEmpty(pdfFilePath) Then
            Dim pdfBytes As Object = Nothing
            ' The PDF is built from the HTML string in memory, not by reading back the file.
            norsavanApplicationFunction.NORVARIA_PdfFileOfInnerHtml(pdfFilePath, pdfBytes, htmlContent, False)
        End If

        Return True
    End Function
    Private Sub Norvaria_DownloadInvFiles_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
    Private Sub Norvaria_DownloadInvFiles_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The timers go with the form, so no session starts on a closed form.
        If _thTimer1 IsNot Nothing Then
            ' All three timers are created together in InitDownloadThread, so checking the first
            ' one covers the others.
            _thTimer1.Dispose()
            _thTimer2.Dispose()
            _thTimer3.Dispose()
        End If
    End Sub
End Class
