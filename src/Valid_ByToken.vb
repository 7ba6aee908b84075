Imports System.IO
Imports System.Reflection

''' <summary>
''' Runs one sign-by-token request. Exec takes a request file from the DATA folder and decodes it
''' into semicolon-separated fields. It loads the API credentials, selects the token for the tax
''' code, signs a template invoice and reports OK or ERROR to the endpoint named in the request.
''' </summary>
Public Class Valid_ByToken
    'Dir output
    Public _storeDownloadPath As String
    ''' <summary>
    ''' These fields are filled in by Exec. ReportSignStatus reads _apiUser, _apiKey and _apiPass,
    ''' so those three must be loaded from cfg_api.ini before any status report is sent.
    ''' </summary>
    Dim _baseAPIURL, _updateProcessAction, _apiUser, _apiKey, _apiPass, _processID, _processName As String

    Sub New()
    End Sub
    Sub Exec()
        Dim key As String = ""
        Dim curdir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        Dim datadir = $"{curdir}\DATA"
        DirExistsFolder(datadir)

        ' Only the first match is handled in a call. Directory.GetFiles does not promise an order,
        ' so when several request files are waiting, which one goes first is not fixed; the rest
        ' wait for later calls.
        Dim listFile As String() = Directory.GetFiles(datadir, "valid_bytoken*.log")
        If listFile.Length = 0 Then Exit Sub


        Dim datafile = listFile(0)


        WriteLogs(True, "DownloadInvFile-> LoadDataFile START", datafile, CreateLogFile(LogType.INFO), True)


        ' A .done copy of the request is written, overwriting any earlier one, before the .log is
        ' deleted further down. The request content therefore stays on disk after the run.
        File.Copy(datafile, datafile.Replace(".log", ".done"), True)


        Dim DataStr As String = "", DeCryptDataStr As String = ""
        Try
            DataStr = File.ReadAllText(datafile)
            DeCryptDataStr = DecryptNORSAVAN(DataStr, key)
        Catch ex As Exception
            ' A read or decrypt failure deletes the request so the same unreadable file is not
            ' picked up again on the next call.
            WriteLogs(False, "LoadDataFile", ex.Message, CreateLogFile(LogType.ERROR), True)
            File.Delete(datafile)
            Exit Sub
        End Try
        ' Expected layout is tag;(unused);taxcode;unit;requestID;baseURL;action. For example,
        ' "VALID_BYTOKEN;x;0101;U1;R9;B;/upd" gives nationalTaxCode 0101, punit U1, requestID R9,
        ' base URL B and action /upd.
        Dim data = DeCryptDataStr.Split(";")

        Try
            If data.Length < 7 Then
                WriteLogs(False, "LoadDataFile", "Missing partition data (only " & data.Length & " / 7 fields", CreateLogFile(LogType.ERROR), True)
                File.Delete(datafile)
                Exit Sub
            End If
            Dim TagName As String = data(0)
            ' The tag is compared after lowercasing, so VALID_BYTOKEN and Valid_ByToken are both
            ' accepted; any other tag discards the file without a report.
            If Not TagName.ToLower = "valid_bytoken" Then
                File.Delete(datafile)
                Exit Sub
            End If
        Catch ex As Exception
            WriteLogs(False, "File.Delete", "Lỗi xóa file: " & datafile, CreateLogFile(LogType.ERROR), True)
            Exit Sub
        End Try

        Dim nationalTaxCode As String = data(2)
        Dim punit As String = data(3)
        Dim requestID As String = data(4)
        _baseAPIURL = data(5)
        _updateProcessAction = data(6)

        ' The process ID is always sent blank and the unit from field 3 travels as the process
        ' name in every status report.
        _processID = ""
        _processName = punit

        '-------------------------------------
        File.Delete(datafile)

        '--CONNECT----GET TOKEN FROM SIGN_TOKEN
        Dim APIConfig = Path.Combine(curdir, "cfg_api.ini")
        ' The request file is already deleted here. A missing or undecodable config therefore ends
        ' the run with only a log line and no status report, unlike the token and signing failures
        ' below.
        If Not File.Exists(APIConfig) Then
            WriteLogs(False, "LoadConf API File", "File not found>" & APIConfig, CreateLogFile(LogType.ERROR), True)
            Exit Sub
        End If

        Dim ini As New MyINI.IniFile
        ini.Load(APIConfig)
        _apiUser = ini.GetKeyValue("api", "user")
        ' Key and password are stored encoded in the ini and passed through DecryptNORSAVAN. An
        ' empty result for any of the three values stops the run before any API call.
        _apiKey = DecryptNORSAVAN(ini.GetKeyValue("api", "key"), "")
        _apiPass = DecryptNORSAVAN(ini.GetKeyValue("api", "pass"), "")
        If String.IsNullOrEmpty(_apiUser) Or String.IsNullOrEmpty(_apiKey) Or String.IsNullOrEmpty(_apiPass) Then
            WriteLogs(False, "LoadConf API File", "Config Decrypt FAIL>" & APIConfig, CreateLogFile(LogType.ERROR), True)
            Exit Sub
        End If

        Dim _signerToken As New SignTokenEx
        If Not _signerToken.SelectTokenForMerchant(nationalTaxCode, "", False, "") Then
            WriteLogs(False, "SelectTokenForMerchant", "Không tìm thấy token cks, mst: " & nationalTaxCode, CreateLogFile(LogType.ERROR), True)
            ReportSignStatus(requestID, _baseAPIURL, _updateProcessAction, _processID, _processName, "ERROR", _signerToken.message)
            Exit Sub
        End If
        WriteLogs(True, "OK", requestID & "0.GET TOKEN DONE", CreateLogFile(LogType.DEBUG), True)


        ' Signing works on a fresh copy of a fixed template placed in a per-day folder. The
        ' GUID-based name suffix keeps copies made on the same day apart.
        Dim dirToSign As String = Path.Combine(curdir, "NORVARIA", Now.ToString("ddMMyyyy"))
        System.IO.Directory.CreateDirectory(dirToSign)
        Dim tempFilePath As String = Path.Combine(curdir, "NORVARIA", "Template", "einvoice_template_tax78.xml")
        Dim FileToSign As String = Path.Combine(dirToSign, nationalTaxCode & "_" & RandomStringByGuid() & ".xml")
        System.IO.File.Copy(tempFilePath, FileToSign, True)

        ' Every "raw" substring in the whole path is removed, folder names included, and ".xml"
        ' becomes "__signed_" plus the ddHHmmss time plus ".xml". For example, 0101_ab.xml becomes
        ' 0101_ab__signed_<ddHHmmss>.xml.
        Dim SignedFile As String = FileToSign.Replace("raw", "").Replace(".xml", "__signed_" & Now.ToString("ddHHmmss") & ".xml")

        ' The signature id is "t", the tax code, "_" and ten random characters, lowercased. For
        ' example, tax code 0101 gives t0101_ followed by ten lowercase characters.
        Dim oid = "t" & nationalTaxCode & "_" & RandomString(10, False).ToLower
        Dim signResult = _signerToken.SignXmlFile_Ex2(FileToSign, SignedFile, Now, "//HDon/DSCKS/NBan", "//HDon/DLHDon", oid)
        If Not signResult Then
            WriteLogs(True, "OK", requestID & "1.SIGN  FAIL: " & _signerToken.message, CreateLogFile(LogType.DEBUG), True)
            ReportSignStatus(requestID, _baseAPIURL, _updateProcessAction, _processID, _processName, "ERROR", "TOKEN_FAIL|" & _signerToken.message)
            Exit Sub
        Else
            ' Only the pass or fail result is reported, never the signed file itself. Success is
            ' sent to the API before the success line is logged.
            ReportSignStatus(requestID, _baseAPIURL, _updateProcessAction, _processID, _processName, "OK", "OK")
            WriteLogs(True, "OK", requestID & "1.SIGN  DONE", CreateLogFile(LogType.DEBUG), True)
        End If
    End Sub


    ''' <summary>
    ''' Builds a new RestClient per call. The basic-auth password is EncryptNORSAVAN of ten random
    ''' characters prefixed to _apiPass, keyed with _apiKey, so it differs on every call. Any
    ''' failure is only logged; the caller gets no result.
    ''' </summary>
    Private Sub ReportSignStatus(requestID As String, baseAPI As String, action As String, processID As String, ' might be blank
                                 processName As String, status As String, ' Processing, OK, ERROR
                                 message As String) ' OK hoặc mô tả message lối
        Dim fRequest As RestSharp.RestRequest = New RestSharp.RestRequest(action, RestSharp.Method.POST)
        ' An anonymous type takes its property names from the variables, so the JSON keys are
        ' processID, processName, status and message.
        fRequest.AddJsonBody(New With {processID, processName, status, message})
        Dim _restClient As RestSharp.RestClient = New RestSharp.RestClient(baseAPI)
        _restClient.Authenticator = New RestSharp.Authenticators.HttpBasicAuthenticator(_apiUser, EncryptNORSAVAN(RandomString(10, True) & _apiPass, _apiKey))
        Dim rsP As RestSharp.IRestResponse = _restClient.Execute(fRequest)
        Dim RsContentP As String = rsP.Content
        ' Execution continues after this log line. Parsing the empty content then throws, and the
        ' catch writes a second error line.
        If String.IsNullOrEmpty(RsContentP) Then
            WriteLogs(False, "ReportSignStatus", requestID & " | API RS NULL", CreateLogFile(LogType.ERROR), True)
        End If
        Dim json As Newtonsoft.Json.Linq.JObject
        Try
            json = Newtonsoft.Json.Linq.JObject.Parse(RsContentP)
            ' A JSON true prints as "True", matching True.ToString(). A false value gets no log
            ' line at all. A missing isSuccess key makes the indexer return Nothing, and the
            ' resulting exception is logged by the catch.
            If json("isSuccess").ToString = True.ToString() Then
                WriteLogs(True, "ReportSignStatus", requestID & " | API OK: " & status, CreateLogFile(LogType.INFO), True)
                Exit Sub
            End If


        Catch ex As Exception
            WriteLogs(False, "ReportSignStatus", requestID & " | " & ex.Message, CreateLogFile(LogType.ERROR), True)
        End Try
    End Sub
End Class
