' Checks that one invoice, looked up by oid, may be signed, then signs it with a certificate token
' and stores the result. ValidToSign reads the invoice through getInforVAT and rejects it if it is
' already signed, deleted or cancelled. It also checks the seller tax code and field lengths,
' allocates a number when the stored one is blank, and gets an MCCQT code for cash-register sample
' types. NORVARIA_Sign calls ValidToSign and applies the token-date and sample rules. It writes
' the invoice XML to a temp folder, signs it, zips it and saves it through NORVARIA_ContentPublic,
' then queues mail and updates the referenced older invoice. norvariaConnectionStr and
' sellerTaxcode must be set first; each failure leaves its reason in _errorMessage for
' GetErrorMessage.
Imports GarlaRen.Util
Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.Xml


Public Class SignInvoice
    ''' <summary>
    ''' Folder named wt_einvoice beside the executing assembly. Templates are read from
    ''' NORVARIA\Template under it, and the temp XML is written under its temp subfolder.
    ''' </summary>
    Dim _rootPath As String = System.IO.Path.Combine( _
                Path.GetDirectoryName( _
                System.Reflection.Assembly.GetExecutingAssembly.Location), "wt_einvoice")
#Region "Property"
    ''' <summary>
    ''' Both public entry points fail with a CFG_ERROR message when this is blank. Every helper
    ''' below opens its own DBHelpEx with it.
    ''' </summary>
    Public norvariaConnectionStr As String = ""
    ''' <summary>
    ''' Set on every failure path, with a CFG_ERROR., DATA_ERROR. or SYS_ERROR. prefix or as a
    ''' pipe-joined code. ValidToSign never clears it; NORVARIA_Sign clears it at the start. It can
    ''' still hold a TOKEN_EXP_WARNING text after a successful sign.
    ''' </summary>
    Dim _errorMessage As String = ""
    ''' <summary>
    ''' NORVARIA_Sign overwrites this from the token. A direct ValidToSign call uses the time the object
    ''' was created.
    ''' </summary>
    Public dateNow As Date = Now
    ''' <summary>
    ''' Compared exactly, with no trimming, against the merchant tax number loaded for the invoice.
    ''' With the empty default, an invoice whose merchant has a non-empty tax number is rejected.
    ''' </summary>
    Public sellerTaxcode As String = ""

#End Region
    ''' <summary>
    ''' Meaningful after ValidToSign returns Nothing or NORVARIA_Sign returns False. After a True
    ''' result it may hold the token-expiry warning or be empty.
    ''' </summary>
    Public Function GetErrorMessage() As String
        Return _errorMessage
    End Function


    ''' <summary>
    ''' Returns the loaded invoice or Nothing. ds is passed ByRef so the caller gets the same
    ''' getInforVAT result and can read the Ref* columns from it. The method also writes to the
    ''' database: it may allocate an invoice number and, for cash-register samples, an MCCQT code.
    ''' </summary>
    Public Function ValidToSign(oid As String, Optional ByRef ds As DataSet = Nothing) As EInvoiceEx

        If String.IsNullOrWhiteSpace(norvariaConnectionStr) Then
            _errorMessage = "CFG_ERROR.DB Connection string is empty"
            Return Nothing
        End If

        Dim db As DBHelpEx = New DBHelpEx(norvariaConnectionStr, 36000, True)

        ' Single quotes are doubled so oid stays inside the SQL literal. Only row 0 of table 0 is
        ' read below.
        ds = db.SelectQuery("exec getInforVAT '" & Replace(oid, "'", "''") & "'", Nothing)
        If ds Is Nothing OrElse ds.Tables.Count = 0 Then
            _errorMessage = "DATA_ERROR.Invoice NOT FOUND>" & oid
            Return Nothing
        End If

        Dim sampleID As String = retString(ds.Tables(0).Rows(0)("SampleID"))
        Dim invcNumber As String = retString(ds.Tables(0).Rows(0)("InvcCode"))
        ' Cast directly from the column, unlike the other fields, which go through retString or
        ' retBoolean.
        Dim invcDate As Date = ds.Tables(0).Rows(0)("InvcDate")
        Dim invcSignS = retString(ds.Tables(0).Rows(0)("InvcSign"))
        Dim CourseType = retString(ds.Tables(0).Rows(0)("CourseType"))
        Dim merchantID = retString(ds.Tables(0).Rows(0)("CmpnID"))
        Dim isGetCodeAfter = retBoolean(ds.Tables(0).Rows(0)("IsGetCodeAfter"))

        ' All three flags are evaluated because Or does not short-circuit. Any one being true
        ' gives the same INVOICE SIGNED message.
        If (retBoolean(ds.Tables(0).Rows(0)("Invc_signed")) Or _
            retBoolean(ds.Tables(0).Rows(0)("Invc_IsDelete")) Or retBoolean(ds.Tables(0).Rows(0)("Invc_Cancel"))) Then
            _errorMessage = "DATA_ERROR.INVOICE SIGNED."
            Return Nothing
        End If

        ' A number-after-signing invoice that already has a non-zero number was numbered by an
        ' earlier attempt. It is rejected unless PaymObjcATypeID is "unlock", in any letter case.
        ' Example: "0000123" gives retNumeric 123, so the check applies.
        If isGetCodeAfter AndAlso Not retNumeric(invcNumber) = 0 Then
            If Not retString(ds.Tables(0).Rows(0)("PaymObjcATypeID")).ToLower = "unlock" Then
                _errorMessage = "DATA_ERROR.INVOICE SIGNED."
                Return Nothing
            End If
        End If

        'nạp và chuẩn bị dữ liệu
        Dim invoice As EInvoiceEx = New EInvoiceEx
        ' LoadInvoice fills the EInvoiceEx from the same dataset; on failure its own errorMessage
        ' is copied here.
        If Not invoice.LoadInvoice(ds) Then
            _errorMessage = invoice.errorMessage
            WriteLogs(False, "SignInvoice | LoadInvoice | " & oid, _errorMessage, CreateLogFile(Util.LogType.ERROR))
            Return Nothing
        End If

        If invoice.MerchantInfo.Norvaria_TaxNumber <> sellerTaxcode Then
            _errorMessage = "DATA_ERROR.Seller taxcode not match vs invoice data"
            WriteLogs(False, "SignInvoice | LoadInvoice | " & oid, _errorMessage, CreateLogFile(Util.LogType.ERROR))
            Return Nothing
        End If

        ' Every length check below runs only for isTT78 invoices. CheckTax is also reused later to
        ' choose the signed date.
        Dim CheckTax = invoice.isTT78

        ' Limits: phone and fax 20, email 50, bank account 30, bank name 400, website 100, buyer
        ' address 400, buyer code 50, buyer phone 20, buyer name 100, buyer bank 400. The first
        ' limit exceeded ends the call with a "DATA_ERROR.INVALID|text" message.
        If CheckTax Then
            If invoice.MerchantInfo.Norvaria_Tel.Length > 20 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Số điện thoại của công ty xuất hóa đơn không được dài hơn 20 kí tự"})
                Return Nothing
            End If

            If invoice.MerchantInfo.Norvaria_Fax.Length > 20 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Số Fax của công ty xuất hóa đơn không được dài hơn 20 kí tự"})
                Return Nothing
            End If

            If invoice.MerchantInfo.Norvaria_MerchantEmail.Length > 50 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Địa chỉ email của công ty xuất hóa đơn không được dài hơn 50 kí tự"})
                Return Nothing
            End If

            ' The format check runs only when an email is present; an empty merchant email passes.
            If invoice.MerchantInfo.Norvaria_MerchantEmail.Length > 0 AndAlso Not IsValidEmailAddress(invoice.MerchantInfo.Norvaria_MerchantEmail) Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Địa chỉ email của công ty xuất hóa đơn không đúng định dạng, vui lòng kiểm tra."})
                Return Nothing
            End If

            If invoice.MerchantInfo.Norvaria_BankNumber.Length > 30 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Số tài khoản ngân hàng của công ty xuất hóa đơn không được dài hơn 30 kí tự"})
                Return Nothing
            End If

            If invoice.MerchantInfo.Norvaria_BankAddress.Length > 400 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Tên ngân hàng của công ty xuất hóa đơn không được dài hơn 400 kí tự"})
                Return Nothing
            End If

            If invoice.MerchantInfo.Norvaria_Website.Length > 100 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Địa chỉ website của công ty xuất hóa đơn không được dài hơn 100 kí tự"})
                Return Nothing
            End If

            If invoice.Norvaria_buyerAddressLine.Length > 400 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Địa chỉ bên mua không được dài hơn 400 kí tự, vui lòng kiểm tra."})
                Return Nothing
            End If

            If invoice.buyerCode.Length > 50 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Mã khách hàng không được dài hơn 50 kí tự, vui lòng kiểm tra."})
                Return Nothing
            End If

            If invoice.Norvaria_buyerPhoneNumber.Length > 20 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Số điện thoại bên mua không được dài hơn 20 kí tự, vui lòng kiểm tra."})
                Return Nothing
            End If

            If invoice.Norvaria_buyerDisplayName.Length > 100 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Họ và tên người mua không được dài hơn 100 kí tự, vui lòng kiểm tra."})
                Return Nothing
            End If

            If invoice.Norvaria_buyerBankNumber.Length > 400 Then
                _errorMessage = "DATA_ERROR." & String.Join("|", New String() {"INVALID", "Thông tin tài khoản ng.hàng người mua không được dài hơn 400 kí tự, vui lòng kiểm tra."})
                Return Nothing
            End If
        End If


        ' Counts as blank when nothing but zeros remains after trimming. "000" becomes "" and is
        ' blank; "0010" becomes "1" and is kept. A blank number is allowed only for IsGetCodeAfter
        ' invoices, which get one allocated here.
        If invcNumber.Trim().Replace("0", "") = "" Then
            If invoice.IsGetCodeAfter Then
                ' Arguments are sampleID, 0, oid and 1 or 0 for IsGetDateAtSignature. The result
                ' row supplies InvcCode, InvcDate and CurrDate. The invoice date is CurrDate when
                ' the date is taken at signature, else InvcDate. The signed date is always
                ' CurrDate.
                Dim ds0 As DataSet = db.SelectQuery("Exec CreateUp_NorvaRiaNumber_SignV2 '" & Replace(sampleID, "'", "''") & "', 0, '" & Replace(oid, "'", "''") & "'," & IIf(invoice.IsGetDateAtSignature, 1, 0), Nothing)
                If Not ds0 Is Nothing AndAlso ds0.Tables.Count > 0 AndAlso ds0.Tables(0).Rows.Count > 0 Then
                    With ds0.Tables(0).Rows(0)
                        invoice.Norvaria_InvcCode = .Item("InvcCode").ToString()
                        If invoice.IsGetDateAtSignature Then
                            invoice.Norvaria_InvcDate = .Item("CurrDate")
                        Else
                            invoice.Norvaria_InvcDate = .Item("InvcDate")
                        End If
                        invoice.Norvaria_InvSignedDate = .Item("CurrDate")
                    End With
                Else
                    _errorMessage = "SYS_ERROR.CreateUp_NorvaRiaNumber_SignV2 FAIL -> " & oid
                    Return Nothing
                End If
            Else
                ' A zero-only number on an invoice that does not get its number after signing is
                ' treated as a configuration error.
                _errorMessage = "CFG_ERROR." & String.Join("|", New String() {"INVALID", "Cấu hình hóa đơn hoặc dữ liệu số hóa đơn không đúng. ERR: InvNumber:000 with not isGetCodeAfter"})
                Return Nothing
            End If
        Else
            ' Already numbered: a TT78 invoice takes the token time (dateNow) as its signed date;
            ' any other invoice reuses its invoice date.
            If CheckTax Then
                invoice.Norvaria_InvSignedDate = dateNow
            Else
                invoice.Norvaria_InvSignedDate = invoice.Norvaria_InvcDate
            End If
        End If

        ' Overrides both branches above. When TT78 applies, the date is not taken at signature and
        ' IsSignDateAsInvDate is set, the signed date becomes the invoice date. This happens even
        ' right after a number was allocated.
        If CheckTax And Not invoice.IsGetDateAtSignature And invoice.IsSignDateAsInvDate Then
            invoice.Norvaria_InvSignedDate = invoice.Norvaria_InvcDate
        End If
        ' The locals are refreshed from the invoice so that the next check sees a newly allocated
        ' number.
        invcNumber = invoice.Norvaria_InvcCode
        invcDate = invoice.Norvaria_InvcDate

        ' No Trim here. A number made only of zeros, returned by the allocation or loaded, stops
        ' the signing.
        If invcNumber.Replace("0", "") = "" Then
            _errorMessage = "SYS_ERROR." & String.Join("|", New String() {"INVALID", "Không thể phát sinh số hóa đơn, vui lòng thử lại hoặc liên hệ bộ phận hỗ trợ."})
            Return Nothing
        End If

        ' Reset first, so only the three MTT sample types below are marked as cash-register
        ' invoices.
        invoice.IsMTT = False
        If invoice.Norvaria_SampleType = EInvoiceEx.InvSampleType.MTT_BHANG Or invoice.Norvaria_SampleType = EInvoiceEx.InvSampleType.MTT_GTGT Or invoice.Norvaria_SampleType = EInvoiceEx.InvSampleType.MTT_VEXE Then
            invoice.IsMTT = True
            ' Returns Nothing on failure after setting _errorMessage, which is why the line below
            ' appends to the message instead of replacing it.
            invoice.MTT_GenCode = Create_MTT_MCCQT(invoice.MerchantInfo.Norvaria_MerchantID, invoice.MaMTT, invoice.Norvaria_SampleName, invoice.Norvaria_SampleID, invoice.Norvaria_InvcDate)
            If invoice.MTT_GenCode Is Nothing Then
                _errorMessage &= vbCrLf & _
                    String.Join("|", New String() {"INVALID", _
                    "Không thể phát sinh mã CQT cho hđ máy tính tiền, vui lòng thử lại hoặc liên hệ bộ phận hỗ trợ."})
                Return Nothing
            Else
                WriteLogs(True, "Create_MTT_MCCQT", invoice.MTT_GenCode & ">>" & oid, CreateLogFile(Util.LogType.INFO))
            End If
        End If
        Return invoice
    End Function

#Region "NORVARIA_Sign"
    ''' <summary>
    ''' Hàm thực hiện ký hóa đơn, truyền vào Oid hóa đơn, token ký và ngày hết hạn 
    ''' của token cần được truyền vào khi gọi hàm ký 1 hóa đơn bị lỗi trước đó.
    ''' </summary>
    ''' <param name="oid"></param>
    ''' <param name="signerToken"></param>
    ''' <param name="invcCode">ByRef parametter for Signer Application</param>
    ''' <param name="invDate">ByRef parametter for Signer Application</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NORVARIA_Sign(oid As String, _
                              ByRef signerToken As SignTokenEx, _
                              Optional ByRef invcCode As String = "", _
                              Optional ByRef invDate As DateTime = Nothing) As Boolean

        ' Returns True on success and False on any failure, with the reason in _errorMessage.
        ' invcCode and invDate are filled as soon as ValidToSign succeeds, so the caller sees them
        ' even if a later step fails.
        If String.IsNullOrWhiteSpace(norvariaConnectionStr) Then
            _errorMessage = "CFG_ERROR.DB Connection string is empty"
            Return False
        End If

        Dim db As DBHelpEx = New DBHelpEx(norvariaConnectionStr, 36000, True)

        ' Cleared before ValidToSign because that method appends to the message on the MTT failure
        ' path.
        _errorMessage = ""
        ' Must run before ValidToSign: the TT78 signed date and the date windows below all use the
        ' token's clock.
        dateNow = signerToken.dateNow

        ' Stays True unless the outer Catch runs; every other failure leaves through an early
        ' Return False.
        Dim Res As Boolean = True
        Dim sampleID As String = "", oldCode As String = "", oldOID As String = "", cmpnID As String = ""
        Dim oldInvcSign As String = "", oldInvcDate As Date = Now, oldSampleID As String = ""
        Dim oldInvcOuter As Boolean = False
        Dim signPath As String = ""
        Dim templatePath As String = Path.Combine(_rootPath, "NORVARIA", "Template")
        Dim RootStoreFolder As String = ""

        Dim IsSignServer As Boolean = False
        Dim IsPriceBeforVAT As Boolean = False
        Dim IsMailServer As Boolean = False
        Dim isGetCodeAfter As Boolean = False
        Dim isModifyData As Boolean = False
        Dim IsSignDateAsInvDate As Boolean = False
        Try
            Dim ds = New DataSet
            Dim invoice As EInvoiceEx = ValidToSign(oid, ds)
            If invoice Is Nothing Then
                Return False
            End If

            cmpnID = invoice.MerchantInfo.Norvaria_MerchantID
            sampleID = invoice.Norvaria_SampleID
            invcCode = invoice.Norvaria_InvcCode
            invDate = invoice.Norvaria_InvcDate

            ' The referenced invoice, the one this invoice adjusts or replaces, is read from the
            ' same getInforVAT row. RefInvcDate is cast directly.
            oldSampleID = retString(ds.Tables(0).Rows(0)("RefInvcSampleID"))
            oldOID = retString(ds.Tables(0).Rows(0)("RefInvcOID"))
            oldCode = retString(ds.Tables(0).Rows(0)("RefInvcCode"))
            oldInvcSign = retString(ds.Tables(0).Rows(0)("RefInvcSign"))
            oldInvcDate = ds.Tables(0).Rows(0)("RefInvcDate")
            oldInvcOuter = retBoolean(ds.Tables(0).Rows(0)("RefInvcOuter"))

            ' Selects the follow-up at the end: 1 to 3 marks the old number as adjusted, 4 cancels
            ' the old invoice, and any other value does nothing.
            Dim oldType As Integer = CInt(retNumeric(ds.Tables(0).Rows(0)("RefInvcType")))
            ' Returns Nothing when the query throws. The filter below then picks this invoice's
            ' sample from the merchant's rows.
            Dim sampleInfoDs = NORVARIA_CheckInfoSample(cmpnID)
            If sampleInfoDs Is Nothing Then
                _errorMessage = "DATA_ERROR.SAMPLE NOT FOUND>>OID: " & oid & " >>CmpnID: " & cmpnID
                WriteLogs(False, "SignInvoice | NORVARIA_SIGN | " & oid, _errorMessage, CreateLogFile(Util.LogType.ERROR))
                Return False
            End If

            'Nếu có thông tin sample thì kiểm tra có dạng ký trên tờ khai hoặc ký trên server hay
            'theo quy ước thì dạng hóa đơn khởi tạo trên server thì sẽ được ký trên server
            'dạng hóa đơn do hệ thống khác khởi tạo sẽ được ký trên Client hoặc hệ thống khác
            sampleInfoDs.DefaultView.RowFilter = "SampleID = '" & sampleID & "'"
            ' The first row matching SampleID wins. isModifyData is true when Now lies between
            ' SystemTest_Frm and SystemTest_End, both ends included. isGetCodeAfter here comes
            ' from the sample table, not from the invoice row.
            If sampleInfoDs.DefaultView.Count > 0 Then
                IsSignServer = retBoolean(sampleInfoDs.DefaultView(0)("IsSignServer"))
                IsMailServer = retBoolean(sampleInfoDs.DefaultView(0)("IsMailServer"))
                IsPriceBeforVAT = retBoolean(sampleInfoDs.DefaultView(0)("IsPriceBeforVAT"))
                isGetCodeAfter = retBoolean(sampleInfoDs.DefaultView(0)("IsGetCodeAfter"))
                isModifyData = IIf(sampleInfoDs.DefaultView(0)("SystemTest_Frm") <= Now And Now <= sampleInfoDs.DefaultView(0)("SystemTest_End"), True, False)
            Else
                _errorMessage = "DATA_ERROR.SAMPLE NOT VALID>>OID: " & oid & " >>CmpnID: " & cmpnID
                WriteLogs(False, "SignInvoice | NORVARIA_SIGN | " & oid, _errorMessage, CreateLogFile(Util.LogType.ERROR))
                Return False
            End If

            Dim TokenExpDate As Date = signerToken.GetNotAfterDate()
            Dim dateStart As Date = signerToken.GetNotBeforeDate()

            ' TimeSpan.Days drops the fraction: 59.9 days left gives 59. An expired token gives
            ' zero or a negative value.
            Dim TokenDayRemain As Integer = TokenExpDate.Subtract(dateNow).Days
            invDate = invoice.Norvaria_InvcDate

            ' The date-window rules apply only to samples that do not get their number after
            ' signing, and only while the token has at least one whole day left. And evaluates
            ' both sides.
            If Not isGetCodeAfter And TokenDayRemain > 0 Then
                Dim signExpireDays As Integer = 60
                Dim allowSignBefore As Boolean = False
                Dim allowSignSpecial As Boolean = False
                Dim sql = "select top(1) SignExp, AllowSignBefore, AllowSignSpecial from NorvaRia_CompanyInfo with(nolock) where MerchantID='" + Replace(cmpnID, "'", "''") + "'"
                Dim acpDs = db.SelectQuery(sql, Nothing).Tables(0)
                ' Without an NorvaRia_CompanyInfo row the defaults apply: 60 days, no signing before
                ' token start, and no special exemption.
                If acpDs.Rows.Count > 0 Then
                    ' Each value is read through the Util converters, so a null column becomes
                    ' that converter's default.
                    signExpireDays = retNumeric(acpDs.Rows(0)("SignExp"))
                    allowSignBefore = retBoolean(acpDs.Rows(0)("AllowSignBefore"))
                    allowSignSpecial = retBoolean(acpDs.Rows(0)("AllowSignSpecial"))
                End If
                'Cấu hình không cho ký trước ngày bắt đầu có hiệu lực của Token
                If invDate.Date < dateStart.Date And Not allowSignBefore Then
                    ' Only the dates are compared. The message has the form "NOT_BEFORE_DATE|token
                    ' start|invoice date", both as dd/MM/yyyy.
                    _errorMessage = String.Join("|", New String() {"NOT_BEFORE_DATE", dateStart.ToString("dd/MM/yyyy"), invDate.ToString("dd/MM/yyyy")})
                    Return False
                End If

                'nếu tồn tại hoá đơn chưa ký nhỏ hơn thời hạn cho phép thì yêu cầu ký trước đó
                If TokenDayRemain < signExpireDays And dateNow.Subtract(invDate).Days < signExpireDays And Not allowSignSpecial Then
                    ''Kiểm tra trong hệ thống, nếu tồn tại hoá đơn chưa ký nhỏ hơn thời hạn cho phép thì yêu cầu ký trước.
                    sql = "exec ExistsNonSignInv_ByDays '" & Replace(cmpnID, "'", "''") & "', " & signExpireDays
                    ' Reached only when the token has fewer days left than signExpireDays, the
                    ' invoice is younger than signExpireDays, and no special exemption is set.
                    ' Example: with 60 days allowed, a token 45 days from expiry and a 10-day-old
                    ' invoice, the procedure is called. A true Valu returns REQUIRED_SIGN_BEFORE
                    ' with dateNow minus 60 days.
                    Dim dtc = db.SelectQuery(sql, Nothing).Tables(0)
                    If retBoolean(dtc.Rows(0)("Valu")) Then
                        _errorMessage = String.Join("|", New String() {"REQUIRED_SIGN_BEFORE", dateNow.AddDays(signExpireDays * -1).ToString("dd/MM/yyyy")})
                        Return False
                    End If
                End If
            End If

            ' Sets a warning without returning. For example, "TOKEN_EXP_WARNING|45" can remain
            ' after a successful sign, while any later failure overwrites it.
            If TokenDayRemain < 120 Then
                'Cảnh báo số ngày hết hạn của token
                _errorMessage = String.Join("|", New Object() {"TOKEN_EXP_WARNING", TokenDayRemain})
            End If

            'Kiểm tra thuộc tính ký trên tờ khai hay không
            Dim IsSignOnForm As Boolean = False
            ' The comparison with "default" is case-sensitive. Any other TypeToken sets
            ' IsSignOnForm, which skips the token-signing branch below.
            If retString(ds.Tables(0).Rows(0)("TypeToken")) <> "default" Then
                IsSignOnForm = True
            End If

            Dim InvXmlFile As String = "", InvSignedXmlFile As String = ""

            Try

                invoice.IsSigned = True

                ' Points the invoice at the shared temp root; the per-run folder is built
                ' separately below.
                invoice.rootStoreFolder = System.IO.Path.Combine(_rootPath, "temp")
                Dim strLogs As String = String.Join("|-", New String() {invoice.Norvaria_SampleID, invoice.Norvaria_InvcCode, invoice.Norvaria_ReferenNo, "Tax", invoice.MerchantInfo.Norvaria_TaxNumber})

                Dim xmlSerial As String = "x"
                Dim xsltSerial As String = "x"

                Dim storeName As String = invoice.CreateStoreName()

                ' Layout is temp\yyyyMMdd\cmpnID\sampleID\storeName_xxxxx. The 5-character random
                ' suffix gives runs with the same storeName separate folders.
                RootStoreFolder = Path.Combine(_rootPath, "temp", Format(Today, "yyyyMMdd"), cmpnID, sampleID)
                RootStoreFolder = Path.Combine(RootStoreFolder, storeName & "_" & RandomString(5, True))
                Directory.CreateDirectory(RootStoreFolder)

                ' The unsigned file is storeName.xml and the signed output is storeNamesigned.xml,
                ' in the same folder.
                InvXmlFile = Path.Combine(RootStoreFolder, storeName & ".xml")
                InvSignedXmlFile = Path.Combine(RootStoreFolder, storeName & "signed.xml")

                ' Writes the unsigned invoice XML in PREPARE status from the templates.
                ' SignXmlFile_Tax later reads this file.
                invoice.CreateXMLData(InvXmlFile, templatePath, EInvoiceEx.InvStatus.PREPARE)

                Dim invToSign = New XmlDocument()
                invToSign.PreserveWhitespace = True
                invToSign.Load(InvXmlFile)

                ' Built from "DLHDon", the tax number without hyphens, the sample name followed by
                ' the sign, and the numeric invoice code, with "-" passed as separator; the result
                ' is lowercased. For example, "0101-123" contributes "0101123" and code "0000123"
                ' contributes 123.
                Dim refID = CreateSlug({"DLHDon", invoice.MerchantInfo.Norvaria_TaxNumber.Replace("-", ""), invoice.Norvaria_SampleName & invoice.Norvaria_InvcSign, retNumeric(invoice.Norvaria_InvcCode)}, "-").ToLower()

                Dim isSigned As Boolean = False
                If IsSignOnForm Then
                Else
                    'try the catch to saving Token info for other invoice
                    Try
                        'save cert info
                        Dim serial = signerToken.GetSerialNumber()
                        ' Blank or Nothing certificate values become "" so that the Replace calls
                        ' in the insert cannot fail. The serial is not normalized.
                        Dim cn = signerToken.GetIssuerCN("")
                        Dim Issuer = signerToken.GetIssuerFull()
                        Dim CRL = signerToken.GetCRLDisPointLink()
                        Dim CrlFull = signerToken.GetCRLDisPointFull()
                        Dim OCSP = signerToken.GetOCSPLink()
                        Dim OcspFull = signerToken.GetOCSPFull()

                        If String.IsNullOrWhiteSpace(cn) Then cn = ""
                        If String.IsNullOrWhiteSpace(Issuer) Then Issuer = ""
                        If String.IsNullOrWhiteSpace(CRL) Then CRL = ""
                        If String.IsNullOrWhiteSpace(CrlFull) Then CrlFull = ""
                        If String.IsNullOrWhiteSpace(OCSP) Then OCSP = ""
                        If String.IsNullOrWhiteSpace(OcspFull) Then OcspFull = ""

                        Dim sqlT = "insert into SignTokenInfo ([CmpnID], [SampleID], [Invccode], [Serial], [CN], [IssuerFull], [CRL], [CRLFull], [OCSP], [OCSPFull], [CrtDate]) " _
                        & " values( '" & Replace(cmpnID, "'", "''") & "', '" & Replace(sampleID, "'", "''") & "', '" & Replace(invoice.Norvaria_InvcCode, "'", "''") & "','" & Replace(serial, "'", "''") _
                        & "','" & cn.Replace("'", "''") _
                        & "','" & Issuer.Replace("'", "''") _
                        & "','" & CRL.Replace("'", "''") _
                        & "','" & CrlFull.Replace("'", "''") _
                        & "','" & OCSP.Replace("'", "''") _
                        & "','" & OcspFull.Replace("'", "''") _
                        & "', getdate() )"
                        ' This audit insert sits in its own Try, so a failure is only logged and
                        ' signing continues.
                        db.ExeQuery(sqlT, Nothing)
                    Catch ex As Exception
                        WriteLogs(False, "NORVARIA_Sign/ SaveTokenInfo", GetExMsg(ex), CreateLogFile(Util.LogType.ERROR))
                    End Try


                    '#1.2017: TT39 so nhieu theo tung hd
                    '#12019 TT office
                    'check báo sai template
                    If invoice.isTT78 Then
                        ' TT78 forces the new tax template. Only new-template invoices can be
                        ' signed here; any other invoice stops with UNSUPPORT INV VERSION.
                        invoice.isNewTaxTemplate = True
                    End If
                    If invoice.isNewTaxTemplate Then
                        ' The date comes from Norvaria_InvSignedDate and the time of day from dateNow,
                        ' without milliseconds. Signed date day 5 and token clock 14:30:07 give
                        ' day 5 at 14:30:07.
                        Dim signDate As New Date(invoice.Norvaria_InvSignedDate.Year, invoice.Norvaria_InvSignedDate.Month, invoice.Norvaria_InvSignedDate.Day, dateNow.Hour, dateNow.Minute, dateNow.Second)

                        ' Signs InvXmlFile as the seller and writes InvSignedXmlFile, using the
                        ' combined date and refID. On failure the token's own message is added to
                        ' the error.
                        isSigned = signerToken.SignXmlFile_Tax(InvXmlFile, SignTokenEx.SignParty.SELLER, InvSignedXmlFile, signDate, refID)
                        If Not isSigned Then
                            _errorMessage = "CFG_ERROR." & String.Join("|", New String() {"INVALID", "LỖI KHI KÝ, VUI LÒNG THỬ LẠI " & vbCrLf & "ERRDETAIL: " & signerToken.message})
                            Return False
                        End If
                    Else
                        _errorMessage = "SYS_ERROR.UNSUPPORT INV VERSION"
                        Return False
                    End If
                End If

                ' The zip is named after the signed XML, its bytes are kept in
                ' Norvaria_InvcContent, and the zip file is deleted right away. The two XML files
                ' are removed at the end.
                Dim zipFile = InvSignedXmlFile.Replace(".xml", ".zip")
                CompressFile(InvSignedXmlFile, zipFile)
                invoice.Norvaria_InvcContent = File.ReadAllBytes(zipFile)
                My.Computer.FileSystem.DeleteFile(zipFile)
                Dim _strSql As String = ""
                Dim strMCCQT = ""
                If invoice.IsMTT Then
                    ' The MCCQT column is written only for cash-register invoices, using the code
                    ' obtained in ValidToSign.
                    strMCCQT = ", MCCQT='" & Replace(invoice.MTT_GenCode, "'", "''") & "'"
                End If
                ' These updates are prepended to the Make_Invoices_Content batch, so they run in
                ' the same command. A failed batch is logged and rethrown by NORVARIA_ContentPublic,
                ' so NORVARIA_Sign returns False.
                _strSql = " Update    Norvaria_Sample_Range set SampleActive = 1 where SampleID = '" & Replace(sampleID, "'", "''") & "' and SampleNo = '" & Replace(invoice.Norvaria_InvcCode, "'", "''") & "'; " & vbCrLf
                ' Marks the invoice signed with the server's time. The statement before it
                ' activates the range row for the invoice's number.
                _strSql &= " Update  Norvaria_Invoices set Invc_signed = 1, Invc_signedDate=getdate() " & strMCCQT & " where OID = '" & Replace(oid, "'", "''") & "'; "


                WriteLogs(True, "SignInvoice | ContentPublic Begin| " & oid, "OK", CreateLogFile(Util.LogType.DEBUG))
                ' An exception from the first batch reaches the Catch below, which returns False
                ' before any mail or old-invoice step runs.
                NORVARIA_ContentPublic(invoice, _strSql, signerToken.GetSerialNumber(), SignInvoice.SignType.SIGN)
                WriteLogs(True, "SignInvoice | ContentPublic End| " & oid, "OK", CreateLogFile(Util.LogType.DEBUG))

                '#20219
                Dim IsNotSendMail As Boolean = False
                ' TT78 invoices whose sign starts with "C" are never mailed automatically; every
                ' other invoice uses the sample's IsCustomSendMail flag. Mail is queued as request
                ' 2 only when the buyer email is valid.
                If invoice.Norvaria_InvcSign.StartsWith("C") AndAlso invoice.isTT78 Then IsNotSendMail = True Else IsNotSendMail = IsNoAutoSendMail(invoice.Norvaria_SampleID)
                If Not IsNotSendMail AndAlso IsValidEmailAddress(invoice.Norvaria_buyerEmail) Then RequestToServer(oid, 2, False, cmpnID, sampleID, "GarlaRen")
                Select Case oldType
                    Case 1, 2, 3
                        WriteLogs(False, "SignInvoice | SignInvoice | " & oid, "DIEU CHINH (CHI CAN GHI CHÚ VÀO HÓA ĐƠN CŨ (SampleRange) ĐỂ PHỤC VỤ LẤY BÁO CÁO)", CreateLogFile(Util.LogType.INFO))
                        If Not oldInvcOuter Then
                            ' Appends this number to InvcDC_By with a ";" separator: an existing
                            ' "0000010" plus "0000015" gives "0000010;0000015". Skipped when
                            ' RefInvcOuter is set.
                            Dim sqlByCode = "Update Norvaria_Sample_Range set SampleActive = 1, Invc_IsDC = 1, InvcDC_By= Case when Isnull(InvcDC_By, '') <> '' then  InvcDC_By + ';' else '' end  + '" & Replace(invcCode, "'", "''") & "' where SampleID = '" & Replace(oldSampleID, "'", "''") & "' and SampleNo = '" & Replace(oldCode, "'", "''") & "'" & vbCr
                            db.ExeQuery(sqlByCode, Nothing)
                        End If
                    Case 4
                        WriteLogs(False, "SignInvoice | SignInvoice | " & oid, "YEU CAU HUY HD CŨ (BỊ HÓA DON HIEN TAI THAY THẾ)", CreateLogFile(Util.LogType.INFO))
                        ' Reads the old invoice's sample to find out whether it is TT78.
                        Dim dss = db.SelectQuery("exec GetSample_ByOID '" & Replace(oldOID, "'", "''") & "'", Nothing)
                        If dss.Tables(0).Rows.Count > 0 Then
                            If 1 Or retBoolean(dss.Tables(0).Rows(0)("isTT78")) Then
                                If Not oldInvcOuter Then
                                    ' Flags the old invoice deleted with a cancel date. A server
                                    ' request for it is queued only when its sample is TT78.
                                    Dim sql = "update Norvaria_Invoices set Invc_IsDelete=1, Invc_CancelDate=getdate() where oid='" & Replace(oldOID, "'", "''") & "';"
                                    db.ExeQuery(sql, Nothing)
                                    If retBoolean(dss.Tables(0).Rows(0)("isTT78")) Then RequestToServer(oldOID, 2, False, cmpnID, oldSampleID)
                                End If
                            End If
                        End If
                End Select

            Catch ex As Exception
                ' Covers every step from building the folder onward. The early Returns and this
                ' Catch leave both temp files in place, because deletion happens only after this
                ' block.
                WriteLogs(False, "SignInvoice | SignInvoice | " & oid, ex.Message, CreateLogFile(Util.LogType.ERROR))
                _errorMessage = ex.Message
                Return False
            End Try

            'Delete temp files
            'delete temp xml after signed
            Try
                ' A failed delete is only logged; the sign still counts as completed.
                System.IO.File.Delete(InvSignedXmlFile)
                System.IO.File.Delete(InvXmlFile)
            Catch ex As Exception
                WriteLogs(False, "norsavanApplication|NORVARIA_Sign", "LỖI XÓA FILE TẠM SAU KHI KÝ" & ex.ToString, CreateLogFile(Util.LogType.ERROR))
            End Try

            'hoàn tất ký số hóa đơn
            '--------------------------------
            Res = True

            WriteLogs(False, "SignInvoice|NORVARIA_Sign", "SIGN COMPLETED>" & oid, CreateLogFile(Util.LogType.INFO))
        Catch ex As Exception
            ' Catches failures outside the inner block, such as a missing Ref* column or a failed
            ' window query, and turns them into False.
            _errorMessage = GetExMsg(ex)
            WriteLogs(False, "SignInvoice|NORVARIA_Sign", _errorMessage, CreateLogFile(Util.LogType.ERROR))
            Res = False
        End Try
        Return Res
    End Function

#End Region
    ''' <summary>
    ''' Returns the first table of NORVARIA_CheckInfoSample for the merchant, or Nothing if the call
    ''' throws. An empty table is returned as is and handled by the caller's filter.
    ''' </summary>
    Private Function NORVARIA_CheckInfoSample(MerchantID As String) As DataTable
        Dim dt = New DataTable
        Dim sqlQuery = "Exec NORVARIA_CheckInfoSample '" & Replace(MerchantID, "'", "''") & "'"
        Dim db As DBHelpEx = New DBHelpEx(norvariaConnectionStr, 36000, True)

        Try
            dt = db.SelectQuery(sqlQuery, Nothing).Tables(0)
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' The date is sent as yyyy/MM/dd. A code is returned only when ResultMessage equals "OK", in
    ''' any letter case. Otherwise, or when no row comes back, _errorMessage gets a SYS_ERROR
    ''' message and Nothing is returned.
    ''' </summary>
    Private Function Create_MTT_MCCQT(cmpnID As String, MaMTT As String, invSampleName As String, sampleID As String, invcDate As Date) As String
        Dim db = New DBHelpEx(norvariaConnectionStr, 36000, True)
        Dim sqlQuery = "Exec Norvaria_Sample_RangeMTT_GetOne '" & Replace(cmpnID, "'", "''") & "','" & Replace(MaMTT, "'", "''") & "', '" & invcDate.ToString("yyyy/MM/dd") & "', '" & Replace(invSampleName, "'", "''") & "','" & Replace(sampleID, "'", "''") & "';"
        Dim dt = db.SelectQuery(sqlQuery, Nothing).Tables(0)
        If dt.Rows.Count > 0 Then
            If retString(dt.Rows(0)("ResultMessage")).ToUpper = "OK" Then
                Return retString(dt.Rows(0)("MCCQT"))
            Else
                _errorMessage = "SYS_ERROR." & retString(dt.Rows(0)("ResultMessage"))
                WriteLogs(False, "Norvaria_Sample_RangeMTT_GetOne", _errorMessage, CreateLogFile(Util.LogType.ERROR))
            End If
        Else
            _errorMessage = "SYS_ERROR.Norvaria_Sample_RangeMTT_GetOne->RS Empty"
            WriteLogs(False, "Norvaria_Sample_RangeMTT_GetOne", _errorMessage, CreateLogFile(Util.LogType.ERROR))
        End If
        Return Nothing
    End Function
#Region "Sub Method"
    Public Enum SignType
        SIGN = 0
        CONVERT = 1
        CANCEL = 2
    End Enum
#End Region

#Region "Private FX"
#Region "Save Invoices"
    ''' <summary>
    ''' Two steps run here, each in its own Try. A failure in the first is logged and rethrown, so
    ''' the second is skipped; a failure in the second is only logged.
    ''' </summary>
    Private Sub NORVARIA_ContentPublic(invoice As EInvoiceEx, Optional _strSql As String = "", _
                                   Optional tokenSerial As String = "", _
                                   Optional signKind As SignType = SignType.SIGN)
        Dim [type] As String = "sign"
        Select Case signKind
            Case SignType.CANCEL
                [type] = "cancel"
            Case SignType.CONVERT
                [type] = "convert"
            Case SignType.SIGN
                [type] = "sign"
        End Select
        Dim db = New DBHelpEx(norvariaConnectionStr, 36000, True)
        Dim ver = System.Reflection.Assembly.GetEntryAssembly.GetName.Version.ToString()
        Dim SignBy As String = "signdll_" + ver
        Try
            ' The caller's update statements come first in the same text command, followed by
            ' Make_Invoices_Content. The four NText parameters are sent as DBNull, and
            ' @InvcContent carries the zipped signed XML.
            _strSql += vbCrLf & " Exec Make_Invoices_Content @CmpnID,@OID,@InvcCode, @InvcSign, @InvcDate, @ReferenceID, @CustomerID,"
            _strSql += " @InvcXml,"
            _strSql += " @InvcXslt,"
            _strSql += " @InvcHtml,"
            _strSql += " @InvcPdf,"
            _strSql += " @SampleID,"
            _strSql += " @InvcContent,"
            _strSql += " @TokenSerial,"
            _strSql += " @SignBy,"
            _strSql += " @SignType ;"

            db.ExeQuery(_strSql, New List(Of System.Data.SqlClient.SqlParameter) From
                          {db.CreateSqlParam("@CmpnID", SqlDbType.VarChar, 10, invoice.MerchantInfo.Norvaria_MerchantID),
                            db.CreateSqlParam("@OID", SqlDbType.VarChar, 50, invoice.OID),
                            db.CreateSqlParam("@InvcCode", SqlDbType.VarChar, 20, invoice.Norvaria_InvcCode),
                            db.CreateSqlParam("@InvcSign", SqlDbType.VarChar, 20, invoice.Norvaria_InvcSign),
                            db.CreateSqlParam("@InvcDate", SqlDbType.Date, -1, invoice.Norvaria_InvcDate),
                            db.CreateSqlParam("@ReferenceID", SqlDbType.VarChar, 120, invoice.Norvaria_ReferenNo),
                            db.CreateSqlParam("@CustomerID", SqlDbType.VarChar, 20, invoice.buyerCsID),
                            db.CreateSqlParam("@InvcXml", SqlDbType.NText, -1, DBNull.Value),
                            db.CreateSqlParam("@InvcXslt", SqlDbType.NText, -1, DBNull.Value),
                            db.CreateSqlParam("@InvcHtml", SqlDbType.NText, -1, DBNull.Value),
                            db.CreateSqlParam("@InvcPdf", SqlDbType.NText, -1, DBNull.Value),
                            db.CreateSqlParam("@SampleID", SqlDbType.VarChar, 10, invoice.Norvaria_SampleID),
                            db.CreateSqlParam("@InvcContent", SqlDbType.VarBinary, -1, invoice.Norvaria_InvcContent),
                            db.CreateSqlParam("@TokenSerial", SqlDbType.VarChar, 120, tokenSerial),
                        db.CreateSqlParam("@SignBy", SqlDbType.VarChar, 20, SignBy),
                         db.CreateSqlParam("@SignType", SqlDbType.VarChar, 20, [type])
                          }, CommandType.Text)
        Catch ex As Exception
            WriteLogs(False, "NORVARIA_ContentPublic", invoice.OID & "-> FAIL" + vbCrLf + ex.Message, CreateLogFile(Util.LogType.ERROR))
            Throw
        End Try


        Try
            _strSql = " exec [InsertNorvariaPulic] @CustomerID,"
            _strSql += vbCrLf & "@CmpnKey, @CmpnID, "
            _strSql += vbCrLf & "@CsName, "
            _strSql += vbCrLf & "@InvcDate, @InvcSign, "
            _strSql += vbCrLf & "@InvcCode, @LinkHtml, "
            _strSql += vbCrLf & "@PrivateCode ,"

            _strSql += vbCrLf & "@InvcHtml ,@InvcXml ,@InvcXslt , "
            _strSql += vbCrLf & "@SampleID ,@ReferenceID ,"
            _strSql += vbCrLf & "@InvcContent ;"

            ' Starts from the trimmed display name and adds the legal name when that is non-empty
            ' and different. "X" and "Y Ltd" give "X Y Ltd"; an empty display name gives "Y Ltd";
            ' a legal name equal to the display name changes nothing.
            Dim CsName As String = invoice.Norvaria_buyerDisplayName.Trim()

            If Not invoice.Norvaria_buyerLegalName.Trim() = "" And Not invoice.Norvaria_buyerLegalName.Trim() = CsName Then
                CsName = IIf(Not CsName = "", (CsName & " " & invoice.Norvaria_buyerLegalName), invoice.Norvaria_buyerLegalName)
            End If

            ' The same helper is switched to NorsavanControlNORVARIA only after the first batch, so that
            ' batch runs on norvariaConnectionStr.
            db.ChangeConnectDB("NorsavanControlNORVARIA")
            ' Here @CustomerID is the buyer's tax code, while the first batch sends buyerCsID. The
            ' invoice date goes as "yyyy-MM-dd" text.
            db.ExeQuery(_strSql, New List(Of System.Data.SqlClient.SqlParameter) From
                          {db.CreateSqlParam("@CustomerID", SqlDbType.VarChar, 20, invoice.Norvaria_buyerTaxCode),
                          db.CreateSqlParam("@CmpnKey", SqlDbType.VarChar, 50, invoice.MerchantInfo.Norvaria_CmpnKey),
                          db.CreateSqlParam("@CmpnID", SqlDbType.VarChar, 20, invoice.MerchantInfo.Norvaria_MerchantID),
                          db.CreateSqlParam("@CsName", SqlDbType.NVarChar, 400, CsName),
                          db.CreateSqlParam("@InvcDate", SqlDbType.VarChar, 10, Format(invoice.Norvaria_InvcDate, "yyyy-MM-dd")),
                          db.CreateSqlParam("@InvcSign", SqlDbType.VarChar, 20, invoice.Norvaria_InvcSign),
                          db.CreateSqlParam("@InvcCode", SqlDbType.VarChar, 20, invoice.Norvaria_InvcCode),
                     db.CreateSqlParam("@LinkHtml", SqlDbType.VarChar, 250, ""),
                      db.CreateSqlParam("@PrivateCode", SqlDbType.VarChar, 50, invoice.PrivateCode),
                       db.CreateSqlParam("@InvcHtml", SqlDbType.NText, -1, DBNull.Value),
                        db.CreateSqlParam("@InvcXml", SqlDbType.NText, -1, DBNull.Value),
                         db.CreateSqlParam("@InvcXslt", SqlDbType.NText, -1, DBNull.Value),
                                  db.CreateSqlParam("@SampleID", SqlDbType.VarChar, 20, invoice.Norvaria_SampleID),
                          db.CreateSqlParam("@ReferenceID", SqlDbType.VarChar, 50, invoice.Norvaria_ReferenNo),
                           db.CreateSqlParam("@InvcContent", SqlDbType.VarBinary, -1, invoice.Norvaria_InvcContent)
                          }, CommandType.Text)
        Catch ex As Exception
            WriteLogs(False, "NORVARIA_ContentPublic", invoice.OID & "-> FAIL" + vbCrLf + ex.Message, CreateLogFile(Util.LogType.ERROR))
        End Try
    End Sub


#End Region

#End Region
    ''' <summary>
    ''' Reads IsCustomSendMail for the sample. With no row the result is False, so automatic mail
    ''' stays allowed.
    ''' </summary>
    Private Function IsNoAutoSendMail(sampleID As String) As Boolean

        Dim sqlQuery = "Select IsCustomSendMail Valu from NorvaRia_Samples_ByCompanyinfo with(nolock) where SampleID='" + Replace(sampleID, "'", "''") + "'"
        Dim db As DBHelpEx = New DBHelpEx(norvariaConnectionStr, 36000, True)

        Dim dt As DataTable = db.SelectQuery(sqlQuery, Nothing).Tables(0)
        If dt.Rows.Count = 0 Then Return False
        Return retBoolean(dt.Rows(0)("Valu"))

    End Function

    ''' <summary>
    ''' Queues an Norvaria_Request row, stamped with the SQL Server HOST_NAME(). If the first result
    ''' table has rows, nothing is queued. If only the second has rows, only Valu 2 is queued.
    ''' Otherwise any Valu is queued.
    ''' </summary>
    Public Sub RequestToServer(ByVal OID As String, ByVal Valu As Integer, Optional IsSignAll As Boolean = False, Optional ByVal CmpnID As String = "", Optional ByVal SampleID As String = "", Optional Crt_User As String = "")
        ' getinfo_Request_Server must return at least two result sets: table 1 is read whenever
        ' table 0 is empty.
        Dim db As DBHelpEx = New DBHelpEx(norvariaConnectionStr, 36000, True)
        ' Valu is sent as a quoted literal, for example '2', and is left to the procedure to
        ' convert.
        Dim sqlQuery = "EXEC getinfo_Request_Server '" & Replace(OID, "'", "''") & "', '" & Valu & "'"
        Dim ds As DataSet = db.SelectQuery(sqlQuery, Nothing)
        If ds.Tables(0).Rows.Count > 0 Then 'Kết thúc ký
        ElseIf ds.Tables(1).Rows.Count > 0 Then 'Kết thúc ký. Không insert lệnh hủy trên server bình thường
            If Valu = 2 Then
                sqlQuery = "insert into  Norvaria_Request(OID, ValuExc, CmpnID, SampleID, Crt_User, HostName) values('" & Replace(OID, "'", "''") & "', " & Valu & ",'" & Replace(CmpnID, "'", "''") & "','" & Replace(SampleID, "'", "''") & "','" & Replace(Crt_User, "'", "''") & "', HOST_NAME())"
                db.ExeQuery(sqlQuery, Nothing)
            End If
        Else 'Tiếp tục ký
            sqlQuery = "insert into  Norvaria_Request(OID, ValuExc, CmpnID, SampleID, Crt_User, HostName) values('" & Replace(OID, "'", "''") & "', " & Valu & ",'" & Replace(CmpnID, "'", "''") & "','" & Replace(SampleID, "'", "''") & "','" & Replace(Crt_User, "'", "''") & "', HOST_NAME())"
            db.ExeQuery(sqlQuery, Nothing)
        End If
    End Sub
End Class
