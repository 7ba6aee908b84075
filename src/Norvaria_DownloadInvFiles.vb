' Downloads signed invoice files into one folder per invoice, with a BackgroundWorker that starts
' when the form is shown. For each invoice row it fetches the signed content through a stored
' procedure, writes it as a zip and extracts it, and picks an XSLT by checking which element names
' the signed XML contains. It then renders HTML, and optionally PDF, from that XSLT. Callers must
' set dsInv, connStr and storePath before showing the form. A failure on one invoice is logged and
' skipped, and the loop moves on to the next.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Xsl

Public Class Norvaria_DownloadInvFiles
    ''' <summary>
    ''' Table 0 rows drive the loop. The first row of table 1 supplies the sample ID, merchant ID,
    ''' signs and default XSLT. Table 2 holds the alternative XSLT rows.
    ''' </summary>
    Public dsInv As DataSet

    Public connStr As String
    Public storePath As String
    ''' <summary>
    ''' When False, CreateHtml receives an empty PDF path and skips the PDF step.
    ''' </summary>
    Public withPdf As Boolean = True

    Private Sub Norvaria_DownloadInvFiles_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' A failed icon load is ignored and the form keeps its default icon.
            Me.Icon = New Icon(Path.Combine(Application.StartupPath, "applogo.ico"))
        Catch ex As Exception

        End Try

        ' Only table 0 is checked here, yet DoWork also reads table 2 and the first row of table
        ' 1.
        If dsInv Is Nothing OrElse dsInv.Tables(0).Rows.Count = 0 Then
            Util.ShowMessage(Util.MessageType.Warning, "Không tìm thấy hóa đơn để tải files." & vbCrLf & "Vui lòng kiểm tra: " & vbCrLf & " - Hệ thống chỉ tải file hóa đơn đã ký số" & vbCrLf & " - Bạn chưa xuất hóa đơn nào thõa điều kiện tìm.", "")

            Me.Close()
            Exit Sub
        End If
        bgwDownloadFiles.RunWorkerAsync()
    End Sub

    Private Sub bgwDownloadFiles_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bgwDownloadFiles.DoWork
        Dim invTable = dsInv.Tables(0)
        Dim sampleTable = dsInv.Tables(1)
        Dim otherXsltTable = dsInv.Tables(2)

        Dim totalInvs As Integer = invTable.Rows.Count
        Dim sampleID As String = sampleTable.Rows(0)("SampleID").ToString()
        Dim merchantID As String = sampleTable.Rows(0)("MerchantID").ToString()
        Dim invcSign As String = sampleTable.Rows(0)("govInvcSign").ToString()
        Dim sampleXmlSign As String = sampleTable.Rows(0)("govSampleSign").ToString()
        Dim isUsingNewXmlTemplate As Boolean = Funtion.retBoolean(sampleTable.Rows(0)("IsUsingNewXmlTemplate"))

        ' Progress 0 resets the bar before the first invoice is handled.
        bgwDownloadFiles.ReportProgress(0)
        For i As Integer = 0 To totalInvs - 1 Step 1
            Dim row As DataRow = invTable.Rows(i)
            Dim OID = row("OID").ToString()
            Dim invcCode = row("Invccode").ToString()
            Try

            ' For example, sign "AB/22E" and code "0000123" give folder "AB_22E_0000123". Without
            ' the replacement, the slash would make Path.Combine nest a subfolder.
            Dim folderName = (invcSign & "_" & invcCode).Replace("/", "_").ToUpper()
            Dim invFolderPath = Path.Combine(storePath, folderName)
            Funtion.DirExistsFolder(invFolderPath)

            ' These names must match the files in the extracted archive. CreateXmlFileFromContent
            ' does not report what it extracted, so the File.Exists check below is the only test.
            Dim signedInvXmlfilePath As String = Path.Combine(invFolderPath, folderName & "signed.xml")
            Dim signedInvXslfilePath As String = Path.Combine(invFolderPath, folderName & "signed.xslt")
            Dim htmlFilePath As String = Path.Combine(invFolderPath, folderName & "signed.html")
            Dim pdfFilePath As String = Path.Combine(invFolderPath, folderName & "signed.pdf")

            ' Single quotes are doubled so each value stays inside its string literal in the exec
            ' statement.
            Dim sqlGetInvcewithContent = "exec GetInvoiceSignedContent '" & OID.Replace("'", "''") & "', '" & sampleID.Replace("'", "''") & "', '" & merchantID.Replace("'", "''") & "', '" & invcCode.Replace("'", "''") & "'"
            Dim tblGetInvcewithContent = Funtion.ConnectSQL_SR.getData(sqlGetInvcewithContent, connStr, True)
            If tblGetInvcewithContent.Rows.Count = 0 Then
                '<Thất bại - Lỗi truy cập dữ liệu hóa đơn>
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể truy cập dữ liệu content hóa đơn đã ký để tạo file ", OID)
                ' Skipped invoices report no progress, so the label and bar advance only for
                ' invoices whose HTML was produced.
                Continue For
            End If

            Dim rowGetInvcewithContent = tblGetInvcewithContent.Rows(0)
            Dim invcContent As Byte() = rowGetInvcewithContent("InvcContent")

            CreateXmlFileFromContent(invcContent, invFolderPath)

            If Not IO.File.Exists(signedInvXmlfilePath) Then
                '<Thất bại - Lỗi tải nội dung file xml từ content>
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể truy cập dữ liệu xml hóa đơn đã ký để tạo file" & vbCrLf & vbCrLf & "PATH: " & signedInvXmlfilePath, OID)
                Continue For
            End If
            Dim signedXmlContent As String
            Dim sampleXsltContentWithFullInfo As String

            signedXmlContent = IO.File.ReadAllText(signedInvXmlfilePath)
            ' Nothing comes back when alternative XSLT rows exist but none matches this XML.
            sampleXsltContentWithFullInfo = Me.GetRealXsltContent(signedXmlContent, sampleTable.Rows(0), otherXsltTable)

            If sampleXsltContentWithFullInfo Is Nothing Then
                '<Thất bại - Lỗi tải nội dung file xslt từ content>
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể tạo file xslt" & vbCrLf & vbCrLf & "PATH: " & signedInvXmlfilePath, OID)
                Continue For
            End If
            IO.File.WriteAllText(signedInvXslfilePath, sampleXsltContentWithFullInfo)

            'tạo html/pdf cho hóa đơn
            CreateHtml(signedInvXmlfilePath, signedInvXslfilePath, htmlFilePath, IIf(withPdf, pdfFilePath, ""))

            If Not IO.File.Exists(htmlFilePath) Then
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, "Không thể tạo file html/pdf." & vbCrLf & vbCrLf & "PATH: " & htmlFilePath, OID)
                Continue For
            End If

            ' i + 1 is the row position, not a count of successes. The third row reports 3 even if
            ' earlier rows were skipped.
            bgwDownloadFiles.ReportProgress(50, String.Join("|", invcCode, i + 1, totalInvs))
            Catch ex As Exception
                ' Errors from parsing, file writes or the transform all land here and are logged
                ' against the invoice OID.
                norsavanApplicationFunction.NORVARIA_WriteSQLLogs(-1, "DownloadInvFiles", merchantID, ex.Message, OID)
            End Try

        Next
    End Sub

    Private Sub bgwDownloadFiles_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bgwDownloadFiles.ProgressChanged
        If e.ProgressPercentage = 0 Then
            ProgressBar1.Value = 0
        End If
        If e.ProgressPercentage = 50 Then
            ' The three fields are split on "|", so an invoice code containing "|" would shift
            ' them.
            Dim userState = e.UserState.ToString.Split("|")
            Dim invcCode = userState(0)
            Dim currentRow = userState(1)
            Dim totalRows = userState(2)
            lblStatus.Text = "Đang tải hóa đơn " & invcCode & vbCrLf & "Đã tải xuống " & CInt(currentRow).ToString("#,##0") & " / " & CInt(totalRows).ToString("#,##0") & " hóa đơn."
            ' For example, row 1 of 3 gives 33.33, which rounds up to 34, and the last row gives
            ' exactly 100.
            ProgressBar1.Value = Math.Ceiling((CInt(currentRow) * 100 / CInt(totalRows)))
        End If
    End Sub

    Private Sub bgwDownloadFiles_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwDownloadFiles.RunWorkerCompleted
        lblTitle.Text = "ĐÃ TẢI TOÀN BỘ HÓA ĐƠN."
        lblStatus.Visible = False
        ProgressBar1.Value = 100
        ' This runs even if some invoices failed, because those failures were logged inside
        ' DoWork.
        Process.Start(storePath)
    End Sub

    Sub StoreInvFiles()

    End Sub

    ''' <summary>
    ''' Writes the bytes as content_zip.zip in the invoice folder, extracts it, then deletes the
    ''' zip. The storePath parameter here is the invoice folder, not the form field. The function
    ''' always returns True, so the caller checks the extracted file instead.
    ''' </summary>
    Function CreateXmlFileFromContent(invContent As Byte(), storePath As String) As Boolean
        Dim zipPath = IO.Path.Combine(storePath, "content_zip" & ".zip")
        ' FileMode.Create overwrites any zip left behind by an earlier run.
        Dim zipFileStream As FileStream = New FileStream(zipPath, FileMode.Create, FileAccess.Write)
        zipFileStream.Write(invContent, 0, invContent.Length)
        zipFileStream.Close()
        Funtion.ExtractZipFile(zipPath, "")
        Try
            File.Delete(zipPath)
        Catch ex As Exception

        End Try
        Return True
    End Function

    Function GetRealXsltContent(xmlContent As String, sampleRow As DataRow, tblOtherXsltVersion As DataTable) As String
        Dim signedXmlDoc As XmlDocument = New XmlDocument()
        ' Malformed XML throws here, and the exception is caught and logged in DoWork.
        signedXmlDoc.LoadXml(xmlContent)

        ' With no alternatives, the sample's XSLT is used without inspecting the XML.
        If tblOtherXsltVersion.Rows.Count = 0 Then Return sampleRow("InvcXslt").ToString

        Dim otherXmlStruct As String = ""
        For Each otherRow As DataRow In tblOtherXsltVersion.Rows
            ' IdentXmlNode is a comma list, for example "<A/>,<B/>", which becomes the names "A"
            ' and "B". Every name must occur in the XML, and the first matching row in table order
            ' wins.
            Dim arrIdentXmlNodes As String() = Funtion.retString(otherRow("IdentXmlNode")).Split(",")
            If arrIdentXmlNodes.Length = 0 Then Continue For
            Dim isIdentOK As Boolean = True
            For Each strNode As String In arrIdentXmlNodes
                strNode = strNode.Replace("<", "").Replace("/>", "").Trim
                If signedXmlDoc.GetElementsByTagName(strNode).Count = 0 Then
                    isIdentOK = False
                    Exit For
                End If
            Next
            If isIdentOK Then Return Funtion.retString(otherRow("InvcXslt"))
        Next

        Return Nothing
    End Function

    'NEW HTML PDF
    Function CreateHtml(xmlFilePath As String, xsltFilePath As String, htmlFilePath As String, pdfFilePath As String) As Boolean
        ' Compiles the XSLT file, transforms the signed XML file into an HTML string, writes it to
        ' disk, and then optionally passes the same string on for PDF output.
        Dim myXslTrans As XslCompiledTransform = New XslCompiledTransform()
        Dim myXsltArgs As XsltArgumentList = New XsltArgumentList()
        myXslTrans.Load(xsltFilePath)

        'Create Invoice HTML File
        Dim sbInvHTML As StringBuilder = New StringBuilder()
        Dim invHTMLWriter As StringWriter = New StringWriter(sbInvHTML)
        Dim invXmlReader As System.Xml.XmlReader = System.Xml.XmlReader.Create(xmlFilePath)
        ' The argument list is empty, so the stylesheet runs with its default parameters.
        myXslTrans.Transform(invXmlReader, myXsltArgs, invHTMLWriter)
        Dim htmlContent = sbInvHTML.ToString()
        ' The HTML is written before the PDF step, and DoWork checks only for this HTML file.
        File.WriteAllText(htmlFilePath, htmlContent)

        invHTMLWriter.Close()
        sbInvHTML.Clear()
        invXmlReader.Close()

        If Not String.IsNullOrEmpty(pdfFilePath) Then
            Dim pdfBytes As Object = Nothing
            ' The PDF is built from the in-memory HTML string, not from the file just written.
            norsavanApplicationFunction.NORVARIA_PdfFileOfInnerHtml(pdfFilePath, pdfBytes, htmlContent, False)
        End If

        Return True
    End Function
End Class
