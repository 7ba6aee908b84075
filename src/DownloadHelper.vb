Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Security.Cryptography
Imports MyINI

''' <summary>
''' Cập nhật dưới Network
''' </summary>
Public Class DownloadHelper


    Private _baseURL As String
    Private _username, _password As String
    Public errMessage As String = ""

    ''' <summary>
    ''' Khởi tạo, đọc biến từ INI
    ''' </summary>
    ''' <param name="appFileInfo"></param>
    ''' <remarks></remarks>
    Public Sub New(appFileInfo As String)
        If Not IO.File.Exists(appFileInfo) Then
            errMessage = "Không tìm thấy file cài đặt: " & appFileInfo
        End If
        Dim ini As New IniFile
        ini.Load(appFileInfo)
        Dim section As String = "update"
        _baseURL = ini.GetKeyValue(section, "updateURL")
        Dim enc As String
        enc = ini.GetKeyValue(section, "U1")
        _username = Decrypt(enc)
        enc = ini.GetKeyValue(section, "P1")
        _password = Decrypt(enc)
    End Sub

    ''' <summary>
    ''' dowload 1 file từ máy chủ
    ''' </summary>
    ''' <param name="serverFilePath">Đường dẫn file trên máy chủ - tính từ thư mục cấu hình</param>
    ''' <param name="saveAs">Đường dẫn đầy đủ file lưu xuống local</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DownloadFile(serverFilePath As String, saveAs As String, Optional counter As Integer = 0) As Boolean
        Try
            Dim URL As String
            URL = _baseURL & "/" & serverFilePath.TrimStart("/"c)
            Dim client As New WebClient
            client.Credentials = (New NetworkCredential(_username, _password))
            With client
                'Thực hiện downloafd vào các file tạm
                'Nếu không có lỗi download - rename file về đúng tên là OK xong.
                Dim tempfilename As String = saveAs & ".temp"
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(saveAs))
                .DownloadFile(New System.UriBuilder(URL).Uri, tempfilename)
                If IO.File.Exists(tempfilename) Then
                    IO.File.Copy(tempfilename, saveAs, True)
                    IO.File.Delete(tempfilename)
                End If
            End With
        Catch ex As Exception
            errMessage = ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Thực hiện dowload một danh sách các file được khai báo trong file txt đầu vào
    ''' </summary>
    ''' <param name="requestUpdateFile">đường dẫn locacl file chứa danh sách các file cần dowloaod</param>
    ''' <param name="saveAs">Nơi lưu lại File ở PC</param>
    ''' <returns>True nếu tất cả các file được tải về thành công</returns>
    Public Function DownloadFileList(requestUpdateFile As String, saveAs As String) As Boolean
        Dim itemsDownload As New List(Of String)
        If IO.File.Exists(requestUpdateFile) Then
            Dim inputs() = IO.File.ReadAllLines(requestUpdateFile)
            For Each item As String In inputs
                'Đọc file Update.txt - Đường dẫn tương đối:
                If Not String.IsNullOrWhiteSpace(item) AndAlso Not item.StartsWith("#") Then
                    itemsDownload.Add(item)
                End If
            Next
        End If
        If itemsDownload.Count = 0 Then Return False
        'Dowload từng file
        Dim ok = True
        Dim baseFull As String = Path.GetFullPath(If(String.IsNullOrEmpty(saveAs), ".", saveAs))
        If Not baseFull.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseFull &= Path.DirectorySeparatorChar
        End If
        For Each fName As String In itemsDownload
            Dim target As String = Path.GetFullPath(Path.Combine(baseFull, fName))
            If Not target.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase) Then
                errMessage = "Đường dẫn không hợp lệ: " & fName
                ok = False
                Continue For
            End If
            ok = ok And DownloadFile(fName, target)
        Next
        Return ok
    End Function

    Friend Shared Function Decrypt(ByVal encryptedString As String) As String
        If String.IsNullOrEmpty(encryptedString) Then
            Throw New ArgumentNullException("Null Input String")
        End If

        Dim DESalg As New DESCryptoServiceProvider()
        Dim Key() As Byte
        Dim IV() As Byte
        Dim inputInBytes() As Byte

        Key = System.Text.Encoding.ASCII.GetBytes("KEYHERE!")
        IV = System.Text.Encoding.ASCII.GetBytes("KEYHERE!")
        inputInBytes = Convert.FromBase64String(encryptedString)
        Dim ms As New MemoryStream(inputInBytes)
        Dim cs As New CryptoStream(ms, DESalg.CreateDecryptor(Key, IV), CryptoStreamMode.Read)
        Dim sr As New StreamReader(cs)
        Return sr.ReadToEnd
    End Function

End Class
