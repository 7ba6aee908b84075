' Keeps process-wide state in public module fields that forms read and write, such as the
' connection strings, the merchant settings and the serial of the certificate picked in the token
' dialog, and offers shared helpers. The value helpers build on retString, which turns Nothing and
' DBNull into "", so the number and boolean conversions never see a null. The SQL helpers wrap
' DBHelpEx with a 36000-second timeout. The file helpers create their target folders before
' writing. DownloadAll and SendMail_System log failures and return False, while Download throws.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports Ionic.Zip

''' <summary>
''' Shared state of the program (connection strings, selected token, version) and the common
''' value, SQL, file and mail helpers.
''' </summary>
Public Module Funtion
    Public StartupPath As String = ""
    Public signatureVersion As String = ""
    ''' <summary>
    ''' Frm_SignXML clears this to "" before showing the token picker and reads it afterwards, so an
    ''' empty value after the picker closes means no certificate was chosen.
    ''' </summary>
    Public selectedTokenSerialNumber As String = ""
    Public strCn_NORVARIA As String = ""
    Public strCn_PVAT As String = ""
    Public Norvaria_XsltFile As String = ""
    Public Norvaria_MerchantName As String = ""
    Public Norvaria_IsSigned As Boolean = False
    Public Norvaria_TaxNumber As String = ""
    Public Norvaria_UploadAddress As String = ""
    Public Norvaria_UserUpload As String = ""
    Public Norvaria_PassUpload As String = ""
    ''' <summary>
    ''' PdfSigner holds this True from when its form is shown until the contract has been signed or
    ''' has failed.
    ''' </summary>
    Public OKpdf As Boolean = False
    Public HasSignTemp As Boolean = False
    ''' <summary>
    ''' Created with an empty token list, so code reading tokenList finds a list rather than Nothing
    ''' before any merchant is loaded.
    ''' </summary>
    Public merchantRegisToken As New RegisTokenByMerchant With {.tokenList = New List(Of String)}

#Region "Values"
    Function retString(ByVal ValStr As Object) As String
        If ValStr Is Nothing OrElse IsDBNull(ValStr) Then Return ""
        Return ValStr.ToString
    End Function

    ''' <summary>True for True, "true" and non-zero numbers; False for anything else.</summary>
    Function retBoolean(ByVal val As Object) As Boolean
        Dim s As String = retString(val).Trim()
        Dim b As Boolean
        ' Boolean.TryParse ignores case, so "TRUE" and "false" parse here. Anything else goes to
        ' the number test: "1" gives True, while "0", "" and "abc" give False.
        If Boolean.TryParse(s, b) Then Return b
        Return retNumeric(s) <> 0
    End Function

    ''' <summary>The value as a number; 0 for Nothing, DBNull and text that is not a number.</summary>
    Function retNumeric(ByVal val As Object) As Double
        Dim s As String = retString(val).Trim()
        ' IsNumeric and CDbl read the text with the current culture, so the result for "1,5"
        ' depends on the machine. Use retNumericOfString when the separators are fixed.
        If s = "" OrElse Not IsNumeric(s) Then Return 0
        Return CDbl(s)
    End Function

    ''' <summary>The number as plain invariant text, e.g. 1234.5.</summary>
    Function retNumericToString(ByVal val As Object) As String
        ' Gives fixed-point text with at most ten decimals and no grouping. For example, 3 gives
        ' "3" and 0.1234567890123 is rounded to "0.123456789".
        Return retNumeric(val).ToString("0.##########", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Parses numeric text after dropping groupSep and reading decimalSep as the decimal point.</summary>
    Function retNumericOfString(ByVal val As Object, groupSep As String, decimalSep As String) As Double
        Dim s As String = retString(val).Trim()
        ' Group separators are removed before the decimal separator is replaced. With groupSep "."
        ' and decimalSep ",", the text "1.234,5" becomes "1234,5", then "1234.5", which parses to
        ' 1234.5.
        If groupSep <> "" Then s = s.Replace(groupSep, "")
        If decimalSep <> "" Then s = s.Replace(decimalSep, ".")
        Dim d As Double
        If Double.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, d) Then Return d
        ' When the rewritten text still fails to parse, the untouched original value goes through
        ' the culture-dependent retNumeric, which gives 0 for text that is not a number.
        Return retNumeric(val)
    End Function

    ''' <summary>Doubles the single quotes of a value put inside a SQL literal.</summary>
    Function SafeSqlStr(ByVal val As String, Optional ByVal trimValue As Boolean = True) As String
        val = retString(val)
        If trimValue Then val = val.Trim()
        ' O'Brien becomes O''Brien, which reads back as a single quote inside a '...' literal.
        Return val.Replace("'", "''")
    End Function
#End Region

#Region "SQL"
    ''' <summary>Ad-hoc SQL through DBHelpEx. Errors are thrown to the caller.</summary>
    Public Class ConnectSQL_SR
        Public Shared Function getData(ByVal sql As String, ByVal connStr As String, ByVal pooling As Boolean) As DataTable
            Return getDataDs(sql, connStr, pooling).Tables(0)
        End Function

        Public Shared Function getDataDs(ByVal sql As String, ByVal connStr As String, ByVal pooling As Boolean) As DataSet
            Return New DBHelpEx(connStr, 36000, pooling).SelectQuery(sql)
        End Function

        ''' <summary>As getDataDs; the first table is named tableName.</summary>
        Public Shared Function getDataDs(ByVal sql As String, ByVal tableName As String, ByVal connStr As String) As DataSet
            Dim ds = getDataDs(sql, connStr, True)
            ' The count check returns a DataSet without tables as it is instead of failing on the
            ' rename. This overload always uses pooling.
            If ds.Tables.Count > 0 Then ds.Tables(0).TableName = tableName
            Return ds
        End Function

        Public Shared Sub setData(ByVal sql As String, ByVal connStr As String, ByVal pooling As Boolean, ByRef count As Integer)
            ' Using disposes the command and the connection even when the command throws. The
            ' connection string is taken from DBHelpEx rather than from connStr directly.
            Using conn As New SqlConnection(New DBHelpEx(connStr, 36000, pooling).GetConnecString()), cmd As New SqlCommand(sql, conn)
                conn.Open()
                cmd.CommandTimeout = 36000
                ' count is ByRef and receives the number of rows affected. It is left unchanged if
                ' the command throws.
                count = cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Non-query binding up to three named parameters (a name of "" is skipped).</summary>
        Public Shared Sub setDataEx(ByVal sql As String, s2 As String, s3 As String, s4 As String, hasParam As Boolean, pooling As Boolean,
                                    p1Name As String, p1Value As Object, p2Name As String, p2Value As Object, p3Name As String, p3Value As Object,
                                    ByVal connStr As String)
            Dim names = {p1Name, p2Name, p3Name}, values = {p1Value, p2Value, p3Value}
            Dim params As New List(Of SqlParameter)
            For i As Integer = 0 To 2
                ' A Nothing value is sent as DBNull.Value, because SqlClient does not send a
                ' parameter whose Value is Nothing. If p2Name is "", only p1 and p3 are bound.
                If Not String.IsNullOrEmpty(names(i)) Then params.Add(New SqlParameter(names(i), If(values(i), DBNull.Value)))
            Next
            Call New DBHelpEx(connStr).ExeQuery(sql, params)
        End Sub

        ''' <summary>Non-query of the given command type; dbName (if set) switches the database, timeout 0 keeps the default.</summary>
        Public Shared Sub ExeQuery(ByVal connStr As String, ByVal sql As String, ByVal params As List(Of SqlParameter), ByVal cmdType As CommandType, ByVal dbName As String, ByVal timeout As Integer)
            ' A timeout of 0 or below becomes 36000 seconds, the same timeout the other helpers
            ' use.
            Dim db As New DBHelpEx(connStr, If(timeout > 0, timeout, 36000))
            db.ChangeConnectDB(dbName)
            db.ExeQuery(sql, params, cmdType)
        End Sub
    End Class

    ''' <summary>Connection string of the T-VAN configuration database (Cfg_ConnTVANInfo), which lives beside the invoices.</summary>
    Function GetWinTVANDBConnStr() As String
        Return strCn_NORVARIA
    End Function
#End Region

#Region "Files"
    Sub DirExistsFolder(ByVal path As String)
        ' CreateDirectory also creates missing parent folders, so one call prepares a nested path
        ' such as NORVARIA\Temp.
        If Not Directory.Exists(path) Then Directory.CreateDirectory(path)
    End Sub

    ''' <summary>Unzips next to the zip file, overwriting.</summary>
    Public Sub ExtractZipFile(InputFileZipFullName As String, Optional ByVal password As String = "")
        ' Entries are extracted into the zip's own folder, and ExtractAll keeps their inner folder
        ' paths below it.
        Dim fileDir As String = Path.GetDirectoryName(InputFileZipFullName)
        Using zip As ZipFile = New ZipFile(InputFileZipFullName)
            If password <> "" Then zip.Password = password
            zip.ExtractAll(fileDir, ExtractExistingFileAction.OverwriteSilently)
        End Using
    End Sub

    ''' <summary>Zips one file (without its folder path) into zipFile.</summary>
    Public Sub CompressFile(sourceFile As String, zipFile As String, Optional ByVal password As String = "")
        Using zip As New ZipFile()
            If password <> "" Then zip.Password = password
            ' The empty folder name puts the file at the archive root, so C:\out\a.xml is stored
            ' as a.xml.
            zip.AddFile(sourceFile, "")
            zip.Save(zipFile)
        End Using
    End Sub

    ''' <summary>Downloads remoteFolderUrl/fileName into localFolder; throws on failure.</summary>
    Public Sub Download(localFolder As String, fileName As String, remoteFolderUrl As String, user As String, pass As String)
        DirExistsFolder(localFolder)
        Using wc As New WebClient()
            wc.Credentials = New NetworkCredential(user, pass)
            ' TrimEnd plus "/" joins a folder URL given with or without a trailing slash to
            ' exactly one slash before the file name. The local copy keeps the remote file name.
            wc.DownloadFile(remoteFolderUrl.TrimEnd("/"c) & "/" & fileName, Path.Combine(localFolder, fileName))
        End Using
    End Sub

    ''' <summary>Downloads every file of an FTP folder into localFolder; False on any failure.</summary>
    Public Function DownloadAll(user As String, pass As String, remoteFolderUrl As String, localFolder As String) As Boolean
        Try
            Dim req = DirectCast(WebRequest.Create(remoteFolderUrl.TrimEnd("/"c) & "/"), FtpWebRequest)
            req.Credentials = New NetworkCredential(user, pass)
            ' ListDirectory returns names one per line. Blank lines are skipped, and GetFileName
            ' drops any path prefix a server adds.
            req.Method = WebRequestMethods.Ftp.ListDirectory
            Dim names As New List(Of String)
            Using resp = req.GetResponse(), sr As New StreamReader(resp.GetResponseStream())
                While Not sr.EndOfStream
                    Dim n = sr.ReadLine().Trim()
                    If n <> "" Then names.Add(Path.GetFileName(n))
                End While
            End Using
            ' The listing is read in full and its response closed before any file is fetched. A
            ' failed download ends the loop and returns False, and files already saved stay on
            ' disk.
            For Each n In names
                Download(localFolder, n, remoteFolderUrl, user, pass)
            Next
            ' An empty folder returns False even though no error occurred.
            Return names.Count > 0
        Catch ex As Exception
            Util.WriteLogs(False, "DownloadAll", remoteFolderUrl & " | " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            Return False
        End Try
    End Function

    ''' <summary>Leaves a marker file app_tag_code.tmp in NORVARIA\Temp for the clean-up process.</summary>
    Public Sub CreateFileTemp_ClearProcess(app As String, b1 As Boolean, tag As String, b2 As Boolean, b3 As Boolean, b4 As Boolean, b5 As Boolean, code As String)
        Dim dir As String = Path.Combine(Application.StartupPath, "NORVARIA", "Temp")
        DirExistsFolder(dir)
        ' The file name joins app, tag and code with underscores, so app "Sign", tag "INV" and
        ' code "7" give Sign_INV_7.tmp. The file holds the time it was written, and a repeat call
        ' overwrites it.
        File.WriteAllText(Path.Combine(dir, app & "_" & tag & "_" & code & ".tmp"), Now.ToString("yyyy-MM-dd HH:mm:ss"))
    End Sub
#End Region

#Region "Mail"
    ''' <summary>Sends one mail through the merchant's SMTP server; False (logged) on failure.</summary>
    Public Function SendMail_System(toEmail As String, toName As String, fromName As String, subject As String, body As String,
                                    smtpUser As String, smtpPass As String, isSSL As String, port As String, smtpServer As String,
                                    isHtml As Boolean, folder As String, attachments As String(), oid As String,
                                    senderEmail As String, cc As String, bcc As String, connStr As String) As Boolean
        Try
            Using msg As New Mail.MailMessage()
                ' A blank senderEmail falls back to smtpUser as the From address, with fromName as
                ' the display name.
                msg.From = New Mail.MailAddress(If(String.IsNullOrWhiteSpace(senderEmail), smtpUser, senderEmail), fromName)
                msg.To.Add(New Mail.MailAddress(toEmail, toName))
                ' MailAddressCollection.Add accepts a comma-separated list, so semicolons are
                ' changed to commas to allow either separator.
                If Not String.IsNullOrWhiteSpace(cc) Then msg.CC.Add(cc.Replace(";", ","))
                If Not String.IsNullOrWhiteSpace(bcc) Then msg.Bcc.Add(bcc.Replace(";", ","))
                msg.Subject = subject
                msg.Body = body
                msg.IsBodyHtml = isHtml
                If attachments IsNot Nothing Then
                    For Each f In attachments
                        ' Paths that do not exist are skipped without error, and the mail still
                        ' goes out with the other attachments.
                        If File.Exists(f) Then msg.Attachments.Add(New Mail.Attachment(f))
                    Next
                End If
                ' A port that is blank, not a number or not above 0 gives 25, while "587" gives
                ' 587.
                Using smtp As New Mail.SmtpClient(smtpServer, If(retNumeric(port) > 0, CInt(retNumeric(port)), 25))
                    ' retBoolean makes "true" or "1" turn SSL on, and blank or "0" leave it off.
                    smtp.EnableSsl = retBoolean(isSSL)
                    smtp.Credentials = New NetworkCredential(smtpUser, smtpPass)
                    smtp.Send(msg)
                End Using
            End Using
            Return True
        Catch ex As Exception
            ' Any failure, from a malformed address to the send itself, ends here. It is logged
            ' with oid and the recipient and reported as False.
            Util.WriteLogs(False, "SendMail_System", oid & " | " & toEmail & " | " & Util.GetExMsg(ex), Util.CreateLogFile(Util.LogType.ERROR), False)
            Return False
        End Try
    End Function
#End Region
End Module
