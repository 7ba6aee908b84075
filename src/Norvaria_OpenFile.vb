' A dialog for choosing an XML data file and an XSLT template, whose two paths are handed to the
' caller through delegOK. Picking the XML file searches its folder for a matching .xslt and shows
' the template picker panel if none is found. OK checks both paths, then invokes delegOK and
' closes. delegOK must be assigned before OK is pressed.
Imports System.IO
Imports System.Windows.Forms

Public Class Norvaria_OpenFile

    Sub FrmOpenFile_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.PanelSelectXslt.Visible = False

        Try
            ' A missing or unreadable icon file is ignored so the form still opens.
            Me.Icon = New Icon(Path.Combine(Application.StartupPath, "applogo.ico"))
        Catch ex As Exception

        End Try
    End Sub


    Private Sub btnSelectXML_Click(sender As Object, e As EventArgs) Handles btnSelectXML.Click
        Dim fileDia As New OpenFileDialog()
        fileDia.Title = "CHỌN FILE DỮ LIỆU HÓA ĐƠN (.XML)"
        fileDia.Filter = "XML File(*.XML)|*.xml"
        If fileDia.ShowDialog() = DialogResult.OK Then
            txtXMLFile.Text = fileDia.FileName
            Dim fileName = fileDia.SafeFileName
            ' The folder is the full path with the file name removed, e.g. C:\data\inv.xml gives
            ' C:\data\.
            Dim pathDir = fileDia.FileName.Replace(fileName, "")
            Dim dirFiles = Directory.GetFiles(pathDir)
            ' A template matched for an earlier data file does not carry over.
            Me.txtXsltFile.Text = ""

            For Each dirFile In dirFiles
                ' The extension test ignores case, but only a lowercase ".xml" is stripped from
                ' the name. If several files match, the last one in the listing wins; e.g. inv.xml
                ' matches inv_copy.xslt.
                If dirFile.Contains(fileName.Replace(".xml", "")) And Path.GetExtension(dirFile).ToUpper = ".XSLT" Then
                    Me.txtXsltFile.Text = dirFile
                End If
            Next

            ' A found match does not hide a panel that is already visible. Only cancelling the
            ' dialog hides it.
            If Me.txtXsltFile.Text.Trim = "" OrElse Not File.Exists(Me.txtXsltFile.Text) Then
                Me.PanelSelectXslt.Visible = True
            End If
        Else
            Me.PanelSelectXslt.Visible = False
        End If
        fileDia = Nothing
    End Sub

    Private Sub btnSelectTemplate_Click(sender As Object, e As EventArgs) Handles btnSelectTemplate.Click
        Dim fileDia As New OpenFileDialog()
        fileDia.Title = "CHỌN FILE MẪU HÓA ĐƠN (.XSLT)"
        fileDia.Filter = "xslt file(*.xslt)|*.xslt"

        If fileDia.ShowDialog() = DialogResult.OK Then
            txtXsltFile.Text = fileDia.FileName
        End If
        fileDia = Nothing
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim xmlFilePath = txtXMLFile.Text.Trim()
        Dim xslFilePath = txtXsltFile.Text.Trim
        If String.IsNullOrWhiteSpace(xmlFilePath) OrElse Not File.Exists(xmlFilePath) Then
            Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file dữ liệu hóa đơn hoặc file không tồn tại.", "")
            Return
        End If
        ' A missing template is accepted only when chck_EmptyXslt is checked, and it is then
        ' passed on as an empty path.
        If String.IsNullOrWhiteSpace(xslFilePath) OrElse Not File.Exists(xslFilePath) Then
            If chck_EmptyXslt.Checked Then
                xslFilePath = ""
            Else
                Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file mẫu hóa đơn hoặc file không tồn tại.", "")
                Return

            End If
        End If
        delegOK.Invoke(xmlFilePath, xslFilePath)
        Me.Close()
    End Sub

    Public Delegate Sub TriggerOKClick(ByVal fileXMLPath As String, ByVal fileXsltPath As String)
    Public delegOK As TriggerOKClick
End Class
