' Lets the user view, choose and save the download folder, stored as storePath in section otherCFG
' of app.ini beside the executable; the constructor loads it and the save button writes it back.
Imports System.IO
Imports MyINI

Public Class AppSetting
    Private _iniCfg As New IniFile
    Private _cfgFile As String
    Public Sub New()
        InitializeComponent()

        _cfgFile = Path.Combine(Application.StartupPath, "app.ini")
        ' A missing file is first created with a single comment line, so Load always has a file to
        ' read.
        If Not File.Exists(_cfgFile) Then
            File.WriteAllText(_cfgFile, "#create_from_appsetting")
        End If
        _iniCfg.Load(_cfgFile)

        Me.txtDownloadStorePath.Text = _iniCfg.GetKeyValue("otherCFG", "storePath")

    End Sub

    Private Sub btnSelectDownloadStorePath_Click(sender As Object, e As EventArgs) Handles btnSelectDownloadStorePath.Click
        Dim dialog As New System.Windows.Forms.FolderBrowserDialog
        dialog.Description = "Chọn nơi lưu file"
        dialog.ShowNewFolderButton = True
        dialog.RootFolder = Environment.SpecialFolder.MyComputer
        If dialog.ShowDialog() = DialogResult.OK Then
            Me.txtDownloadStorePath.Text = dialog.SelectedPath
        Else
            ' Cancelling the folder dialog closes the whole window without saving.
            Me.Close()
        End If
        dialog = Nothing
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        ' The text box content is written as is, even when empty.
        _iniCfg.SetKeyValue("otherCFG", "storePath", Me.txtDownloadStorePath.Text)
        _iniCfg.Save(_cfgFile)


        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Dim dir As String = Me.txtDownloadStorePath.Text
        ' An empty setting falls back to a download folder under the startup path.
        If dir = "" Then
            dir = Path.Combine(Application.StartupPath, "download")
        End If
        ' Opening the folder is best effort, as in the download jobs: a shell error must not end the program.
        Try
            Process.Start(dir)
        Catch ex As Exception
        End Try
    End Sub
End Class
