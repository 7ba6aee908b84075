' Downloads signed invoice files into per-invoice folders under storePath, splitting the invoice
' list across three background workers. On Shown the form closes with a warning when dsInv has no
' invoice rows. The button click copies the three DataSet tables into fields, then starts
' DownloadInvFiles for sessions 0, 1 and 2. Each worker fetches the signed content through a
' stored procedure, writes the XML and builds the XSLT. It then renders HTML and optionally PDF,
' logging and skipping any invoice that fails. Workers report progress through label and progress
' bar setters that marshal onto the UI thread by control name.
Imports System.IO

Public Class Norvaria_DownloadInvFiles_T3
    ''' <summary>
    ''' Read as invoice rows (ID, OID, Invccode) in table 0, sample info in the first row of table 1
    ''' and extra sample content in table 2; it must be set before the form is shown.
    ''' </summary>
    Public dsInv As DataSet
    Public connStr As String
    Public storePath As String
    ''' <summary>
    ''' When False, CreateHtml is given an empty string instead of the PDF path.
    ''' </summary>
    Public withPdf As Boolean = True

    Private _tbInv As DataTable
    Private _rowSampleInfo As DataRow
    Private _tbOtherSampleContent As DataTable

    ''' <summary>
    ''' This is the modulus that partitions invoices, so it must equal the number of workers started
    ''' in Button1_Click and the number of numbered lblTh/ProgressBar control pairs.
    ''' </summary>
    Private _totalTask As Integer = 3
    Private _task1 As Task
    Private _task2 As Task
    Private _task3 As Task

    Private Sub Norvaria_DownloadInvFiles_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' A missing or unreadable icon file is ignored so the form still opens.
            Me.Icon = New Icon(Path.Combine(Application.StartupPath, "applogo.ico"))
        Catch ex As Exception

        End Try
        ' Table 0 is the invoice table Button1_Click later uses; with no rows there is nothing to
        ' download.
        If dsInv Is Nothing OrElse dsInv.Tables(0).Rows.Count = 0 Then
            Util.ShowMessage(Util.MessageType.Warning, "Không tìm thấy hóa đơn để tải files." & vbNewLine & _
                             "Vui lòng kiểm tra: " & vbNewLine & _
                             " - Hệ thống chỉ tải file hóa đơn đã ký số" & vbNewLine & _
                             " - Bạn chưa xuất hóa đơn nào thõa điều kiện tìm.", "")
            Me.Close()
            Return
        End If

    End Sub

    ''' <summary>
    ''' Used to re-enter the setters below on the UI thread when a worker calls them.
    ''' </summary>
    Delegate Sub SetProcessStatusLabelDelegate(ByVal content As String, sessionFilter As Integer)
    Delegate Sub SetProcessStatusProgressDelegate(ByVal percent As Short, sessionFilter As Integer)
    Private Sub DownloadInvFiles(ByVal sessionID As Integer)
        Dim sampleId = _rowSampleInfo("SampleID").ToString
        Dim shopId = _rowSampleInfo("MerchantID").ToString
        Dim invSerial = _rowSampleInfo("govInvcSign").ToString
        Dim sampleSerial = _rowSampleInfo("govSampleSign").ToString
        Dim isUsingNewXmlTemplate = Funtion.retBoolean(_rowSampleInfo("IsUsingNewXmlTemplate"))

        ' Rows are split by ID modulo the worker count, so each invoice goes to one worker: ID 7
        ' gives 7 mod 3 = 1, the session that updates lblTh2 and ProgressBar2.
        Dim rowInvList() = _tbInv.Select("ID % " & _totalTask & "=" & sessionID)
        Dim totalInv As Integer = rowInvList.Count()
        For idx = 0 To totalInv - 1
            Dim invRow = rowInvList(idx)
            Dim oid = invRow("OID").ToString
            Dim invccode = invRow("Invccode").ToString
            SetProcessStatusLabel(String.Format("Đang tải hóa đơn {0}  (còn lại {1} / {2} )", invccode, totalInv - idx, totalInv), sessionID)
            ' The percent is taken before the invoice is processed: idx 2 of 5 gives Ceiling(200 /
            ' 5) = 40, and 100 is only set after the loop.
            SetProcessStatusProgress(CShort(Math.Ceiling(idx * 100 / totalInv)), sessionID)
            Try

            'Tạo thư mục INVOICENO_YYYYMMDDSS
            Dim invFileFolderName = (invSerial & "_" & invccode).Replace("/", "_").ToUpper()
            ' The folder name comes from the serial and invoice code with slashes turned into
            ' underscores and upper-cased, so serial ab/22e and code 0000123 give AB_22E_0000123;
            ' it also prefixes every file name below.
            Dim invFileFolderPath = Path.Combine(storePath, invFileFolderName)
            Funtion.DirExistsFolder(invFileFolderPath)

            ' CreateXmlFileFromContent receives only the folder, so the XML it writes must carry
            ' this name for the existence check to pass.
            Dim xmlFilePath = Path.Combine(invFileFolderPath, invFileFolderName & "signed.xml")
            Dim xsltFilePath = Path.Combine(invFileFolderPath, invFileFolderName & "signed.xslt")
            Dim pdfFilePath = Path.Combine(invFileFolderPath, invFileFolderName & "signed.pdf")
            Dim htmlFilePath = Path.Combine(invFileFolderPath, invFileFolderName & "signed.html")

            '1. Tạo file XML từ InvcContent
            Dim cmDownload As String = "exec GetInvoiceSignedContent '" & oid.Replace("'", "''") & "', '" & sampleId.Replace("'", "''") & "', '" & shopId.Replace("'", "''") & "', '" & invccode.Replace("'", "''") & "'"
            ' Single quotes in each value are doubled so it stays within its string literal in the
            ' exec text.
            Dim tb = Funtion.ConnectSQL_SR.getData(cmDownload, connStr, True)
            ' Each failure check logs with the invoice OID and moves on to the next invoice,
            ' leaving any files already written in its folder.
            If tb.Rows.Count = 0 Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", shopId, "Không thể truy cập dữ liệu content hóa đơn đã ký để tạo file ", oid)
                Continue For
            End If
            Dim row = tb.Rows(0)
            Dim bytesInvcContent = DirectCast(row("InvcContent"), Byte())
            InvContentHelper.CreateXmlFileFromContent(bytesInvcContent, invFileFolderPath)
            If Not File.Exists(xmlFilePath) Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", shopId, "Không thể truy cập dữ liệu xml hóa đơn đã ký để tạo file" & vbNewLine & vbNewLine & "PATH: " & xmlFilePath, oid)
                Continue For
            End If

            '2. Tạo file XSLT từ XMl/config/Download
            Dim xmlContent As String = File.ReadAllText(xmlFilePath)
            Dim xsltContent As String = InvContentHelper.GetRealXsltContent(xmlContent, _rowSampleInfo, _tbOtherSampleContent)
            If xsltContent Is Nothing Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", shopId, "Không thể tạo file xslt" & vbNewLine & vbNewLine & "PATH: " & xmlFilePath, oid)
                Continue For
            End If
            File.WriteAllText(xsltFilePath, xsltContent)

            '3. Tạo file html & pdf từ XML + XSLT
            InvContentHelper.CreateHtml(xmlFilePath, xsltFilePath, htmlFilePath, IIf(withPdf, pdfFilePath, ""))
            ' Only the HTML file's existence is checked after CreateHtml; the PDF file is not
            ' checked.
            If Not File.Exists(htmlFilePath) Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", shopId, "Không thể tạo file html/pdf." & vbNewLine & vbNewLine & "PATH: " & htmlFilePath, oid)
                Continue For
            End If
            Catch ex As Exception
                ' An exception for one invoice is logged with its message and OID, and the loop
                ' continues with the next invoice.
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", shopId, ex.Message, oid)
            End Try

        Next

        ' Reached after every row in this worker's share, whether or not each one succeeded.
        SetProcessStatusLabel("ĐÃ TẢI XONG", sessionID)
        SetProcessStatusProgress(100, sessionID)

    End Sub

    Private Sub SetProcessStatusLabel(content As String, sessionFilter As Integer)
        ' Session 0 maps to lblTh1; Controls.Find searches nested containers and the first match
        ' is used.
        Dim lblControlName As String = "lblTh" & (sessionFilter + 1)
        Dim lblTH = DirectCast(Me.Controls.Find(lblControlName, True)(0), Label)
        ' Me.Invoke blocks the worker until the UI thread reruns this method, where InvokeRequired
        ' is False and the text is set.
        If lblTH.InvokeRequired Then
            Dim d As New SetProcessStatusLabelDelegate(AddressOf SetProcessStatusLabel)
            Me.Invoke(d, New Object() {content, sessionFilter})
        Else
            lblTH.Text = content
        End If
    End Sub
    Private Sub SetProcessStatusProgress(percent As Short, sessionFilter As Integer)
        Dim progressBarControlName As String = "ProgressBar" & (sessionFilter + 1)
        Dim progressBarCtl = DirectCast(Me.Controls.Find(progressBarControlName, True)(0), ProgressBar)
        If progressBarCtl.InvokeRequired Then
            Dim d As New SetProcessStatusProgressDelegate(AddressOf SetProcessStatusProgress)
            Me.Invoke(d, New Object() {percent, sessionFilter})
        Else
            ' Clamped to the ProgressBar's default Maximum of 100 before assignment.
            If percent > 100 Then
                percent = 100
            End If
            progressBarCtl.Value = percent
        End If
    End Sub

    Private Async Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Fields are filled before any worker starts, so DownloadInvFiles can read them directly.
        _tbInv = dsInv.Tables(0)
        _rowSampleInfo = dsInv.Tables(1).Rows(0)
        _tbOtherSampleContent = dsInv.Tables(2)

        _task1 = Task.Factory.StartNew(Sub() DownloadInvFiles(0))
        _task2 = Task.Factory.StartNew(Sub() DownloadInvFiles(1))
        _task3 = Task.Factory.StartNew(Sub() DownloadInvFiles(2))
        ' Await leaves the UI thread free to run the workers' Invoke calls. Blocking here with
        ' Wait would deadlock them. A worker stopped by the form closing ends the click here.
        Try
            Await Task.WhenAll(New Task() {_task1, _task2, _task3})
        Catch ex As Exception
            Return
        End Try
        lblTitle.Text = "ĐÃ TẢI TẤT CẢ HÓA ĐƠN."
        ' Runs only when all three workers finish without a fault; passing storePath to
        ' Process.Start lets the shell open the download folder.
        Process.Start(storePath)

    End Sub

    Private Sub Norvaria_DownloadInvFiles_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub
End Class
