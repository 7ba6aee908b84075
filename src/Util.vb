Imports System.IO
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports RestSharp

''' <summary>
''' Helpers used across the program: logs, messages, the NORSAVAN cipher, string/xml helpers and
''' the status report to the web service.
''' </summary>
Public Module Util
    Private Const DEFAULT_NORSAVAN_KEY As String = "GarlaRen-NORSAVAN"
    ''' <summary>
    ''' Serializes the appends in WriteLogs, so entries written from several threads are not
    ''' interleaved within one file.
    ''' </summary>
    Private ReadOnly _logLock As New Object
    ''' <summary>
    ''' A single shared instance is used because Random must not be used from several threads at
    ''' once. RandomString locks on this object.
    ''' </summary>
    Private ReadOnly _rnd As New Random()

    ''' <summary>
    ''' CreateLogFile lower-cases these names to build the file prefix. For example, ERROR gives
    ''' error_ and RESPONSE gives response_.
    ''' </summary>
    Public Enum LogType
        INFO
        [ERROR]
        DEBUG
        RESPONSE
    End Enum

    Public Enum MessageType
        Warning
        [Error]
        Success
    End Enum

#Region "Logs and messages"
    ''' <summary>
    ''' CreateDirectory does nothing when the folder already exists, so every call can create it and
    ''' callers can write into it without checking first.
    ''' </summary>
    Public Function GetLogDir() As String
        Dim dir As String = Path.Combine(Application.StartupPath, "log")
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>The log file of a type for today, e.g. log\error_20240131.log.</summary>
    Public Function CreateLogFile(type As LogType) As String
        ' The current date in yyyyMMdd form is part of the name, so each type starts a new file
        ' every day.
        Return Path.Combine(GetLogDir(), type.ToString().ToLower() & "_" & Now.ToString("yyyyMMdd") & ".log")
    End Function

    ''' <summary>Appends one entry; showDebug also writes it to the debug output.</summary>
    Public Sub WriteLogs(isSuccess As Boolean, title As String, content As String, logFile As String, Optional showDebug As Boolean = False)
        Dim line As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & IIf(isSuccess, " [OK] ", " [FAIL] ") & title & ": " & content
        ' Any failure to write, such as a locked file, is swallowed so that logging cannot stop
        ' the caller. The debug line below is still written.
        Try
            SyncLock _logLock
                ' UTF8Encoding(False) writes no byte-order mark when the file is first created.
                File.AppendAllText(logFile, line & vbCrLf, New UTF8Encoding(False))
            End SyncLock
        Catch ex As Exception
        End Try
        If showDebug Then Debug.WriteLine(line)
    End Sub

    Public Sub ShowMessage(type As MessageType, message As String, title As String)
        ' Information is the default icon, so Success is shown with it.
        Dim icon As MessageBoxIcon = MessageBoxIcon.Information
        If type = MessageType.Warning Then icon = MessageBoxIcon.Warning
        If type = MessageType.Error Then icon = MessageBoxIcon.Error
        ' An empty title falls back to the enum name, for example "Warning" or "Error".
        If String.IsNullOrEmpty(title) Then title = type.ToString()
        MessageBox.Show(message, title, MessageBoxButtons.OK, icon)
    End Sub

    ''' <summary>The message of the exception and of its inner exceptions.</summary>
    Public Function GetExMsg(ex As Exception) As String
        ' Walks the InnerException chain outward to inward. An outer "A" wrapping "B" gives "A |
        ' B", and Nothing gives "".
        Dim msg As String = ""
        While ex IsNot Nothing
            msg &= IIf(msg = "", "", " | ") & ex.Message
            ex = ex.InnerException
        End While
        Return msg
    End Function
#End Region

#Region "Status report"
    Private Const REPORT_USER As String = "sign_app"
    Private Const REPORT_PASSWORD As String = "<REPORT_PASSWORD>"
    Private Const REPORT_SIGNATURE As String = "<REPORT_SIGNATURE>"

    ''' <summary>The sign app's own Basic authenticator: the password encrypts 10 random characters plus the signature.</summary>
    Public Function CreateSignAppAPIAuthen() As Authenticators.HttpBasicAuthenticator
        ' Each call builds a different password. Ten random upper-case letters or digits are put
        ' in front of the signature, and EncryptNORSAVAN adds a fresh random IV.
        Return New Authenticators.HttpBasicAuthenticator(REPORT_USER, EncryptNORSAVAN(RandomString(10, True) & REPORT_SIGNATURE, REPORT_PASSWORD))
    End Function

    ''' <summary>
    ''' Posts {processName, status, message, data} as JSON to baseAPI/action. Failures are only logged.
    ''' </summary>
    Public Sub ReportSignStatus(requestID As String, baseAPI As String, action As String, processName As String, status As String, message As String, data As String)
        Try
            ' The action is a resource path resolved against the baseAPI given to the RestClient.
            Dim rb As New RestRequest(action, Method.POST)
            rb.AddJsonBody(New With {.processName = processName, .status = status, .message = message, .data = data})
            Dim client As New RestClient(baseAPI) With {.Authenticator = CreateSignAppAPIAuthen()}
            ' Only the response body is used. The HTTP status code is not read.
            Dim apiResponse = client.Execute(rb).Content
            ' After this entry, the parse below throws on the empty body, so the catch writes a
            ' second entry.
            If String.IsNullOrEmpty(apiResponse) Then
                WriteLogs(False, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | API RS NULL", CreateLogFile(LogType.ERROR), True)
            End If
            Dim jo As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.Linq.JObject.Parse(apiResponse)
            ' JValue.ToString gives "True" for a JSON true, and the string "True" also matches.
            ' Any other value writes no entry, and a missing isSuccess throws into the catch.
            If jo("isSuccess").ToString = True.ToString Then
                WriteLogs(True, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | API OK: " & status, CreateLogFile(LogType.INFO), True)
            End If
        Catch ex As Exception
            ' Network, parse and missing-field errors all end here, so the caller only sees them
            ' as a log entry.
            WriteLogs(False, "ReportSignStatus", baseAPI & "/" & action & " -> " & requestID & " | " & ex.Message, CreateLogFile(LogType.ERROR), True)
        End Try
    End Sub
#End Region

#Region "NORSAVAN cipher"
    ''' <summary>
    ''' Derives two separate 32-byte keys from one text: SHA-256 of the key for AES-256, and SHA-256
    ''' of "mac|" plus the key for the HMAC. A Nothing or empty key uses the default.
    ''' </summary>
    Private Sub NorsavanKeys(key As String, ByRef aesKey As Byte(), ByRef macKey As Byte())
        Dim keyText As String = If(String.IsNullOrEmpty(key), DEFAULT_NORSAVAN_KEY, key)
        Using sha As SHA256 = SHA256.Create()
            aesKey = sha.ComputeHash(Encoding.UTF8.GetBytes(keyText))
            macKey = sha.ComputeHash(Encoding.UTF8.GetBytes("mac|" & keyText))
        End Using
    End Sub

    ''' <summary>
    ''' count limits the HMAC to the first count bytes, so the same buffer can later hold the tag
    ''' after them. The 32-byte HMAC-SHA256 is cut to its first 16 bytes.
    ''' </summary>
    Private Function NorsavanMac(macKey As Byte(), data As Byte(), count As Integer) As Byte()
        Using hmac As New HMACSHA256(macKey)
            Dim full As Byte() = hmac.ComputeHash(data, 0, count)
            Dim mac(15) As Byte
            Buffer.BlockCopy(full, 0, mac, 0, 16)
            Return mac
        End Using
    End Function

    ''' <summary>AES-256-CBC with a random IV and a 16-byte HMAC-SHA256 tag: Base64(iv||ct||mac).</summary>
    Public Function EncryptNORSAVAN(plain As String, key As String) As String
        Dim aesKey As Byte() = Nothing, macKey As Byte() = Nothing
        NorsavanKeys(key, aesKey, macKey)
        Using aes As Aes = Aes.Create()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            aes.Key = aesKey
            ' A new random 16-byte IV is made on every call, so the same text and key give
            ' different output each time.
            aes.GenerateIV()
            Dim ct As Byte()
            Using enc = aes.CreateEncryptor()
                ' Nothing is encrypted as empty text. PKCS7 still produces one full 16-byte block
                ' for it.
                Dim p As Byte() = Encoding.UTF8.GetBytes(If(plain, ""))
                ct = enc.TransformFinalBlock(p, 0, p.Length)
            End Using
            ' A VB array bound is the last index, so the length is 16 + ct.Length + 16. A 20-byte
            ' text pads to 32 bytes, giving 64: IV 0–15, ciphertext 16–47, tag 48–63.
            Dim buf(16 + ct.Length + 15) As Byte
            Buffer.BlockCopy(aes.IV, 0, buf, 0, 16)
            Buffer.BlockCopy(ct, 0, buf, 16, ct.Length)
            ' The tag covers both the IV and the ciphertext. DecryptNORSAVAN recomputes it over
            ' the same leading bytes before it decrypts anything.
            Buffer.BlockCopy(NorsavanMac(macKey, buf, 16 + ct.Length), 0, buf, 16 + ct.Length, 16)
            Return Convert.ToBase64String(buf)
        End Using
    End Function

    ''' <summary>An empty value (a missing setting) gives ""; text made with another key throws.</summary>
    Public Function DecryptNORSAVAN(cipherText As String, Optional key As String = "") As String
        ' Whitespace-only text also returns "".
        If String.IsNullOrWhiteSpace(cipherText) Then Return ""
        ' Text that is not valid Base64 throws FormatException here, not CryptographicException.
        Dim buf As Byte() = Convert.FromBase64String(If(cipherText, "").Trim())
        ' 48 is the smallest layout EncryptNORSAVAN produces: a 16-byte IV, one 16-byte block and
        ' a 16-byte tag.
        If buf.Length < 48 Then Throw New CryptographicException("NORSAVAN: wrong key or damaged data")
        Dim aesKey As Byte() = Nothing, macKey As Byte() = Nothing
        NorsavanKeys(key, aesKey, macKey)
        ' n is both the offset where the tag starts and the number of bytes the tag covers.
        Dim n As Integer = buf.Length - 16
        Dim mac As Byte() = NorsavanMac(macKey, buf, n)
        ' The bytes are compared by ORing the XOR of all 16 pairs instead of stopping at the first
        ' mismatch, so the loop always runs 16 times.
        Dim diff As Integer = 0
        For i As Integer = 0 To 15
            diff = diff Or (mac(i) Xor buf(n + i))
        Next
        ' Decryption is only tried after the tag matches, so a wrong key is reported here rather
        ' than as a padding error.
        If diff <> 0 Then Throw New CryptographicException("NORSAVAN: wrong key or damaged data")
        Using aes As Aes = Aes.Create()
            aes.Mode = CipherMode.CBC
            aes.Padding = PaddingMode.PKCS7
            aes.Key = aesKey
            Dim iv(15) As Byte
            Buffer.BlockCopy(buf, 0, iv, 0, 16)
            aes.IV = iv
            Using dec = aes.CreateDecryptor()
                ' The ciphertext is the n - 16 bytes that start at offset 16, between the IV and
                ' the tag.
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(buf, 16, n - 16))
            End Using
        End Using
    End Function
#End Region

#Region "Strings"
    Public Function EncodeBase64(text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(If(text, "")))
    End Function

    Public Function DecodeBase64(base64 As String) As String
        ' Nothing decodes to "". Invalid Base64 throws FormatException.
        Return Encoding.UTF8.GetString(Convert.FromBase64String(If(base64, "")))
    End Function

    ''' <summary>Random letters and digits; upperCase False gives mixed case.</summary>
    Public Function RandomString(size As Integer, upperCase As Boolean) As String
        ' There are 62 characters. When upperCase is True, both cases of a letter map to the same
        ' result, so each letter has a 2/62 chance and each digit 1/62.
        Const chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789"
        Dim sb As New StringBuilder()
        SyncLock _rnd
            For i As Integer = 1 To size
                sb.Append(chars(_rnd.Next(chars.Length)))
            Next
        End SyncLock
        Return If(upperCase, sb.ToString().ToUpper(), sb.ToString())
    End Function

    Public Function RandomStringByGuid() As String
        ' The "N" format gives 32 hex digits with no hyphens.
        Return Guid.NewGuid().ToString("N")
    End Function

    ''' <summary>Replaces the first span startMark..endMark (both included) with replacement.</summary>
    Public Function RemoveSubString(source As String, startMark As String, endMark As String, replacement As String) As String
        If String.IsNullOrEmpty(source) Then Return source
        ' For example, "a[x]b[y]" with "[", "]" and "-" gives i = 1 and j = 3, so the result is
        ' "a-b[y]".
        Dim i As Integer = source.IndexOf(startMark)
        If i < 0 Then Return source
        ' The end mark is searched only after the start mark. If either mark is missing, the
        ' source is returned unchanged.
        Dim j As Integer = source.IndexOf(endMark, i + startMark.Length)
        If j < 0 Then Return source
        Return source.Substring(0, i) & replacement & source.Substring(j + endMark.Length)
    End Function

    ''' <summary>yyyy/MM/dd to dd/MM/yyyy.</summary>
    Public Function ymdTodmy(ymd As String) As String
        ' Both '/' and '-' split the text, so "a-b-c" gives "c/b/a". Fewer than three parts
        ' returns the input as it is, and any parts after the third are dropped.
        Dim p As String() = If(ymd, "").Split("/"c, "-"c)
        If p.Length < 3 Then Return ymd
        Return p(2) & "/" & p(1) & "/" & p(0)
    End Function

    ''' <summary>Keeps letters, digits, '-' and '_' so the text can be a file name.</summary>
    Public Function CreateSafeStr(s As String) As String
        ' \w also matches Unicode letters and digits and the underscore, so accented letters are
        ' kept.
        Return Regex.Replace(If(s, ""), "[^\w\-]", "")
    End Function

    Public Function AddZero(value As String, length As Integer, padLeft As Boolean) As String
        value = If(value, "").Trim()
        ' Padding only lengthens the value. "42" with length 5 and padLeft gives "00042", and a
        ' value longer than length is returned unchanged.
        Return If(padLeft, value.PadLeft(length, "0"c), value.PadRight(length, "0"c))
    End Function

    ''' <summary>Lower-case a-z0-9 words joined by separator, cut to maxLength (0 = no limit).</summary>
    Public Function CreateSlug(text As String, separator As String, Optional maxLength As Integer = 0) As String
        Dim s As String = TiengVietKhongDau(If(text, "")).ToLower()
        ' Each run of other characters becomes a single separator. "hello, world!" becomes
        ' "hello-world-" before the trim.
        s = Regex.Replace(s, "[^a-z0-9]+", separator)
        ' Trim takes a character array, so every character of a multi-character separator is
        ' stripped from the ends, not the separator as a whole.
        s = s.Trim(separator.ToCharArray())
        ' The cut can end on separator characters, so the result is trimmed again and may be
        ' shorter than maxLength.
        If maxLength > 0 AndAlso s.Length > maxLength Then s = s.Substring(0, maxLength).Trim(separator.ToCharArray())
        Return s
    End Function

    Public Function CreateSlug(parts As Object(), separator As String) As String
        ' Each part is slugged on its own, then the parts are joined. A part that slugs to ""
        ' still adds a separator. The invariant culture keeps number formatting independent of the
        ' machine's locale.
        Return String.Join(separator, parts.Select(Function(p) CreateSlug(Convert.ToString(p, Globalization.CultureInfo.InvariantCulture), separator)))
    End Function

    ''' <summary>10 digits, or 10 digits + "-" + 3 digits.</summary>
    Public Function IsValidTaxNumber(taxCode As String) As Boolean
        ' "0123456789-001" matches, while "0123456789-01" and "012345678" do not.
        Return Regex.IsMatch(If(taxCode, "").Trim(), "^\d{10}(-\d{3})?$")
    End Function

    ''' <summary>Replaces control and zero-width characters.</summary>
    Public Function RemoveHiddenChar(s As String, replacement As String) As String
        ' \p{C} covers control, format (zero-width), private-use and surrogate characters.
        ' Surrogate halves are matched one at a time, so emoji are replaced as well.
        Return Regex.Replace(If(s, ""), "[\p{C}]", replacement)
    End Function

    Public Function IsValidEmailAddress(email As String) As Boolean
        Return Regex.IsMatch(If(email, "").Trim(), "^[^@\s;,]+@[^@\s;,]+\.[^@\s;,]+$")
    End Function

    ''' <summary>Trims and keeps the first address of a list separated by ';' or ','.</summary>
    Public Function StandardizedEmail(email As String) As String
        ' Split always returns at least one element, so index 0 exists even for "".
        Return If(email, "").Split(";"c, ","c)(0).Trim()
    End Function
#End Region

#Region "XML"
    ''' <summary>XML-escaped, trimmed text of a value (Nothing/DBNull give "").</summary>
    Public Function xmlInner_Ex(value As Object) As String
        Return xmlInner_ex22(value, False)
    End Function

    Public Function xmlInner_ex22(value As Object, alwayAddCdata As Boolean) As String
        Dim input As String = Funtion.retString(value)
        If String.IsNullOrEmpty(input) Then Return String.Empty
        ' The text is trimmed first, then SecurityElement.Escape replaces <, >, ", ' and & with
        ' entities.
        Return SecurityElement.Escape(input.Trim())
    End Function

    Public Function createXMLNode(ByVal tagNode As String, ByVal value As Object,
                                  Optional newLine As Boolean = True,
                                  Optional indent As Integer = 0,
                                  Optional alwayAddCData As Boolean = False) As String
        ' The tag name is trimmed but not escaped.
        tagNode = tagNode.Trim()
        ' For example, ("Ten", "A&B", True, 2) gives "  <Ten>A&amp;B</Ten>" followed by CRLF. With
        ' newLine False, a single space follows instead.
        Return IIf(indent > 0, Space(indent), "") & "<" & tagNode & ">" & xmlInner_ex22(value, alwayAddCData) & "</" & tagNode & ">" &
               IIf(newLine, vbCrLf, " ")
    End Function

    Public Function createXMLNode(doc As XmlDocument, tagNode As String, value As Object) As XmlNode
        Dim node As XmlElement = doc.CreateElement(tagNode)
        ' The XmlElement escapes InnerText when it is written out, so no manual escaping is done
        ' here, unlike the string overload.
        node.InnerText = Funtion.retString(value)
        Return node
    End Function

    ''' <summary>
    ''' The "data" claim of the JWT payload (a ';'-separated string), or Nothing with errStr set.
    ''' </summary>
    Public Function DecodeJWT_Data(jwt As String, ByRef errStr As String) As String
        Try
            Dim parts As String() = If(jwt, "").Trim().Split("."c)
            If parts.Length < 2 Then
                errStr = "INVALID JWT"
                Return Nothing
            End If
            ' Converts Base64url to Base64 by mapping '-' and '_' back, then restores the padding.
            ' A length of 22 gets (4 - 22 Mod 4) Mod 4 = 2 '=' characters, and a length of 24 gets
            ' none.
            Dim b64 As String = parts(1).Replace("-"c, "+"c).Replace("_"c, "/"c)
            b64 = b64.PadRight(b64.Length + (4 - b64.Length Mod 4) Mod 4, "="c)
            ' DecodeBase64 reads the bytes as UTF-8 before the JSON is parsed.
            Dim payload = Newtonsoft.Json.Linq.JObject.Parse(DecodeBase64(b64))
            If payload("data") Is Nothing Then
                errStr = "NO DATA CLAIM"
                Return Nothing
            End If
            ' A string claim is returned as raw text without quotes. An object or array claim is
            ' returned as its JSON text.
            Return payload("data").ToString()
        Catch ex As Exception
            ' Bad Base64 or bad JSON ends here, returning Nothing with the exception message in
            ' errStr.
            errStr = ex.Message
            Return Nothing
        End Try
    End Function
#End Region
End Module
