Imports System.IO
Imports System.Xml

''' <summary>
''' The XML counterpart of Frm_SignPdf (Test menu): opens an XML file, asks for a certificate and
''' signs it beside the input as "name_XXXXX.xml". A TT78 invoice (//HDon/DLHDon) is signed with
''' SignXmlFile_Tax as seller, or buyer when chkBuyer is ticked; any other document with
''' SignXmlFile_Ex2 over the XPaths typed in txtSignNode / txtDataNode and the Id in txtRefId.
''' </summary>
Public Class Frm_SignXML
    Dim _filePath As String

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        txtSignNode.Text = "//TKhai/DSCKS/NNT"
        txtDataNode.Text = "//TKhai/DLTKhai"
    End Sub

    Private Sub btnOpenFile_Click(sender As Object, e As EventArgs) Handles btnOpenFile.Click
        Dim ofile As New OpenFileDialog
        ofile.Title = "Chọn file"
        ofile.Filter = "XML files (*.xml)|*.xml"

        ofile.Multiselect = False
        If ofile.ShowDialog = DialogResult.OK Then
            _filePath = ofile.FileName
            txtXmlContent.Text = File.ReadAllText(_filePath)
            Me.Text = _filePath
        End If
        ofile = Nothing
    End Sub

    Private Sub btnSign_Click(sender As Object, e As EventArgs) Handles btnSign.Click
        If String.IsNullOrEmpty(_filePath) OrElse Not File.Exists(_filePath) Then
            Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn file XML để ký", "")
            Return
        End If
        Funtion.selectedTokenSerialNumber = ""
        Dim picker = New Norvaria_TokenSelect()
        picker.ShowDialog()
        picker.Dispose()
        picker = Nothing
        If (Funtion.selectedTokenSerialNumber = "") Then
            Util.ShowMessage(Util.MessageType.Warning, "Bạn chưa chọn chữ ký số để ký", "")
            Return
        End If
        Dim sign_token = New SignTokenEx()
        If Not sign_token.GetToken_BySerialNumber(Funtion.selectedTokenSerialNumber, sign_token.GetAllTokenOfMerchant("", True), String.Empty, False) Then
            Util.ShowMessage(Util.MessageType.Warning, "Không xác định được chữ ký số. " & sign_token.message, "")
            Return
        End If
        ' "C:\a\b.xml" becomes "C:\a\b_XXXXX.xml", so the input file is never overwritten.
        Dim path_xml_file_dest = Path.ChangeExtension(_filePath, Nothing) & String.Concat("_", Util.RandomString(5, True), ".xml")
        Cursor.Current = Cursors.WaitCursor
        Try
            Dim doc As New XmlDocument()
            doc.Load(_filePath)
            Dim isOK As Boolean
            If doc.SelectSingleNode("//HDon/DLHDon") IsNot Nothing Then
                isOK = sign_token.SignXmlFile_Tax(_filePath, IIf(chkBuyer.Checked, SignTokenEx.SignParty.BUYER, SignTokenEx.SignParty.SELLER), path_xml_file_dest, Now, "")
            Else
                isOK = sign_token.SignXmlFile_Ex2(_filePath, path_xml_file_dest, Now, txtSignNode.Text.Trim(), txtDataNode.Text.Trim(), txtRefId.Text.Trim())
            End If
            If isOK AndAlso File.Exists(path_xml_file_dest) Then
                txtXmlContent.Text = File.ReadAllText(path_xml_file_dest)
                Me.Text = path_xml_file_dest
                Util.ShowMessage(Util.MessageType.Success, "Đã ký file: " & path_xml_file_dest, "")
            Else
                Util.ShowMessage(Util.MessageType.Error, "Ký file không thành công. " & sign_token.message, "")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Cursor.Current = Cursors.Default
    End Sub

End Class
