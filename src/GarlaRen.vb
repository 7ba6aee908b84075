Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Ionic.Zip
''' <summary>
''' Drives the unattended signing and download work of the application from this tray-capable form.
''' On load it checks the installed version against appversion.txt and hands off to the starter
''' program on a mismatch. It then sets process-wide HTTPS settings, prunes old work folders and
''' logs, and applies pending update packages. Next it reads app.ini, decrypting the API
''' credentials, and settles the download folder. Last it starts one-shot thread-pool timers, and
''' each timer callback runs one job and then rearms itself. The callbacks read the URL, credential
''' and path fields, so Load must fill those fields before it creates the timers; menu handlers open
''' modal tool dialogs.
''' </summary>
Public NotInheritable Class GarlaRen

    Dim _signerToken As SignTokenEx = New SignTokenEx()
    Dim _signerToken_OK As Boolean = False
    Dim _mainApp_delay As Integer = 3000
    Dim _isRunning As Boolean = True
    ''' <summary>
    ''' Key passed to Util.DecryptNORSAVAN for each of the four credential values Load reads from
    ''' the [api] section of app.ini.
    ''' </summary>
    Dim _key As String = "<DECRYPT_KEY>"
    ''' <summary>
    ''' Set in Load from [otherCFG] storePath, or from the fallback &lt;appPath&gt;\download; both
    ''' download timer jobs receive this value on every run.
    ''' </summary>
    Dim _storeDownloadPath As String = ""
    ''' <summary>
    ''' Folder of the running executable; its parent folder is treated as the root that holds
    ''' version.txt, GarlaRen_Start.exe and downloaded update files.
    ''' </summary>
    Dim _appPath As String = Application.StartupPath
    ''' <summary>
    ''' Target period of every timer job. Each callback rearms its timer for this value minus the
    ''' time the job took, floored at zero. A 100 ms job therefore waits 250 ms, while a 500 ms job
    ''' rearms with 0 and runs again at once.
    ''' </summary>
    Dim TIME_INTERVAL_IN_MILLISECONDS As Integer = 350
    ''' <summary>
    ''' Name of the file GetCurrentVersion reads from the root folder (the parent of _appPath).
    ''' </summary>
    Dim _versionFile As String = "version.txt"
    ''' <summary>
    ''' These defaults are replaced in Load by values from app.ini; the api user/key pair goes to
    ''' the buyer invoice job.
    ''' </summary>
    Dim _baseURL As String = "http://sign.example"
    Dim _authenUser As String = "sign_user"
    Dim _authenPassword As String = "<API_PASSWORD>"
    ''' <summary>
    ''' The eUser/eKey pair from app.ini, handed to the contract (ThTimer3) and SignBienBanHoaDon
    ''' (ThTimer5) jobs.
    ''' </summary>
    Dim _authenUserEctr As String = "contract_user"
    Dim _authenPasswordEctr As String = "<ECONTRACT_PASSWORD>"
    Dim Flag_Process As Boolean = False
    ''' <summary>
    ''' Each timer is created with period -1, so it fires once; its callback calls Change to
    ''' schedule the next run. A job therefore never overlaps itself, although different jobs run in
    ''' parallel on pool threads. Holding the timers in fields keeps them reachable so they are not
    ''' collected.
    ''' </summary>
    Private _thTimer1 As System.Threading.Timer
    Private _thTimer2 As System.Threading.Timer
    Private _thTimer3 As System.Threading.Timer
    Private _thTimer4 As System.Threading.Timer
    Private _thTimer5 As System.Threading.Timer
    Private _thTimer6 As System.Threading.Timer
    Private _thTimer7 As System.Threading.Timer
    Private _thTimer8 As System.Threading.Timer
    Private _thTimer9 As System.Threading.Timer
    Private _thTimer10 As System.Threading.Timer
    Private _thTimer11 As System.Threading.Timer
    Private _thTimer12 As System.Threading.Timer
    Private _thTimer13 As System.Threading.Timer
    Private _thTimer14 As System.Threading.Timer
    Private _thTimer15 As System.Threading.Timer
    Private _thTimer16 As System.Threading.Timer
    Public tokenList As DataTable
    ''' <summary>
    ''' Order matters in this handler: the version and update steps run before app.ini is read, and
    ''' every field the timer jobs use is assigned before the timers are started at the end.
    ''' </summary>
    Private Sub GarlaRen_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        'Init log file
        Util.WriteLogs(True, "Norvaria_Sign/LOAD", "startupPath: " & _appPath, Util.CreateLogFile(Util.LogType.INFO), False)

        ' Publishes the startup folder to the shared Funtion module so other code can build paths
        ' from it.
        Funtion.StartupPath = _appPath
        Try
            Dim actAppVersion As String = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
            Dim verFile As String = IO.Path.Combine(_appPath, "appversion.txt")
            Dim startAppLocate As String = IO.Path.Combine(IO.Directory.GetParent(_appPath).FullName, "GarlaRen_Start.exe")
            If IO.File.Exists(verFile) Then
                Dim ver As String = IO.File.ReadAllText(verFile)
                If ver <> actAppVersion Then
                    Util.ShowMessage(Util.MessageType.Warning, "Xảy ra lỗi khi cập nhật phiên bản mới nhất của phần mềm, vui lòng click OK bên dưới để khởi chạy lại cập nhật. ", "")
                    ' The empty required_update.txt marker in the app folder is left for the
                    ' starter program, which is launched from the parent folder before this form
                    ' asks to exit.
                    File.WriteAllText(IO.Path.Combine(_appPath, "required_update.txt"), "")
                    Process.Start(startAppLocate)
                    Application.Exit()
                End If
            End If
        Catch ex As Exception
            ' A failed version check is only logged; startup continues.
            Util.WriteLogs(False, "Norvaria_Sign/LOAD", "Exception:" & Util.GetExMsg(ex), Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try

        '=========================================================================================

        ' Thiết luập thành phần: Select Pdf
        SelectPdf.GlobalProperties.LicenseKey = "<SELECTPDF_LICENSE_KEY>"

        ' These ServicePointManager settings apply to every web request the process makes,
        ' including those made by the timer jobs and the update downloads.
        System.Net.ServicePointManager.CheckCertificateRevocationList = False
        ' See ValidateRemoteCertificate: a server certificate is accepted only when the platform
        ' reports no policy errors.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateRemoteCertificate
        System.Net.ServicePointManager.Expect100Continue = True
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Ssl3 Or System.Net.SecurityProtocolType.Tls Or System.Net.SecurityProtocolType.Tls11 Or System.Net.SecurityProtocolType.Tls12
        ' Raises the per-host connection cap so that several timer jobs calling the same server at
        ' once are not queued behind each other.
        System.Net.ServicePointManager.DefaultConnectionLimit = 9999

        ' Xóa bỏ các thư mục nhiều hơn 1 tiếng tồn tại trong thư mục Norvaria khi không được cập nhật
        Try
            ' Sweeps the subfolders of NORVARIA and deletes each one whose last write is old
            ' enough by DateDiff hours (more than 1). The Temp/Template test is a substring match
            ' on the full path, so a folder is kept whenever any segment of its path, including
            ' the app folder itself, begins with Temp. Any exception, such as a missing NORVARIA
            ' folder, silently ends the whole sweep.
            Dim arrFolder() As String = IO.Directory.GetDirectories(IO.Path.Combine(_appPath, "NORVARIA"))
            For Each folder As String In arrFolder
                If (folder.Contains(IO.Path.DirectorySeparatorChar & "Temp") = False) And (folder.Contains(IO.Path.DirectorySeparatorChar & "Template") = False) Then
                    If System.IO.Directory.Exists(folder) Then
                        Dim lastupdate As Date = My.Computer.FileSystem.GetDirectoryInfo(folder).LastWriteTime
                        If (DateDiff(DateInterval.Hour, lastupdate, Now) > 1) Then
                            IO.Directory.Delete(folder, True)
                        End If

                    End If
                End If
            Next
        Catch ex As Exception

        End Try

        ' Xóa bỏ các file log có quá hạn
        Try
            ' Deletes .log files whose DateDiff hour count since last write exceeds 2. The log
            ' created at the top of this handler was just written, so it survives. The first
            ' failing delete aborts the remaining files.
            Dim dirInfo As New System.IO.DirectoryInfo(Util.GetLogDir())
            Dim aryFi As System.IO.FileInfo() = dirInfo.GetFiles("*.log")
            If aryFi.Length > 0 Then
                For Each Fi As System.IO.FileInfo In aryFi
                    If (DateDiff(DateInterval.Hour, Fi.LastWriteTime, Now) > 2) Then
                        File.Delete(Fi.FullName)
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

        ' Thiết lập giá trị ban đầu

        Me.Text = "GarlaRen"
        ' Fallback captions, overwritten below by the [about] values from app.ini.
        LabelProductName.Text = "GarlaRen"
        LabelVersion.Text = String.Format("Version {0}", My.Application.Info.Version.ToString())
        ' Load tham số kết nối Webservice
        Dim configFolder As String = _appPath
        Dim rootFolder As String = IO.Directory.GetParent(configFolder).FullName

        Dim iniFile As New MyINI.IniFile
        Dim iniPath As String = IO.Path.Combine(configFolder, "app.ini")
        Dim changeConfig As Boolean = False
        ' Without app.ini none of the connection settings can be read, so startup is abandoned
        ' here.
        If File.Exists(iniPath) = False Then
            Util.ShowMessage(Util.MessageType.Error, "app.ini Missing", "")
            Application.Exit()
        End If


        ' Stores the root folder's version.txt number, or "_nover", for other code to read through
        ' Funtion.signatureVersion.
        Funtion.signatureVersion = GetCurrentVersion()

        Try
            ' required_update_out.txt lists files to fetch into the root folder. The marker is
            ' deleted only when DownloadFileList reports success, so a failed fetch is retried on
            ' the next start.
            Dim filePackage = IO.Path.Combine(configFolder, "required_update_out.txt")
            If File.Exists(filePackage) Then
                Dim dl = New DownloadHelper(iniPath)
                Dim res = dl.DownloadFileList(filePackage, rootFolder)
                If res Then
                    File.Delete(filePackage)
                End If
            Else

            End If
        Catch ex As Exception
            Util.WriteLogs(False, "Download Update - OUT bin", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try

        'Xóa bỏ gói Update All nếu có lỗi cập nhật không tải về dược..
        Try
            ' Removes an All.zip left in the application folder so a broken package is not reused.
            Dim allZipFile = IO.Path.Combine(configFolder, "All.zip")
            If IO.File.Exists(allZipFile) Then IO.File.Delete(allZipFile)
        Catch ex As Exception
        End Try

        ' Runs before this handler loads app.ini because DownloadOuter opens and reads the ini
        ' file itself.
        DownloadOuter()

        iniFile.Load(iniPath)
        ' The URL is read as plain text; the four credentials are decrypted with _key.
        _baseURL = iniFile.GetKeyValue("api", "baseURL")
        _authenUser = Util.DecryptNORSAVAN(iniFile.GetKeyValue("api", "user"), _key)
        _authenPassword = Util.DecryptNORSAVAN(iniFile.GetKeyValue("api", "key"), _key)

        _authenUserEctr = Util.DecryptNORSAVAN(iniFile.GetKeyValue("api", "eUser"), _key)
        _authenPasswordEctr = Util.DecryptNORSAVAN(iniFile.GetKeyValue("api", "eKey"), _key)
        Dim strConfig As String = ""
        ' Each empty value appends its key name, so a missing user and eKey produce the message
        ' text "user|eKey|".
        If String.IsNullOrEmpty(_baseURL) Then strConfig &= "baseURL|"
        If String.IsNullOrEmpty(_authenUser) Then strConfig &= "user|"
        If String.IsNullOrEmpty(_authenPassword) Then strConfig &= "key|"
        If String.IsNullOrEmpty(_authenUserEctr) Then strConfig &= "eUser|"
        If String.IsNullOrEmpty(_authenPasswordEctr) Then strConfig &= "eKey|"
        If Not String.IsNullOrEmpty(strConfig) Then
            Util.ShowMessage(Util.MessageType.Error, "app.ini Missing config API: " & vbCrLf & strConfig, "")
            Application.Exit()
        End If


        ' Dọc thông tin nhận diện App
        Try
            ' If any [about] read throws, the three labels in the catch fall back to assembly
            ' info, while the window title and product label keep whatever was already assigned.
            Me.Text = iniFile.GetKeyValue("about", "appShortName")
            LabelProductName.Text = iniFile.GetKeyValue("about", "appName")
            LabelCopyright.Text = iniFile.GetKeyValue("about", "copyRight")
            LabelCompanyName.Text = iniFile.GetKeyValue("about", "companyName")
            TextBoxDescription.Text = iniFile.GetKeyValue("about", "descript")
            trayIcon.Text = iniFile.GetKeyValue("about", "appName")
        Catch ex As Exception
            LabelCopyright.Text = My.Application.Info.Copyright
            LabelCompanyName.Text = My.Application.Info.CompanyName
            TextBoxDescription.Text = My.Application.Info.Description
        End Try

        Try
            ' A missing or invalid applogo.ico leaves the default icons in place.
            trayIcon.Icon = New Drawing.Icon(IO.Path.Combine(_appPath, "applogo.ico"))
            Me.Icon = New Drawing.Icon(IO.Path.Combine(_appPath, "applogo.ico"))
        Catch ex As Exception

        End Try

        ' Dọc thông tin thư mục lưu tạm file tải về
        _storeDownloadPath = iniFile.GetKeyValue("otherCFG", "storePath")
        ' The configured path is used only if it is non-blank and its drive root exists. For
        ' example, "E:\inv" on a machine without an E: drive falls back to <appPath>\download, and
        ' that choice is then saved back to app.ini.
        If (String.IsNullOrWhiteSpace(_storeDownloadPath)) Then
            _storeDownloadPath = IO.Path.Combine(_appPath, "download")
            changeConfig = True
        Else
            Dim pathSignatureFolder As String = IO.Path.GetPathRoot(_storeDownloadPath)
            If Not IO.Directory.Exists(pathSignatureFolder) Then
                _storeDownloadPath = IO.Path.Combine(_appPath, "download")
                changeConfig = True
            End If
        End If

        ' CreateDirectory does nothing when the folder already exists and creates any missing
        ' parents.
        System.IO.Directory.CreateDirectory(_storeDownloadPath)

        ' app.ini is rewritten only when the fallback path was chosen.
        If (changeConfig) Then
            iniFile.SetKeyValue("otherCFG", "storePath", _storeDownloadPath)
            iniFile.Save(iniPath)
        End If
        'Ẩn option Test mặc định
        mnuTest.Visible = IO.File.Exists(IO.Path.Combine(_appPath, "testabc.txt"))

        ' Thiết lập các đồng hồ đếm thời gian thực hiện Timer
        _thTimer1 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf SignEInvoiceProcess_ThTimer1), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        ' Every timer first fires 350 ms after creation and, because the period is -1, only once
        ' until its callback rearms it. The callbacks run on thread-pool threads and keep running
        ' while modal dialogs block the UI thread.
        _thTimer2 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf SignEInvoiceProcess_ThTimer2), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer3 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf SignEContractProcess_ThTimer3), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer5 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf SignBienBanProcess_ThTimer5), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer6 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf SelectTokenProcess_ThTimer6), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer7 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf DownloadInvProcess_ThTimer7), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer10 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf SignEContractServiceProcess_ThTimer10), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer11 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf Sign_DKTD_HDDT_01_Process_ThTimer11), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer12 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf Sign_TB04_TBSS_Process_ThTimer12), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer13 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf Sign_BTH_Process_ThTimer13), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer14 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf Sign_TNCN_Process_ThTimer14), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer15 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf DownloadInvProcess_ThTimer15), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
        _thTimer16 = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf Valid_ByToken_ThTimer16), Nothing, TIME_INTERVAL_IN_MILLISECONDS, -1)
    End Sub

    ''' <summary>
    ''' Installed as the process-wide callback in Load; it returns True only when sslPolicyErrors is
    ''' None, so it gives the same accept/reject result as the platform's own checks.
    ''' </summary>
    Function ValidateRemoteCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = Net.Security.SslPolicyErrors.None
    End Function


    ''' <summary>
    ''' Returns the first line of root\version.txt unchanged when it parses as an Integer. "125"
    ''' returns "125" and "1.2.5" returns "_nover", as do an empty or missing file. Integer.TryParse
    ''' allows surrounding spaces, so " 125 " is returned with its spaces.
    ''' </summary>
    Public Function GetCurrentVersion() As String
        Dim configFolder As String = _appPath
        Dim rootFolder As String = IO.Directory.GetParent(configFolder).FullName
        Dim verfile As String = IO.Path.Combine(rootFolder, _versionFile)
        Dim noVer As String = "_nover"
        If IO.File.Exists(verfile) Then
            Dim lines As String() = IO.File.ReadAllLines(verfile)
            If Not lines Is Nothing AndAlso lines.Length > 0 Then
                Dim verNum As Integer = 0
                If Integer.TryParse(lines(0), verNum) Then
                    Return lines(0)
                End If
            End If
        End If
        Return noVer
    End Function

    Private Sub DownloadOuter()
        'Chạy thi mới cập nhật..
        Dim outFille = IO.Path.Combine(_appPath, "outer.txt")
        ' outer.txt acts as a one-time trigger; it is deleted before any download is attempted, so
        ' a failed download is not retried on the next start unless the marker is recreated.
        If Not IO.File.Exists(outFille) Then
            Return
        Else
            IO.File.Delete(outFille)
        End If

        Dim files() As String = {"All.zip"}

        Dim configFolder As String = _appPath
        Dim rootFolder As String = IO.Directory.GetParent(configFolder).FullName

        Dim iniPath As String = IO.Path.Combine(configFolder, "app.ini")
        If Not IO.File.Exists(iniPath) Then
            Util.WriteLogs(False, "DownloadOuter", "File Not Found: " & iniPath, Util.CreateLogFile(Util.LogType.ERROR), False)
            Return
        End If

        Dim ftpHost As String = ""
        Dim ftpPort As String = ""
        Dim user As String = ""
        Dim pass As String = ""
        Dim cmpid As String = ""

        Dim iniFile As New MyINI.IniFile
        iniFile.Load(iniPath)
        ' Host and account for the package download come from the [update] section; U1 and P1 are
        ' stored encrypted.
        ftpHost = iniFile.GetKeyValue("update", "updateURL")
        user = iniFile.GetKeyValue("update", "U1")
        pass = iniFile.GetKeyValue("update", "P1")

        ftpPort = ""
        ' The folder id is picked by the first substring of appName matched in the If chain below
        ' (case-sensitive Contains). When nothing matches, this default stays.
        cmpid = "selnevik"
        Dim appName As String = iniFile.GetKeyValue("about", "appName")
        If appName.Contains("Asian") Then
            cmpid = "asian"
        ElseIf appName.Contains("ELNEZA") Then
            cmpid = "elneza"
        ElseIf appName.Contains("TTL") Then
            cmpid = "ttl"
        ElseIf appName.Contains("NorviNor") Then
            cmpid = "norvinor"
        ElseIf appName.Contains("VLC") Then
            cmpid = "vlc"
        ElseIf appName.Contains("DALVEVO") Then
            cmpid = "dalvevo"
        ElseIf appName.Contains("SysaVia") Then
            cmpid = "elneza_gv"
        ElseIf appName.Contains("MelriFen") Then
            cmpid = "nph"
        ElseIf appName.Contains("DORDETIA") Then
            cmpid = "dordetia"
        End If

        Try
            ' If decryption throws, the values not yet decrypted stay as read from the ini, and
            ' the download is still attempted.
            user = DownloadHelper.Decrypt(user)
            pass = DownloadHelper.Decrypt(pass)
        Catch ex As Exception
        End Try


        For Each ifile In files
            Dim iFilePath = IO.Path.Combine(rootFolder, ifile)
            Dim ftpLink As String = ""
            Try
                ftpLink = UrlCombineLib.UrlCombine.Combine("http://" & ftpHost & IIf(ftpPort.Length > 0, ":" & ftpPort, ""), "sky", cmpid, ifile)
                Dim client As Net.WebClient = New Net.WebClient()
                client.Credentials = New System.Net.NetworkCredential(user, pass)
                client.Proxy = Net.WebRequest.DefaultWebProxy
                Dim tmpZipFilePath As String = iFilePath & ".temp"
                ' Downloading to a .temp path means an interrupted transfer never leaves a partial
                ' All.zip; only a completed file is copied over the target. A failed transfer is
                ' logged, together with the link, in the catch below.
                client.DownloadFile(New Uri(ftpLink), tmpZipFilePath)
                If IO.File.Exists(tmpZipFilePath) Then
                    IO.File.Copy(tmpZipFilePath, iFilePath, True)
                    IO.File.Delete(tmpZipFilePath)
                End If
                If iFilePath.EndsWith(".zip") And IO.File.Exists(iFilePath) Then
                    ' Unpacks the package over the root folder, replacing existing files, and then
                    ' removes the zip.
                    ExtractZipFile(iFilePath, "")
                    IO.File.Delete(iFilePath)
                End If
            Catch ex As Exception
                Util.WriteLogs(False, "DownloadUpdateApp Web", ex.Message & vbCrLf & "Link: " & ftpLink, Util.CreateLogFile(Util.LogType.ERROR), False)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Extracts every entry into the folder that contains the zip, replacing existing files without
    ''' prompting. fileDir keeps its trailing separator.
    ''' </summary>
    Public Sub ExtractZipFile(InputFileZipFullName As String, Optional ByVal password As String = "")
        Dim filename As String = IO.Path.GetFileName(InputFileZipFullName)
        Dim fileDir As String = InputFileZipFullName.Replace(filename, "")
        Using zip As ZipFile = New ZipFile(InputFileZipFullName)
            zip.ExtractAll(fileDir, ExtractExistingFileAction.OverwriteSilently)
        End Using
    End Sub

    ''' <summary>
    ''' Restores the window from the tray; this reverses what SizeChanged does on minimize.
    ''' </summary>
    Private Sub trayIcon_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles trayIcon.MouseDoubleClick
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.ShowInTaskbar = True
        Me.trayIcon.Visible = False
    End Sub

    Private Sub GarlaRen_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        ' Minimizing, including through the OK button, hides the taskbar button and shows the tray
        ' icon instead.
        If Me.WindowState = FormWindowState.Minimized Then
            Me.trayIcon.Visible = True
            Me.ShowInTaskbar = False
        End If
    End Sub

    ''' <summary>
    ''' Template shared by the job callbacks: time the job, then rearm for the rest of the interval.
    ''' On an exception the timer is rearmed for the full 350 ms, so a failing job keeps retrying
    ''' rather than stopping.
    ''' </summary>
    Private Sub SignEInvoiceProcess_ThTimer1(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            Dim par As New Sign_Invoice_ByBuyer()
            par.CmpnID = ""
            ' The buyer-signing job receives the API URL and the api user/key pair on every run.
            par._baseURL = _baseURL
            par._authenUser = _authenUser
            par._authenPassword = _authenPassword
            par.SignInvoice_ByBuyer_v20()
            par = Nothing

            _thTimer1.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            Util.WriteLogs(False, "SignEInvoiceProcess_ThTimer1", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            _thTimer1.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub

    Private Sub SignEInvoiceProcess_ThTimer2(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' This job is given only an empty CmpnID; no URL or credentials are passed from this
            ' form.
            Dim par As New Sign_Invoice_BySeller()
            par.CmpnID = ""
            par.Sign_Invoice()
            par = Nothing
            stopWatch.Stop()

            _thTimer2.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            _thTimer2.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Only measures time and rearms _thTimer4; the catch does not rearm, so an exception here ends
    ''' the cycle.
    ''' </summary>
    Private Sub MailEInvoiceProcess_ThTimer4(ByVal state As Object)

        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            _thTimer4.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SignEContractProcess_ThTimer3(ByVal state As Object)

        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' The contract job gets the eUser/eKey pair rather than the api pair.
            Dim par As New Sign_HopDong_HoaDon
            par.CmpnID = ""
            par._baseURL = _baseURL
            par._authenUserEctr = _authenUserEctr
            par._authenPasswordEctr = _authenPasswordEctr
            par.SignClientContract_v20()
            par = Nothing
            _thTimer3.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            Util.WriteLogs(False, "SignEContractProcess_ThTimer3", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            _thTimer3.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub

    Private Sub SignBienBanProcess_ThTimer5(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' Same wiring as the contract job, but the company id goes through the _cmpnID field.
            Dim par As New SignBienBanHoaDon
            par._cmpnID = ""
            par._baseURL = _baseURL
            par._authenUserEctr = _authenUserEctr
            par._authenPasswordEctr = _authenPasswordEctr
            par.SignClientBienBan_v20()
            par = Nothing
            _thTimer5.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            _thTimer5.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub

    Private Sub SelectTokenProcess_ThTimer6(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' Runs Sign_SelectTokenSetting each cycle with an empty CmpnID; an exception is
            ' swallowed and the timer rearmed without logging.
            Dim par As New Sign_SelectTokenSetting()
            par.CmpnID = ""
            par.SelectTokenSetting()
            par = Nothing
            _thTimer6.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            _thTimer6.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub

    Private Sub DownloadInvProcess_ThTimer7(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' This job and DownloadInvProcess_ThTimer15 both write into _storeDownloadPath and run
            ' independently, so their runs can overlap in time.
            Dim par As New DownloadInvFiles()
            par._storeDownloadPath = _storeDownloadPath
            par.DownloadInvFile()
            par = Nothing
            stopWatch.Stop()
            _thTimer7.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            Util.WriteLogs(False, "DownloadInvProcess_ThTimer7", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            _thTimer7.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub
    Private Sub DownloadInvProcess_ThTimer15(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' API variant of the download job, sharing the same store folder and rearm rules.
            Dim par As New DownloadInvFiles_API()
            par._storeDownloadPath = _storeDownloadPath
            par.DownloadInvFile()
            par = Nothing
            stopWatch.Stop()
            _thTimer15.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            Util.WriteLogs(False, "DownloadInvProcess_ThTimer15", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            _thTimer15.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub


    Private Sub SignEContractServiceProcess_ThTimer10(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' No URL or credentials are handed over; failures are swallowed without logging.
            Dim par As New SignEContractService_PDF
            par.SignEContractService()
            par = Nothing
            _thTimer10.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            _thTimer10.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub

    Private Sub Sign_DKTD_HDDT_01_Process_ThTimer11(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' Calls SignProcess directly on Sign_DKTD_HDDT_01 without creating an instance;
            ' failures are not logged.
            Sign_DKTD_HDDT_01.SignProcess()

            _thTimer11.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            _thTimer11.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub

    Private Sub Sign_TB04_TBSS_Process_ThTimer12(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' SignProcess is called on Sign_TB04_TBSS itself, and errors are logged before
            ' rearming.
            Sign_TB04_TBSS.SignProcess()

            _thTimer12.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            Util.WriteLogs(False, "Sign_TB04_TBSS_Process_ThTimer12", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            _thTimer12.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub

    Private Sub Sign_BTH_Process_ThTimer13(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' Same direct-call pattern for Sign_BTH, with logging on failure.
            Sign_BTH.SignProcess()
            stopWatch.Stop()
            _thTimer13.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            Util.WriteLogs(False, "Sign_BTH_Process_ThTimer13", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            _thTimer13.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub

    Private Sub Sign_TNCN_Process_ThTimer14(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' Same direct-call pattern for Sign_TNCN.
            Sign_TNCN.SignProcess()
            stopWatch.Stop()
            _thTimer14.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            Util.WriteLogs(False, "Sign_TNCN_Process_ThTimer14", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            _thTimer14.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub
    Private Sub Valid_ByToken_ThTimer16(ByVal state As Object)
        Try
            Dim stopWatch As New Stopwatch()
            stopWatch.Start()

            ' A new Valid_ByToken is created for each run, so no state carries over between cycles
            ' from this side.
            Dim par As New Valid_ByToken()
            par.Exec()
            par = Nothing
            stopWatch.Stop()
            _thTimer16.Change(Math.Max(0, TIME_INTERVAL_IN_MILLISECONDS - stopWatch.ElapsedMilliseconds), -1)
        Catch ex As Exception
            Util.WriteLogs(False, "Valid_ByToken_ThTimer16", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            _thTimer16.Change(TIME_INTERVAL_IN_MILLISECONDS, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Reads no state and always returns "OK".
    ''' </summary>
    Public Function Signcontract_NextStep() As String

        Return "OK"
    End Function



    Private Sub MnuKiemTraHoaDon_Click(sender As Object, e As EventArgs) Handles mnuKiemTraHoaDon.Click
        ' ShowDialog blocks only the UI thread; the timer jobs keep running while the dialog is
        ' open.
        Dim form As New Norvaria_Check
        form.ShowDialog()
        form = Nothing
    End Sub

    Private Sub MnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Application.Exit()
    End Sub

    ''' <summary>
    ''' Only resets the window state; unlike the tray double-click it does not restore the taskbar
    ''' button or hide the tray icon.
    ''' </summary>
    Private Sub mnuAbout_Click(sender As Object, e As EventArgs) Handles mnuAbout.Click
        Me.WindowState = FormWindowState.Normal
    End Sub

    Private Sub OKButton_Click(sender As System.Object, e As System.EventArgs) Handles OKButton.Click
        ' Minimizing triggers SizeChanged, which moves the window to the tray.
        Me.WindowState = FormWindowState.Minimized
    End Sub

    Private Sub mnuConfigToken_Click(sender As Object, e As EventArgs) Handles mnuConfigToken.Click
        ' Opens the token selection dialog modally.
        Dim selectTokenForm As New Norvaria_TokenSelect
        selectTokenForm.ShowDialog()
    End Sub

    Private Sub mnuKyFilePDF_Click(sender As Object, e As EventArgs) Handles mnuKyFilePDF.Click
        Dim frm As New Frm_SignPdf
        frm.WindowState = FormWindowState.Maximized
        frm.ShowDialog()
        frm = Nothing
    End Sub
    ''' <summary>
    ''' Loads a fixed PDF and places a logo at (10,10) on Pages.Item(1), which is the second page
    ''' because the collection is zero-based (AddPdfSignatureSample uses Count - 1 as its last
    ''' page), so the file needs at least two pages. It then sets AES 256-bit encryption with the
    ''' permission flags below, adds a template sized to the first page, and signs with a .p12 file.
    ''' The visible signature rectangle is the one the logo was rendered into.
    ''' </summary>
    Private Sub SignSecuredPdfSample(sender As Object, e As EventArgs)

        Dim pdfSignManager As New SelectPdf.PdfSecurityManager()
        pdfSignManager.Load("D:\Software\DemoContract.pdf")

        ' Logo
        Dim pdfPage As SelectPdf.PdfPage = pdfSignManager.GetDocument().Pages.Item(1)
        Dim logoPath As String = "D:\Software\logo_app.png"

        Dim pdfImgLogo As New SelectPdf.PdfImageElement(10, 10, logoPath)

        Dim renderLogo As SelectPdf.PdfRenderingResult = pdfPage.Add(pdfImgLogo)

        pdfSignManager.EncryptionAlgorithm = SelectPdf.PdfEncryptionAlgorithm.AES
        pdfSignManager.EncryptionKeySize = SelectPdf.PdfEncryptionKeySize.EncryptKey256Bit
        pdfSignManager.CanAssembleDocument = False
        pdfSignManager.CanCopyContent = True
        pdfSignManager.CanEditAnnotations = True
        pdfSignManager.CanEditContent = True
        pdfSignManager.CanFillFields = True
        pdfSignManager.CanPrint = True

        '' Đoạn code tạo chữ ký số vào file PDF
        Dim p12 As String = "D:\TestData\certs\test-signer.p12"
        Dim visibleSignatureRect As New System.Drawing.RectangleF(50, 50, 200, 100)

        ' Create field for visible signature in the first page
        Dim template As SelectPdf.PdfTemplate = pdfSignManager.GetDocument().AddTemplate(pdfSignManager.GetDocument().Pages.Item(0).ClientRectangle())
        template.Add(pdfImgLogo)

        pdfSignManager.Sign(p12, "<P12_PASSWORD>", "Test", "Test", "Test", "Sample Company", 1, renderLogo.PdfPageLastRectangle)

        pdfSignManager.Save("D:\Software\DemoContractSigned.pdf")
        pdfSignManager.Close()

    End Sub
    ''' <summary>
    ''' Adds the logo at (0,0) on the last page, then places a signature element built from the
    ''' first certificate in the .p12 file over the rectangle the logo occupied. The PDF needs at
    ''' least one page and the .p12 at least one certificate, or the indexing throws.
    ''' </summary>
    Private Sub AddPdfSignatureSample()
        Dim pdfDocument As SelectPdf.PdfDocument = New SelectPdf.PdfDocument("D:\Software\DemoContract.pdf")

        Dim pdfPage As SelectPdf.PdfPage = pdfDocument.Pages.Item(pdfDocument.Pages.Count - 1)

        Dim p12 As String = "D:\TestData\certs\test-signer.p12"
        Dim logo As String = "D:\Software\logo_app.png"

        Dim renderLogo As SelectPdf.PdfRenderingResult

        Dim pdfImgLogo As New SelectPdf.PdfImageElement(0, 0, logo)
        renderLogo = pdfPage.Add(pdfImgLogo)

        '' Đoạn code tạo chữ ký số vào file PDF


        Dim certs As SelectPdf.PdfDigitalCertificatesCollection = SelectPdf.PdfDigitalCertificatesStore.GetCertificates(p12, "<P12_PASSWORD>")
        ' certs(0) picks the first certificate the store returns from the .p12 file.
        Dim cert As SelectPdf.PdfDigitalCertificate = certs(0)
        Dim sig As New SelectPdf.PdfDigitalSignatureElement(renderLogo.PdfPageLastRectangle, cert)

        pdfPage.Add(sig)

        ' save pdf document
        pdfDocument.Save("D:\Software\Sample.pdf")

        ' close pdf document
        pdfDocument.Close()
    End Sub

    ''' <summary>
    ''' Opens the XML signing tool maximized and modal.
    ''' </summary>
    Private Sub mnuKyFileXML_Click(sender As Object, e As EventArgs) Handles mnuKyFileXML.Click
        Dim frm As New Frm_SignXML
        frm.WindowState = FormWindowState.Maximized
        frm.ShowDialog()
        frm = Nothing
    End Sub

    Private Sub mnuOtherSetting_Click(sender As Object, e As EventArgs) Handles mnuOtherSetting.Click
        ' The test is exact equality, so only Ctrl alone opens the log folder; Ctrl+Shift and
        ' other combinations open the settings dialog instead.
        If (Control.ModifierKeys = Keys.Control) Then
            'Mở thư mục log
            Process.Start(Util.GetLogDir())
        Else
            Dim form As New AppSetting
            form.ShowDialog()
            form = Nothing
        End If
    End Sub

    Private Sub mnuDeleteTempDataToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles mnuDeleteTempDataToolStripMenuItem.Click
        'Xóa file data tạm
        Dim folderPath As String = System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        ' Deletes the files directly in DATA beside the executing assembly; subfolders of DATA are
        ' left alone.
        Dim dataFolder As String = System.IO.Path.Combine(folderPath, "DATA")
        If (IO.Directory.Exists(dataFolder)) Then
            Dim folderInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(dataFolder)

            For Each tempFile As IO.FileInfo In folderInfo.GetFiles()
                Try
                    tempFile.Delete()
                Catch ex As Exception

                End Try
            Next
        End If

        'xóa file  trong thư mục temp
        Dim tempFolder As String = System.IO.Path.Combine(folderPath, "temp")
        ' In temp, both the files and every subfolder are removed. Each failed delete, such as a
        ' locked file, is skipped silently, and the success message below is shown regardless.
        If (IO.Directory.Exists(tempFolder)) Then
            Dim folderInfo As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(tempFolder)

            For Each tempFile As IO.FileInfo In folderInfo.GetFiles()
                Try
                    tempFile.Delete()
                Catch ex As Exception

                End Try
            Next
            Dim directorylist() As String = System.IO.Directory.GetDirectories(tempFolder)
            For Each subFolder As String In directorylist
                Try
                    IO.Directory.Delete(subFolder, True)
                Catch ex As Exception
                End Try
            Next
        End If
        Util.ShowMessage(Util.MessageType.Success, "Đã xóa dữ liệu tạm.", "")

    End Sub


End Class
