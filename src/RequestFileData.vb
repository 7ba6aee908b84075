Imports System.IO

''' <summary>
''' Loads one signing request from a file in the DATA folder beside the executing assembly and
''' exposes its fields read-only. The fields are set only inside GetRequestData; until then they
''' stay Nothing.
''' </summary>
Public Class RequestFileData
    Sub New()
        errorMessage = ""
    End Sub
    'data format: KEYID;

    'ITEMS: SignerTaxcode;ObjOID;ObjType;BaseURL;ChangeStatusAction;IsRequireRegistedCert;OtherData;APIUser;APIPass

    Enum RequestFileType
        XmlAll = 0
    End Enum
    ''' <summary>
    ''' File name prefix for XmlAll requests, so GetRequestData looks for xml_all_*.log.
    ''' </summary>
    Const XMLALL As String = "xml_all"


    Dim errorMessage As String
    Private _keyID As String
    Private _signerTaxcode As String
    Private _objOID As String
    Private _objType As String
    Private _baseURL As String
    Private _changeStatusAction As String
    Private _isRequireRegistedCert As Boolean
    Private _otherData As String
    Private _apiUser As String
    Private _apiPass As String
    Private _houseHoldID As String

    Public ReadOnly Property KeyID As String
        Get
            Return _keyID
        End Get
    End Property

    Public ReadOnly Property SignerTaxcode As String
        Get
            Return _signerTaxcode
        End Get
    End Property

    Public ReadOnly Property ObjOID As String
        Get
            Return _objOID
        End Get
    End Property

    Public ReadOnly Property ObjType As String
        Get
            Return _objType
        End Get
    End Property

    Public ReadOnly Property BaseURL As String
        Get
            Return _baseURL
        End Get
    End Property

    Public ReadOnly Property ChangeStatusAction As String
        Get
            Return _changeStatusAction
        End Get
    End Property

    Public ReadOnly Property IsRequireRegistedCert As Boolean
        Get
            Return _isRequireRegistedCert
        End Get
    End Property

    Public ReadOnly Property OtherData As String
        Get
            Return _otherData
        End Get
    End Property

    Public ReadOnly Property APIUser As String
        Get
            Return _apiUser
        End Get
    End Property

    Public ReadOnly Property APIPass As String
        Get
            Return _apiPass
        End Get
    End Property

    Public ReadOnly Property HouseHoldID As String
        Get
            Return _houseHoldID
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when a recent file decodes, has at least eight fields with a non-blank
    ''' base URL, passes JWT validation and yields an API user and password. Fields parsed before a
    ''' later failure keep their new values.
    ''' </summary>
    Public Function GetRequestData(Optional requestType As RequestFileType = RequestFileType.XmlAll) As Boolean
        errorMessage = ""
        Dim SignRequestPath As String = ""
        'DEFINE FILE PREFIX
        '1. setting PREFIX FILENAME (prefix_keyid.log)
        Dim DATAFolder As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), "DATA")
        ' Creates the folder on first run so that GetFiles below does not throw.
        Directory.CreateDirectory(DATAFolder)

        Dim FilePrefix As String = ""
        Select Case requestType
            Case RequestFileType.XmlAll
                FilePrefix = XMLALL
            Case Else
                Return False
        End Select
        'LIST ALL XMLALL* files
        Dim fileLst = Directory.GetFiles(DATAFolder, FilePrefix & "_*.log")
        If fileLst.Length = 0 Then Return False

        'get last
        Dim lastFile As String = ""
        ' Age limit in seconds. A file becomes the candidate only if it is younger than both 200
        ' seconds and the candidate before it; every other file is logged and deleted. Example
        ' with ages 50, 30, 120 in listing order: 50 is taken, 30 replaces it, 120 is deleted, and
        ' the 50-second file stays on disk.
        Dim lastFileSeconds As Long = 200
        Dim nowTime = Now
        For Each strFileName As String In fileLst
            Dim logFileInfo As New System.IO.FileInfo(strFileName)
            Dim fileSeconds = DateDiff(DateInterval.Second, logFileInfo.LastWriteTime, nowTime)
            If fileSeconds < lastFileSeconds Then
                lastFileSeconds = fileSeconds
                lastFile = strFileName
            Else
                Util.WriteLogs(True, "Delete EXPIRE FILE", strFileName, Util.CreateLogFile(Util.LogType.INFO), True)
                Try
                    ' Deletion errors are ignored so that one locked file does not stop the scan.
                    System.IO.File.Delete(strFileName)
                Catch ex As Exception
                End Try
            End If
        Next
        ' Still empty when every file was 200 seconds old or more.
        If lastFile = "" Then Return False

        'read file
        If Not File.Exists(lastFile) Then
            Util.WriteLogs(True, "FILE NOT FOUND", "AFTER FILTER", Util.CreateLogFile(Util.LogType.INFO), True)
            Return False
        End If
        Dim strData As String = File.ReadAllText(lastFile)

        Dim ErrStr As String = ""
        ' The file body is a JWT whose decoded payload is the semicolon-separated field list. The
        ' raw text is kept for validation further down.
        Dim parserDatastr As String = Util.DecodeJWT_Data(strData, ErrStr)
        If parserDatastr Is Nothing Then
            errorMessage = "GET JWT DATA FAIL"
            Util.WriteLogs(False, errorMessage, lastFile, Util.CreateLogFile(Util.LogType.INFO), True)
            Return False
        End If
        'delete inputfile
        File.Copy(lastFile, lastFile.Replace(".log", ".done"), True)
        ' The request is consumed here, before its fields are checked, so a payload that fails a
        ' later check is not picked up again; a .done copy remains.
        File.Delete(lastFile)

        'check data
        Dim parserDataLst() As String = parserDatastr.Split(";"c)
        ' Indexes 1 to 7 are required, and index 0 is never read.
        If parserDataLst.Length < 8 Then
            errorMessage = "INVALID PARSERED DATA LENGTH"
            Util.WriteLogs(False, errorMessage, lastFile, Util.CreateLogFile(Util.LogType.INFO), True)
            Return False
        End If
        _keyID = parserDataLst(1)
        _signerTaxcode = parserDataLst(2)
        _objOID = parserDataLst(3)
        _objType = parserDataLst(4)
        _baseURL = parserDataLst(5)
        _changeStatusAction = parserDataLst(6)
        ' Only the exact text 1 turns the registered-certificate requirement on.
        _isRequireRegistedCert = parserDataLst(7) = "1"
        _houseHoldID = ""
        ' The optional ninth field is trimmed and is empty when absent.
        If parserDataLst.Length > 8 Then _houseHoldID = parserDataLst(8).Trim()
        _otherData = ""
        ' Each field from index 9 on is rejoined with its own trailing semicolon, so fields a and
        ' b become a;b;, and no extra fields give an empty string.
        For i As Integer = 9 To parserDataLst.Length - 1
            _otherData &= parserDataLst(i) & ";"
        Next

        If String.IsNullOrWhiteSpace(_baseURL) Then
            errorMessage = "Data Param item 3 (baseURL) invalid"
            Util.WriteLogs(False, errorMessage, lastFile, Util.CreateLogFile(Util.LogType.INFO), True)
            Return False
        End If
        '-----------------------------------------
        '2. Confirm JWT, INIT APIINFO
        Dim objInvoiceProcess = New InvoiceProcess(_baseURL, Util.CreateSignAppAPIAuthen())
        ' The raw file text, not the decoded payload, is validated, through an InvoiceProcess
        ' built on the parsed base URL and the sign-app credentials.
        If Not objInvoiceProcess.ValidJWT(strData, True, True) Then
            errorMessage = "JWT Invalid>>" & objInvoiceProcess.GetMessage()
            Util.WriteLogs(False, errorMessage, lastFile, Util.CreateLogFile(Util.LogType.INFO), True)
            Return False
        End If
        Dim newToken = objInvoiceProcess.GetReponseJWT()
        ' Read as user then password; fewer than two entries, or either one blank, fails below.
        Dim apiInfo() As String = objInvoiceProcess.GetReponseAPIInfo()

        If apiInfo Is Nothing OrElse apiInfo.Length < 2 Then
            errorMessage = "Get APIINFO FAIL>>" & KeyID
            Util.WriteLogs(False, errorMessage, lastFile, Util.CreateLogFile(Util.LogType.INFO), True)
            Return False
        End If
        If String.IsNullOrWhiteSpace(apiInfo(0)) Or String.IsNullOrWhiteSpace(apiInfo(1)) Then
            errorMessage = "APIINFO EMPTY"
            Util.WriteLogs(False, errorMessage, lastFile, Util.CreateLogFile(Util.LogType.INFO), True)
            Return False
        End If

        _apiUser = apiInfo(0)
        _apiPass = apiInfo(1)

        Return True
    End Function
End Class
