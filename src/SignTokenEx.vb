Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' The signing certificate (the USB token's certificate in the CurrentUser\My store) and the XML
''' signatures made and checked with it. One instance keeps the chosen certificate between calls.
''' </summary>
Public Class SignTokenEx

    ''' <summary>
    ''' VerifyXMLSignFile_NewXml returns this. cert, signTaxNumber, signCompanyName and data are
    ''' filled only once a certificate has been found in the signature.
    ''' </summary>
    Public Class MySignInfo
        ''' <summary>
        ''' NOSIGN means no Signature node was found, INVALIDSIGN means the signature carries no
        ''' certificate, and INVALIDCONTENT means the check failed or threw.
        ''' </summary>
        Public Enum ErrType
            NOSIGN
            INVALIDSIGN
            INVALIDCONTENT
        End Enum
        Public isValidSign As Boolean = False
        ' A failed check that sets no reason counts as changed content, not as a missing signature.
        Public signErr As ErrType = ErrType.INVALIDCONTENT
        Public message As String = ""
        Public signTaxNumber As String = ""
        Public signCompanyName As String = ""
        Public cert As X509Certificate2 = Nothing
        Public data As String = ""
    End Class

    Public Enum SignParty
        SELLER
        BUYER
    End Enum

    ''' <summary>
    ''' This text is used both as message and as the text of the CryptographicException thrown when
    ''' no certificate is selected.
    ''' </summary>
    Private Const KEY_NOT_LOADED As String = "Signing key is not loaded."
    ''' <summary>
    ''' SignNode uses these two URIs when sha256 is set; otherwise it uses SHA-1 from the SignedXml
    ''' constants.
    ''' </summary>
    Private Const RSA_SHA256 As String = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"
    Private Const DIGEST_SHA256 As String = "http://www.w3.org/2001/04/xmlenc#sha256"

    ''' <summary>
    ''' Only UseCert assigns this, and only after CheckCert passes. A failed selection leaves the
    ''' previously selected certificate in place.
    ''' </summary>
    Private _cert As X509Certificate2 = Nothing

    ''' <summary>Last error text.</summary>
    Public message As String = ""
    ''' <summary>Tax code the selected certificate is used for; "" when none is cached.</summary>
    Public TaxNumber As String = ""
    ''' <summary>The signer's "now" (server time), used for validity checks and as signing time.</summary>
    Public dateNow As DateTime = Now
    ''' <summary>True when the last certificate checked is not registered with the tax authority (TT78).</summary>
    Public IsNoRegisToken As Boolean = False
    ''' <summary>
    ''' Together with isCheckTK01, this turns on the check in CheckCert that the serial appears in
    ''' tt78RegisTokenSerial. allowPreToken switches the check off per call.
    ''' </summary>
    Public IsSignInvTT78 As Boolean = False
    ''' <summary>
    ''' Serials are compared through NormSerial, so spaces, letter case and leading zeros do not
    ''' matter.
    ''' </summary>
    Public tt78RegisTokenSerial As String() = New String() {}
    Public isCheckTK01 As Boolean = True
    ''' <summary>
    ''' GetServerDate reads the time from this connection. SelectTokenForMerchant falls back to
    ''' Funtion.strCn_NORVARIA when it is blank.
    ''' </summary>
    Public norvariaDBConnStr As String = ""

#Region "Choosing the certificate"
    ''' <summary>Certificates with a private key in CurrentUser\My whose subject carries MST:taxCode
    ''' (or houseHoldID); "" = all. onlyValid keeps those valid at dateNow.</summary>
    Public Function GetAllTokenOfMerchant(taxCode As String, onlyValid As Boolean, Optional houseHoldID As String = "") As X509Certificate2Collection
        Dim result As New X509Certificate2Collection
        Dim hh As String = Funtion.retString(houseHoldID).Trim()
        Dim store As New X509Store(StoreName.My, StoreLocation.CurrentUser)
        Try
            ' OpenExistingOnly makes a missing store throw instead of being created. The catch
            ' then returns an empty collection with message set.
            store.Open(OpenFlags.ReadOnly Or OpenFlags.OpenExistingOnly)
            For Each c As X509Certificate2 In store.Certificates
                ' Certificates without a private key are never returned, so every candidate can
                ' sign.
                If Not c.HasPrivateKey Then Continue For
                ' A certificate is kept when its MST matches, ignoring hyphens and case, or when
                ' its subject contains houseHoldID. For example, taxCode "0100000001001" matches a
                ' subject with "MST:0100000001-001".
                If Funtion.retString(taxCode).Trim() <> "" AndAlso Not SameTaxCode(GetTaxCodeOf(c), taxCode) AndAlso (hh = "" OrElse Not c.Subject.Contains(hh)) Then Continue For
                ' Validity uses dateNow as last set, which is the construction time unless
                ' GetServerDate or SetDateNow ran.
                If onlyValid AndAlso Not IsInDate(c) Then Continue For
                result.Add(c)
            Next
        Catch ex As Exception
            message = ex.Message
            Util.WriteLogs(False, "GetAllTokenOfMerchant", taxCode & " >> " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        Finally
            ' Finally closes the store on both the success and the error path.
            store.Close()
        End Try
        Return result
    End Function

    ''' <summary>Selects the merchant's certificate: the saved setting when there is one, else the default one
    ''' (isSystemTest is not used).</summary>
    Public Function SelectTokenForMerchant(taxCode As String, merchantID As String, isSystemTest As Boolean, houseHoldID As String) As Boolean
        ' The server time is taken first so that every later validity check in this call uses it.
        GetServerDate()
        Dim certs = GetAllTokenOfMerchant(taxCode, False, houseHoldID)
        If certs.Count = 0 Then
            message = "NO_TOKEN_FOUND: không tìm thấy chữ ký số của MST " & taxCode
            Util.WriteLogs(False, "SelectTokenForMerchant", message, Util.CreateLogFile(Util.LogType.ERROR), False)
            Return False
        End If
        Dim connStr As String = If(String.IsNullOrWhiteSpace(norvariaDBConnStr), Funtion.strCn_NORVARIA, norvariaDBConnStr)
        Dim selected As Boolean = False
        ' With no merchantID or no connection string, the saved setting is skipped and the default
        ' choice is used.
        If Not String.IsNullOrWhiteSpace(merchantID) AndAlso Not String.IsNullOrWhiteSpace(connStr) Then
            Dim setting = getTokenSetting(merchantID, connStr, "default")
            ' A saved serial that is not among certs, or that fails CheckCert, leaves selected
            ' False and falls through to the default.
            If setting IsNot Nothing Then selected = GetToken_ByPreConfig(setting, certs, False)
        End If
        If Not selected Then selected = GetDefault_Token(certs, taxCode, False)
        ' TaxNumber changes only on success; a failure keeps the earlier value.
        If selected Then TaxNumber = taxCode
        Return selected
    End Function

    Public Function SelectTokenBySerialNumber(serial As String, taxCode As String) As Boolean
        ' allowPreToken is False, so the TT78 registration check applies when enabled. A blank
        ' taxCode searches every certificate that has a private key.
        Return GetToken_BySerialNumber(serial, GetAllTokenOfMerchant(taxCode, False), taxCode, False)
    End Function

    ''' <summary>
    ''' Unlike SelectTokenForMerchant, this ignores saved settings, does not refresh dateNow and
    ''' leaves TaxNumber unchanged.
    ''' </summary>
    Public Function SelectToken_ByTaxcode(taxCode As String) As Boolean
        Dim certs = GetAllTokenOfMerchant(taxCode, False)
        If certs.Count = 0 Then
            message = "NO_TOKEN_FOUND: không tìm thấy chữ ký số của MST " & taxCode
            Return False
        End If
        Return GetDefault_Token(certs, taxCode, False)
    End Function

    ''' <summary>Selects the certificate with this serial out of certs (and of taxCode when given).</summary>
    Public Function GetToken_BySerialNumber(serial As String, certs As X509Certificate2Collection, taxCode As String, allowPreToken As Boolean) As Boolean
        ' The flag is reset so a flag from an earlier call does not leak; CheckCert sets it again
        ' for the matched certificate.
        IsNoRegisToken = False
        If certs IsNot Nothing Then
            For Each c As X509Certificate2 In certs
                ' "00 1a2B" and "1A2B" both normalize to "1A2B" and so match. A blank or all-zero
                ' serial normalizes to "" and never matches.
                If NormSerial(c.SerialNumber) = NormSerial(serial) AndAlso NormSerial(serial) <> "" Then
                    ' A serial that is found but belongs to another tax code fails with its own
                    ' message rather than NO_TOKEN_FOUND.
                    If Not String.IsNullOrWhiteSpace(taxCode) AndAlso Not SameTaxCode(GetTaxCodeOf(c), taxCode) Then
                        message = "Chữ ký số " & serial & " không thuộc MST " & taxCode
                        Return False
                    End If
                    ' UseCert can still reject the certificate; message then holds the CheckCert
                    ' reason.
                    Return UseCert(c, allowPreToken)
                End If
            Next
        End If
        message = "NO_TOKEN_FOUND: không tìm thấy chữ ký số serial " & serial
        Return False
    End Function

    ''' <summary>Selects the certificate saved for the merchant (getTokenSetting row, column SerialNumber).</summary>
    Public Function GetToken_ByPreConfig(tokenSetting As DataTable, certs As X509Certificate2Collection, allowPreToken As Boolean) As Boolean
        If tokenSetting Is Nothing OrElse tokenSetting.Rows.Count = 0 Then
            message = "No token setting"
            Return False
        End If
        ' Only the first row is read. Passing "" for taxCode adds no tax-code filter beyond what
        ' certs already holds.
        Return GetToken_BySerialNumber(Funtion.retString(tokenSetting.Rows(0)("SerialNumber")), certs, "", allowPreToken)
    End Function

    ''' <summary>Selects the usable certificate of taxCode that is valid longest.</summary>
    Public Function GetDefault_Token(certs As X509Certificate2Collection, taxCode As String, allowPreToken As Boolean) As Boolean
        Dim best As X509Certificate2 = Nothing
        Dim noRegis As Boolean = False
        ' This preset stays as the result when no certificate of taxCode is present. Each rejected
        ' certificate overwrites it, so after a failure it holds the reason for the last
        ' rejection.
        message = "NO_TOKEN_FOUND: không tìm thấy chữ ký số của MST " & taxCode
        If certs IsNot Nothing Then
            For Each c As X509Certificate2 In certs
                If Not String.IsNullOrWhiteSpace(taxCode) AndAlso Not SameTaxCode(GetTaxCodeOf(c), taxCode) Then Continue For
                If Not CheckCert(c, allowPreToken) Then
                    ' CheckCert resets IsNoRegisToken for each certificate, so the flag is
                    ' accumulated here: it is True if any rejected certificate was unregistered.
                    noRegis = noRegis Or IsNoRegisToken
                    Continue For
                End If
                ' The latest NotAfter wins. Of two valid certificates, the one expiring a year
                ' later is chosen, and on a tie the first one seen stays.
                If best Is Nothing OrElse c.NotAfter > best.NotAfter Then best = c
            Next
        End If
        If best Is Nothing Then
            ' The accumulated flag is restored because the last CheckCert call in the loop may
            ' have cleared it.
            IsNoRegisToken = noRegis
            Return False
        End If
        Return UseCert(best, allowPreToken)
    End Function

    ''' <summary>
    ''' This returns the same certificate as GetCert.
    ''' </summary>
    Public Function Get_X509Verity() As X509Certificate2
        Return _cert
    End Function

    ''' <summary>Saved token setting of the merchant (table Norvaria_TokenSetting); Nothing when none.</summary>
    Public Function getTokenSetting(merchantID As String, connStr As String, kind As String) As DataTable
        Try
            Dim db As New DBHelpEx(connStr, 36000, True)
            Dim ps As New List(Of SqlParameter) From {db.CreateSqlParam("@MerchantID", SqlDbType.NVarChar, 50, merchantID), db.CreateSqlParam("@Kind", SqlDbType.NVarChar, 50, kind)}
            Dim ds = db.SelectQuery("select MerchantID, Kind, SerialNumber, Subject, NotAfter, NotBefore, Source from Norvaria_TokenSetting where MerchantID = @MerchantID and Kind = @Kind", ps)
            ' The result is Nothing for no rows as well as for an error, so callers never receive
            ' an empty table.
            If ds Is Nothing OrElse ds.Tables.Count = 0 OrElse ds.Tables(0).Rows.Count = 0 Then Return Nothing
            Return ds.Tables(0)
        Catch ex As Exception
            Util.WriteLogs(False, "getTokenSetting", merchantID & " >> " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            Return Nothing
        End Try
    End Function

    ''' <summary>Saves the chosen certificate as the merchant's "default" token.</summary>
    Public Sub SaveTokenForMerchant(merchantID As String, connStr As String, serial As String, subject As String, notAfter As DateTime, notBefore As DateTime, source As String)
        Try
            Dim db As New DBHelpEx(connStr, 36000, True)
            Dim ps As New List(Of SqlParameter) From {
                db.CreateSqlParam("@MerchantID", SqlDbType.NVarChar, 50, merchantID), db.CreateSqlParam("@Kind", SqlDbType.NVarChar, 50, "default"),
                db.CreateSqlParam("@SerialNumber", SqlDbType.NVarChar, 100, serial), db.CreateSqlParam("@Subject", SqlDbType.NVarChar, 1000, subject),
                db.CreateSqlParam("@NotAfter", SqlDbType.DateTime, 8, notAfter), db.CreateSqlParam("@NotBefore", SqlDbType.DateTime, 8, notBefore),
                db.CreateSqlParam("@Source", SqlDbType.NVarChar, 50, source)}
            ' Both statements share the parameters and replace any existing row with the same
            ' MerchantID and "default" Kind. That row is what SelectTokenForMerchant reads through
            ' getTokenSetting.
            db.ExeQuery("delete from Norvaria_TokenSetting where MerchantID = @MerchantID and Kind = @Kind; " &
                        "insert into Norvaria_TokenSetting (MerchantID, Kind, SerialNumber, Subject, NotAfter, NotBefore, Source) values (@MerchantID, @Kind, @SerialNumber, @Subject, @NotAfter, @NotBefore, @Source)", ps)
            Util.WriteLogs(True, "SaveTokenForMerchant", merchantID & " >> " & serial, Util.CreateLogFile(Util.LogType.INFO), False)
        Catch ex As Exception
            ' Errors are only logged, so the caller cannot tell whether the save happened.
            Util.WriteLogs(False, "SaveTokenForMerchant", merchantID & " >> " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
    End Sub

    ''' <summary>Signs data with the selected key and checks it with the certificate (proves the key is usable).</summary>
    Public Function CheckSignDigital(data As String) As Boolean
        If _cert Is Nothing Then
            message = KEY_NOT_LOADED
            Return False
        End If
        Try
            ' A Nothing argument is signed as the empty string.
            Dim bytes = Encoding.UTF8.GetBytes(If(data, ""))
            ' GetRSAPrivateKey gives Nothing for a non-RSA key. The resulting exception is caught
            ' below and reported in message.
            Dim sig = _cert.GetRSAPrivateKey().SignData(bytes, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            If _cert.GetRSAPublicKey().VerifyData(bytes, sig, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then Return True
            message = "CheckSignDigital: signature does not match the certificate"
        Catch ex As Exception
            message = ex.Message
            Util.WriteLogs(False, "CheckSignDigital", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
        Return False
    End Function

    ''' <summary>dateNow = the database's getdate() (norvariaDBConnStr), else the machine clock.</summary>
    Public Sub GetServerDate()
        ' The machine clock is set first so it remains the value when there is no connection, no
        ' row or an error.
        dateNow = Now
        If String.IsNullOrWhiteSpace(norvariaDBConnStr) Then Return
        Try
            Dim dt = Funtion.ConnectSQL_SR.getData("select getdate()", norvariaDBConnStr, True)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then dateNow = CDate(dt.Rows(0)(0))
        Catch ex As Exception
            Util.WriteLogs(False, "GetServerDate", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
        End Try
    End Sub

    ''' <summary>
    ''' SetDateNow lets a caller fix the time used by IsInDate without a database round trip.
    ''' </summary>
    Public Sub SetDateNow(d As DateTime)
        dateNow = d
    End Sub

    Private Function UseCert(c As X509Certificate2, allowPreToken As Boolean) As Boolean
        If Not CheckCert(c, allowPreToken) Then Return False
        _cert = c
        ' message is cleared so that a successful selection does not carry an earlier error.
        message = ""
        Util.WriteLogs(True, "SelectToken", c.SerialNumber & " | " & c.Subject, Util.CreateLogFile(Util.LogType.INFO), False)
        Return True
    End Function

    ''' <summary>Private key present, valid at dateNow and (TT78, unless allowPreToken) registered with the tax authority.</summary>
    Private Function CheckCert(c As X509Certificate2, allowPreToken As Boolean) As Boolean
        IsNoRegisToken = False
        If Not c.HasPrivateKey Then
            message = "Chữ ký số " & c.SerialNumber & " không có khóa bí mật"
            Return False
        End If
        If Not IsInDate(c) Then
            message = "TOKEN_NOT_VALID: chữ ký số " & c.SerialNumber & " hiệu lực " & c.NotBefore.ToString("dd/MM/yyyy") & " - " & c.NotAfter.ToString("dd/MM/yyyy")
            Return False
        End If
        ' The registration check runs only when all three conditions hold; otherwise a certificate
        ' passes on private key and dates alone.
        If IsSignInvTT78 AndAlso isCheckTK01 AndAlso Not allowPreToken Then
            ' A Nothing or empty list marks every certificate as unregistered.
            If tt78RegisTokenSerial Is Nothing OrElse Not tt78RegisTokenSerial.Any(Function(s) NormSerial(s) = NormSerial(c.SerialNumber)) Then
                IsNoRegisToken = True
                message = "NO_REGIS_CQT: chữ ký số " & c.SerialNumber & " chưa đăng ký với cơ quan thuế"
                Return False
            End If
        End If
        Return True
    End Function

    Private Function IsInDate(c As X509Certificate2) As Boolean
        ' Both ends are inclusive, so a certificate is still valid at exactly its NotAfter.
        Return c.NotBefore <= dateNow AndAlso dateNow <= c.NotAfter
    End Function

    Private Shared Function NormSerial(s As String) As String
        ' For example, " 0a 1B" becomes "0a1B", then "0A1B", then "A1B".
        Return Funtion.retString(s).Replace(" ", "").ToUpper().TrimStart("0"c)
    End Function

    Private Shared Function SameTaxCode(a As String, b As String) As Boolean
        Dim x = Funtion.retString(a).Replace("-", "").Trim(), y = Funtion.retString(b).Replace("-", "").Trim()
        ' An empty code never matches, even another empty code. "0100000001-001" and
        ' "0100000001001" compare equal.
        Return x <> "" AndAlso String.Equals(x, y, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>The tax code in the subject: "MST:0100000001" (UID=, OID.0.9.2342.19200300.100.1.1= or any other attribute).</summary>
    Friend Shared Function GetTaxCodeOf(c As X509Certificate2) As String
        If c Is Nothing Then Return ""
        ' This takes the first "MST:" in the subject, skipping spaces after the colon and
        ' capturing letters, digits and hyphens. A subject without one gives "", and SameTaxCode
        ' then rejects it.
        Dim m = Regex.Match(c.Subject, "MST:\s*([0-9A-Za-z\-]+)")
        Return If(m.Success, m.Groups(1).Value, "")
    End Function
#End Region

#Region "Certificate details"
    Public Function GetCert() As X509Certificate2
        Return _cert
    End Function

    Public Function GetSerialNumber() As String
        ' Every getter in this region returns "" or Date.MinValue while no certificate is
        ' selected.
        Return If(_cert Is Nothing, "", _cert.SerialNumber)
    End Function

    Public Function GetCNName() As String
        Return If(_cert Is Nothing, "", _cert.GetNameInfo(X509NameType.SimpleName, False))
    End Function

    Public Function GetTaxCode() As String
        Return GetTaxCodeOf(_cert)
    End Function

    Public Function GetNotAfterDate() As Date
        Return If(_cert Is Nothing, Date.MinValue, _cert.NotAfter)
    End Function

    Public Function GetNotBeforeDate() As Date
        Return If(_cert Is Nothing, Date.MinValue, _cert.NotBefore)
    End Function

    ''' <summary>Issuer CN of the selected certificate (the argument is not used).</summary>
    Public Function GetIssuerCN(s As String) As String
        Return If(_cert Is Nothing, "", _cert.GetNameInfo(X509NameType.SimpleName, True))
    End Function

    Public Function GetIssuerFull() As String
        Return If(_cert Is Nothing, "", _cert.Issuer)
    End Function

    Public Function GetCRLDisPointLink() As String
        Return FindUri(GetExtension("2.5.29.31"), Nothing)
    End Function

    Public Function GetCRLDisPointFull() As String
        ' Format(True) gives the platform's multi-line readable text of the extension.
        Dim ext = GetExtension("2.5.29.31")
        Return If(ext Is Nothing, "", ext.Format(True))
    End Function

    Public Function GetOCSPLink() As String
        ' AccessDescription { id-ad-ocsp (1.3.6.1.5.5.7.48.1), uniformResourceIdentifier }
        Return FindUri(GetExtension("1.3.6.1.5.5.7.1.1"), New Byte() {&H2B, &H6, &H1, &H5, &H5, &H7, &H30, &H1})
    End Function

    Public Function GetOCSPFull() As String
        Dim ext = GetExtension("1.3.6.1.5.5.7.1.1")
        Return If(ext Is Nothing, "", ext.Format(True))
    End Function

    Private Function GetExtension(oid As String) As X509Extension
        If _cert Is Nothing Then Return Nothing
        ' When several extensions share the OID, the first one is used.
        Return _cert.Extensions.Cast(Of X509Extension)().FirstOrDefault(Function(e) e.Oid.Value = oid)
    End Function

    ''' <summary>The first URI (GeneralName [6]) in the extension's DER, after the bytes of afterOid when given.</summary>
    Private Shared Function FindUri(ext As X509Extension, afterOid As Byte()) As String
        If ext Is Nothing Then Return ""
        Dim raw = ext.RawData
        For i As Integer = 0 To raw.Length - 3
            Dim p As Integer = i
            If afterOid IsNot Nothing Then
                If i + afterOid.Length >= raw.Length OrElse Not raw.Skip(i).Take(afterOid.Length).SequenceEqual(afterOid) Then Continue For
                p = i + afterOid.Length
            End If
            ' 0x86 is the GeneralName uniformResourceIdentifier tag. Only a short-form length
            ' below 0x80 is accepted, and it must fit inside the data: 86 0C followed by 12 ASCII
            ' bytes returns those 12 characters.
            If raw(p) = &H86 AndAlso raw(p + 1) < &H80 AndAlso p + 2 + raw(p + 1) <= raw.Length Then
                Return Encoding.ASCII.GetString(raw, p + 2, raw(p + 1))
            End If
        Next
        Return ""
    End Function
#End Region

#Region "Signing"
    ''' <summary>
    ''' Enveloped XML signature (RSA-SHA1) with the certificate in KeyInfo over the node dataNodeXPath
    ''' (its Id set to refId, or the existing Id kept when refId is ""), placed under signNodeXPath.
    ''' addSigningTime adds a signed SigningTime object (signTime); throwOnError (e-contracts, whose
    ''' signing time is the contract date) raises the error instead of returning Nothing and also adds
    ''' the SigningTime. Signs doc in place and returns it; Nothing on failure with message set.
    ''' </summary>
    Public Function SignXmlContent(doc As XmlDocument, signTime As DateTime, signNodeXPath As String, dataNodeXPath As String, refId As String, addSigningTime As Boolean, Optional throwOnError As Boolean = False, Optional isEContract As Boolean = False) As XmlDocument
        ' throwOnError also forces the SigningTime object on, so addSigningTime False with
        ' throwOnError True still adds it. The signature uses RSA-SHA1 with SHA-1 digests.
        Return SignNode(doc, signTime, signNodeXPath, dataNodeXPath, refId, addSigningTime Or throwOnError, False, throwOnError)
    End Function

    ''' <summary>As SignXmlContent with RSA-SHA256 / SHA-256.</summary>
    Public Function SignXmlContent_SHA256(doc As XmlDocument, signTime As DateTime, signNodeXPath As String, dataNodeXPath As String, refId As String, addSigningTime As Boolean, Optional isEContract As Boolean = False) As XmlDocument
        ' This variant never throws; a failure returns Nothing with message set.
        Return SignNode(doc, signTime, signNodeXPath, dataNodeXPath, refId, addSigningTime, True, False)
    End Function

    ''' <summary>TT78 invoice file: SELLER signs into HDon/DSCKS/NBan, BUYER into HDon/DSCKS/NMua, over HDon/DLHDon.</summary>
    Public Function SignXmlFile_Tax(inputFile As String, party As SignParty, outputFile As String, signDate As DateTime, refId As String) As Boolean
        ' SignFile always adds SigningTime, here taken from signDate.
        Return SignFile(inputFile, outputFile, signDate, If(party = SignParty.SELLER, "//HDon/DSCKS/NBan", "//HDon/DSCKS/NMua"), "//HDon/DLHDon", refId)
    End Function

    ''' <summary>Signs a file's node dataNodeXPath into signNodeXPath; with no certificate selected the default valid one is used.</summary>
    Public Function SignXmlFile_Ex2(inputFile As String, outputFile As String, signDate As DateTime, signNodeXPath As String, dataNodeXPath As String, refId As String) As Boolean
        ' Without a selection, the longest-valid certificate of any tax code is used. If none
        ' qualifies, the result is ignored and SignFile fails with KEY_NOT_LOADED in message.
        If _cert Is Nothing Then GetDefault_Token(GetAllTokenOfMerchant("", True), "", False)
        Return SignFile(inputFile, outputFile, signDate, signNodeXPath, dataNodeXPath, refId)
    End Function

    ''' <summary>
    ''' Legacy format: enveloped signature over the whole document (URI ""), appended to the root, Id = signatureId
    ''' (none when ""), with a signDate attribute (signDate, or today as dd/MM/yyyy) when addSignDate. Throws on error.
    ''' </summary>
    Public Sub SignXmlFile(doc As XmlDocument, signatureId As String, addSignDate As Boolean, signDate As String)
        If _cert Is Nothing Then Throw New CryptographicException(KEY_NOT_LOADED)
        Dim sx As New SignedXml(doc)
        sx.SigningKey = _cert.GetRSAPrivateKey()
        sx.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigC14NTransformUrl
        sx.SignedInfo.SignatureMethod = SignedXml.XmlDsigRSASHA1Url
        If Not String.IsNullOrEmpty(signatureId) Then sx.Signature.Id = signatureId
        Dim r As New Reference("") With {.DigestMethod = SignedXml.XmlDsigSHA1Url}
        r.AddTransform(New XmlDsigEnvelopedSignatureTransform())
        sx.AddReference(r)
        ' KeyName, KeyValue, X509Data: Norvaria_Check.CheckSignInfo reads the certificate as KeyInfo(2).
        sx.KeyInfo = New KeyInfo()
        sx.KeyInfo.AddClause(New KeyInfoName(_cert.Subject))
        sx.KeyInfo.AddClause(New RSAKeyValue(_cert.GetRSAPublicKey()))
        sx.KeyInfo.AddClause(New KeyInfoX509Data(_cert))
        sx.ComputeSignature()
        Dim sigEl As XmlElement = doc.ImportNode(sx.GetXml(), True)
        ' The attribute is set after ComputeSignature on the Signature element itself. The
        ' enveloped transform removes that whole element before digesting, so the attribute does
        ' not break the signature.
        If addSignDate Then sigEl.SetAttribute("signDate", If(String.IsNullOrEmpty(signDate), Now.ToString("dd/MM/yyyy"), signDate))
        doc.DocumentElement.AppendChild(sigEl)
        Util.WriteLogs(True, "SignXmlFile", signatureId & " | " & _cert.SerialNumber, Util.CreateLogFile(Util.LogType.INFO), False)
    End Sub

    Private Function SignFile(inputFile As String, outputFile As String, signDate As DateTime, signNodeXPath As String, dataNodeXPath As String, refId As String) As Boolean
        Try
            ' Whitespace is preserved so the saved file keeps exactly the text that was digested.
            Dim doc As New XmlDocument With {.PreserveWhitespace = True}
            doc.Load(inputFile)
            ' SignNode is called with throwOnError False, so a failure returns Nothing with
            ' message set and no output file is written.
            If SignNode(doc, signDate, signNodeXPath, dataNodeXPath, refId, True, False, False) Is Nothing Then Return False
            doc.Save(outputFile)
            Return True
        Catch ex As Exception
            message = ex.Message
            Util.WriteLogs(False, "SignXmlFile", inputFile & " >> " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            Return False
        End Try
    End Function

    Private Function SignNode(doc As XmlDocument, signTime As DateTime, signNodeXPath As String, dataNodeXPath As String, refId As String,
                              addSigningTime As Boolean, sha256 As Boolean, throwOnError As Boolean) As XmlDocument
        Try
            ' These throws happen inside the Try, so they end in message, the log and, only when
            ' throwOnError is set, a rethrow.
            If _cert Is Nothing Then Throw New CryptographicException(KEY_NOT_LOADED)
            Dim dataNode = TryCast(doc.SelectSingleNode(dataNodeXPath), XmlElement)
            If dataNode Is Nothing Then Throw New Exception("Node not found: " & dataNodeXPath)
            ' A given refId overwrites the Id. Otherwise the existing Id is kept, or the local
            ' name is used: DLHDon without an Id gets Id="DLHDon" and is referenced as "#DLHDon".
            If Not String.IsNullOrEmpty(refId) Then dataNode.SetAttribute("Id", refId)
            refId = dataNode.GetAttribute("Id")
            If refId = "" Then
                refId = dataNode.LocalName
                dataNode.SetAttribute("Id", refId)
            End If
            ' The holder may be missing from a template (e.g. DSCKS/NMua): it is added under its parent.
            Dim holder = doc.SelectSingleNode(signNodeXPath)
            If holder Is Nothing Then
                ' For "//HDon/DSCKS/NMua", the cut at the last slash gives parent "//HDon/DSCKS",
                ' and NMua is created in the parent's namespace. Only one missing level is
                ' created; a missing parent throws.
                Dim cut = signNodeXPath.LastIndexOf("/"c)
                Dim parent = If(cut > 0, doc.SelectSingleNode(signNodeXPath.Substring(0, cut).TrimEnd("/"c)), Nothing)
                If parent Is Nothing Then Throw New Exception("Node not found: " & signNodeXPath)
                holder = parent.AppendChild(doc.CreateElement(signNodeXPath.Substring(cut + 1), parent.NamespaceURI))
            End If
            ' This gives, for example, "NBan-DLHDon", used both as the Signature Id and as the
            ' Target of SigningTime.
            Dim sigId = holder.LocalName & "-" & refId

            Dim sx As New SignedXml(doc)
            sx.SigningKey = _cert.GetRSAPrivateKey()
            sx.SignedInfo.CanonicalizationMethod = SignedXml.XmlDsigC14NTransformUrl
            sx.SignedInfo.SignatureMethod = If(sha256, RSA_SHA256, SignedXml.XmlDsigRSASHA1Url)
            sx.Signature.Id = sigId
            Dim r As New Reference("#" & refId) With {.DigestMethod = If(sha256, DIGEST_SHA256, SignedXml.XmlDsigSHA1Url)}
            r.AddTransform(New XmlDsigEnvelopedSignatureTransform())
            sx.AddReference(r)
            ' The SigningTime object gets its own Reference, so the time is covered by the
            ' signature. It is written as local time without an offset.
            If addSigningTime Then
                ' <Object Id="SigningTime-..."><SignatureProperties><SignatureProperty Target="#sigId"><SigningTime>
                Dim ns = SignedXml.XmlDsigNamespaceUrl
                Dim props = doc.CreateElement("SignatureProperties", ns)
                Dim prop = props.AppendChild(doc.CreateElement("SignatureProperty", ns))
                CType(prop, XmlElement).SetAttribute("Target", "#" & sigId)
                prop.AppendChild(doc.CreateElement("SigningTime", ns)).InnerText = signTime.ToString("yyyy-MM-dd\THH:mm:ss")
                ' The "w" wrapper only supplies an XmlNodeList for DataObject.Data and does not
                ' itself reach the output.
                Dim wrap = doc.CreateElement("w")
                wrap.AppendChild(props)
                sx.AddObject(New DataObject() With {.Id = "SigningTime-" & sigId, .Data = wrap.ChildNodes})
                sx.AddReference(New Reference("#SigningTime-" & sigId) With {.DigestMethod = If(sha256, DIGEST_SHA256, SignedXml.XmlDsigSHA1Url)})
            End If
            sx.KeyInfo = New KeyInfo()
            ' Only X509Data is put in KeyInfo, and VerifyXMLSignFile_NewXml reads the certificate
            ' from exactly that clause.
            sx.KeyInfo.AddClause(New KeyInfoX509Data(_cert))
            sx.ComputeSignature()
            holder.AppendChild(doc.ImportNode(sx.GetXml(), True))
            Util.WriteLogs(True, "SignXmlContent", sigId & " | " & _cert.SerialNumber, Util.CreateLogFile(Util.LogType.INFO), False)
            Return doc
        Catch ex As Exception
            message = ex.Message
            Util.WriteLogs(False, "SignXmlContent", signNodeXPath & " | " & dataNodeXPath & " >> " & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            ' Throw rethrows with its stack kept, after message and the log have already been
            ' written.
            If throwOnError Then Throw
            Return Nothing
        End Try
    End Function
#End Region

#Region "Checking"
    ''' <summary>Checks the seller's (DSCKS/NBan; on a TNCN certificate DSCKS/TCTTNhap) or buyer's (DSCKS/NMua) signature of a TT78 XML text.</summary>
    Public Function VerifyXMLSignFile_NewXml(xmlContent As String, party As SignParty, preserveWhitespace As Boolean) As MySignInfo
        Dim info As New MySignInfo
        Try
            Dim doc As New XmlDocument With {.PreserveWhitespace = preserveWhitespace}
            doc.LoadXml(xmlContent)
            Dim nsm As New XmlNamespaceManager(doc.NameTable)
            nsm.AddNamespace("ds", SignedXml.XmlDsigNamespaceUrl)
            ' For the seller, whichever of NBan or TCTTNhap comes first in document order is
            ' checked.
            Dim sigEl = TryCast(doc.SelectSingleNode(If(party = SignParty.SELLER, "//DSCKS/NBan/ds:Signature | //DSCKS/TCTTNhap/ds:Signature", "//DSCKS/NMua/ds:Signature"), nsm), XmlElement)
            If sigEl Is Nothing Then
                info.signErr = MySignInfo.ErrType.NOSIGN
                info.message = "Node <Signature> Not Found"
                Return info
            End If
            Dim sx As New SignedXml(doc)
            sx.LoadXml(sigEl)
            ' The first X509Data clause that holds a certificate supplies it; any later ones are
            ' ignored.
            For Each clause In sx.KeyInfo
                Dim x509 = TryCast(clause, KeyInfoX509Data)
                If x509 IsNot Nothing AndAlso x509.Certificates IsNot Nothing AndAlso x509.Certificates.Count > 0 Then
                    info.cert = New X509Certificate2(CType(x509.Certificates(0), X509Certificate))
                    Exit For
                End If
            Next
            If info.cert Is Nothing Then
                info.signErr = MySignInfo.ErrType.INVALIDSIGN
                info.message = "Không có chứng thư số trong chữ ký"
                Return info
            End If
            info.data = "Issuer: " & info.cert.Issuer & vbCrLf & "Sign info: " & info.cert.Subject
            info.signCompanyName = info.cert.GetNameInfo(X509NameType.SimpleName, False)
            info.signTaxNumber = GetTaxCodeOf(info.cert)
            ' With verifySignatureOnly False, the certificate itself is validated as well as the
            ' digests, so an untrusted or expired certificate also yields INVALIDCONTENT.
            info.isValidSign = sx.CheckSignature(info.cert, False)
            If Not info.isValidSign Then
                info.signErr = MySignInfo.ErrType.INVALIDCONTENT
                info.message = "Hóa đơn có thể bị chỉnh sửa, chữ ký số không hợp lệ."
            End If
        Catch ex As Exception
            ' Any exception, such as malformed XML or an unreadable Signature, is reported as
            ' changed content.
            info.isValidSign = False
            info.signErr = MySignInfo.ErrType.INVALIDCONTENT
            info.message = "Hóa đơn có thể bị chỉnh sửa, chữ ký số không hợp lệ. " & vbCrLf & ex.Message
        End Try
        Return info
    End Function
#End Region

    ''' <summary>Removes elements with no attributes, child elements or text (repeatedly when recursive);
    ''' the signature holders (DSCKS, CKSNNT) stay.</summary>
    Public Sub RemoveEmptyXMLTag(doc As XmlDocument, recursive As Boolean)
        Do
            ' parent::* keeps the root. Whitespace-only elements count as empty, and anything at
            ' or under DSCKS or CKSNNT stays.
            Dim empties = doc.SelectNodes("//*[parent::* and not(*) and not(@*) and normalize-space(.)='' and not(ancestor-or-self::*[local-name()='DSCKS' or local-name()='CKSNNT'])]").Cast(Of XmlNode)().ToList()
            For Each n In empties
                n.ParentNode.RemoveChild(n)
            Next
            ' A recursive call repeats until a pass removes nothing: in <A><B/></A>, B goes first
            ' and then A, which has just become empty.
            If empties.Count = 0 OrElse Not recursive Then Exit Do
        Loop
    End Sub
End Class
