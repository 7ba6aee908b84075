' Handles one queued request to choose a signing certificate for a merchant. It reads the first
' select_token_*.log in the DATA folder next to the assembly, decrypts it, splits it into eight
' semicolon fields, deletes the file and sets the shared connection strings. It then looks the
' merchant up through W_Listening_InitSelectToken, collects the certificates for that tax code and
' shows the selection dialog. When the serial chosen in the dialog matches one of those
' certificates, the choice is saved and DoneSelectToken reports success. Every other outcome after
' the lookup reports failure.
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates

Public Class Sign_SelectTokenSetting
    ''' <summary>
    ''' Holds the company id from field 4 of the last request. It is set before the database lookup,
    ''' so it keeps that value even when the lookup or the selection fails.
    ''' </summary>
    Public CmpnID As String


    Public Sub SelectTokenSetting()
        Dim _keyAppName As String = ""
        Dim _dataDir As String
        Dim _prefix As String = "select_token_"

        Dim appPath As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
        _dataDir = appPath & "\DATA"
        DirExistsFolder(_dataDir)

        ' Only the first match is handled per call. Other pending request files stay in the folder
        ' for later calls.
        Dim fileList As String() = IO.Directory.GetFiles(_dataDir, _prefix & "*.log")
        If fileList.Length = 0 Then Exit Sub

        Dim eFile As String = fileList(0)


        Dim rData As String = ""
        Dim oriText As String = ""

        Try
            oriText = File.ReadAllText(eFile)
            rData = DecryptNORSAVAN(oriText, _keyAppName)
        Catch ex As Exception
            ' A file that cannot be read or decrypted is deleted, so the same bad request is not
            ' retried on the next call.
            WriteLogs(False, "LoadDataFile", ex.Message, CreateLogFile(LogType.ERROR), True)
            File.Delete(eFile)
            Exit Sub
        End Try

        Dim arrData As String() = rData.Split(";")

        Try
            ' Fewer than eight fields rejects the request, and extra fields are ignored. The
            ' marker test is case-insensitive, so "SELECT_TOKEN" is also accepted.
            If arrData.Length < 8 Then
                WriteLogs(False, "LoadDataFile", "Missing partition data (only " & arrData.Length & " / 8 fields", CreateLogFile(LogType.ERROR), True)
                File.Delete(eFile)
                Exit Sub
            Else
                Dim status = arrData(0)
                If status.ToLower <> "select_token" Then
                    File.Delete(eFile)
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            WriteLogs(False, "File.Delete", "Lỗi xóa file: " & eFile, CreateLogFile(LogType.ERROR), True)
            Exit Sub
        End Try

        Dim oid = arrData(1)
        Dim takeHousehold = arrData(2)
        Dim merchantTaxNumber = arrData(3)
        Dim reqCmpnID = arrData(4)
        CmpnID = reqCmpnID
        Dim dbServer = arrData(5)
        Dim dbUser = arrData(6)
        Dim dbPassword = arrData(7)

        ' From here on the request file is gone, so no later failure can cause a retry.
        File.Delete(eFile)

        Dim dbConnStr = dbServer & "|-|" & dbUser & "|-|" & dbPassword
        dbConnStr = EncryptNORSAVAN(dbConnStr, _keyAppName)

        Try
            Dim isOK As Boolean = True
            ' These connection strings are not declared in this class. Assigning them replaces the
            ' values that other code reads, using trimmed server, user and password.
            strCn_NORVARIA = "Data Source=" & dbServer.Trim & ";Initial Catalog=NorsavanNORVARIA; User Id= " & dbUser.Trim & "; Password=" & dbPassword.Trim & ";"
            strCn_PVAT = "Data Source=" & dbServer.Trim & ";Initial Catalog=NorsavanControlNORVARIA; User Id= " & dbUser.Trim & "; Password=" & dbPassword.Trim & ";"
        Catch ex As Exception
            WriteLogs(False, "CN.Create", "Lỗi tạo kết nối: " & dbConnStr, CreateLogFile(LogType.ERROR), True)
            File.Delete(eFile)
            Exit Sub
        End Try

        ' Query 
        Dim sql = "EXEC W_Listening_InitSelectToken '" & reqCmpnID.Replace("'", "''") & "', '" & merchantTaxNumber.Replace("'", "''") & "'"
        Dim dt As DataTable
        dt = ConnectSQL_SR.getData(sql, strCn_NORVARIA, True)
        ' A missing result or an empty result is reported back as a failed selection with empty
        ' token info.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            WriteLogs(False, "SelectTokenSetting", "CmpnID Not Found: " & reqCmpnID, CreateLogFile(LogType.ERROR), True)
            ' The merchant tax number from field 3 is passed as DoneSelectToken's sessionID
            ' parameter.
            DoneSelectToken(CmpnID, merchantTaxNumber, strCn_NORVARIA, False, "")
            Exit Sub
        End If

        Dim _currTaxCode As String = Funtion.retString(dt.Rows(0).Item("TaxNumber"))
        Dim _currCompanyName = Funtion.retString(dt.Rows(0).Item("MerchantName"))
        Dim objSignToken As New SignTokenEx
        ' The certificates are collected before the dialog opens, so the serial chosen in it can
        ' be matched against this set.
        Dim allCerts As X509Certificate2Collection = objSignToken.GetAllTokenOfMerchant(_currTaxCode, False)

        ' Cleared first so that only a serial set while the dialog is open counts. Closing the
        ' dialog without a choice falls through to the failure report at the end.
        selectedTokenSerialNumber = ""
        Dim frm As New Norvaria_TokenSelect
        frm._CustomerTaxCode = _currTaxCode
        frm.ShowDialog()
        frm = Nothing

        If selectedTokenSerialNumber <> "" Then
            ' Because the validOnly argument is False, expired or untrusted certificates still
            ' match by serial number.
            If allCerts.Find(X509FindType.FindBySerialNumber, selectedTokenSerialNumber, False).Count > 0 Then
                Dim certInfo = allCerts.Find(X509FindType.FindBySerialNumber, selectedTokenSerialNumber, False)(0)
                objSignToken.SaveTokenForMerchant(reqCmpnID, strCn_NORVARIA, certInfo.SerialNumber, certInfo.Subject, certInfo.NotAfter, certInfo.NotBefore, "mosignture")

                Dim issuerCN As String = GetIssuerCN(certInfo)
                ' The four parts are joined with "(-_-)!" in the order issuer CN, serial,
                ' NotBefore, NotAfter. The format gives day/month/year, a literal T, then an hour
                ' without a leading zero.
                Dim tokenInfo As String = String.Join("(-_-)!", New String() {issuerCN, certInfo.SerialNumber, certInfo.NotBefore.ToString("dd/MM/yyyy\TH:mm:ss"), certInfo.NotAfter.ToString("dd/MM/yyyy\TH:mm:ss")})
                DoneSelectToken(CmpnID, merchantTaxNumber, strCn_NORVARIA, True, tokenInfo)

                Exit Sub
            End If
        End If
        DoneSelectToken(CmpnID, merchantTaxNumber, strCn_NORVARIA, False, "")
    End Sub

    Private Sub DoneSelectToken(CmpnID As String, sessionID As String, strCn_NORVARIA As String, selectOK As Boolean, Optional tokenInfo As String = "")
        ' IIf turns selectOK into 1 or 0. Quotes are doubled in every string argument, and the
        ' token info is sent as an N'' Unicode literal.
        Dim sql = "EXEC W_Listening_DoneSelectToken '" & CmpnID.Replace("'", "''") & "', '" & sessionID.Replace("'", "''") & "', " & IIf(selectOK, 1, 0) & ",'','', N'" & tokenInfo.Replace("'", "''") & "'"
        Dim dt = ConnectSQL_SR.getData(sql, strCn_NORVARIA, True)
    End Sub

    ''' <summary>
    ''' Splits the issuer name on commas and returns the first part that contains "CN=" or "CN =",
    ''' with that marker removed and trimmed. For example, "CN=Sample CA, O=Org" gives "Sample CA".
    ''' It returns an empty string when no part matches and Nothing for a null certificate.
    ''' </summary>
    Private Function GetIssuerCN(cert As X509Certificate2) As String
        If cert Is Nothing Then Return Nothing
        Dim name = cert.Issuer
        Dim strs() = name.Split(",")
        For Each item In strs
            If item.Contains("CN=") = True Or item.Contains("CN =") = True Then
                Return Trim(item.Replace("CN=", "").Replace("CN =", ""))
            End If
        Next
        Return ""
    End Function

End Class
