' Holds the full state of one electronic invoice as public, mutable fields: currency and template
' settings, invoice numbering and dates, buyer details, totals kept as strings, item, fee and
' tax-breakdown lists, delivery and adjustment data, and FTP and mail configuration objects. No
' constructor logic runs beyond field initializers, so every value is a literal default, a freshly
' constructed helper object, or the type's default. A few private fields hold working values, and
' GetErrorMessage returns the errorMessage field.
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.Runtime.InteropServices.ComTypes
Imports Newtonsoft.Json

Partial Public Class EInvoiceEx

#Region "Main-Properties"
    ''' <summary>
    ''' A new instance starts as a GTKT sample in VND with the đồng unit and zero decimal places,
    ''' and keeps these until a caller overrides them.
    ''' </summary>
    Public Norvaria_SampleType As InvSampleType = InvSampleType.GTKT
    Public Norvaria_MoneyType As String = "VND"
    ''' <summary>
    ''' Rate, note and sub-unit start as empty strings rather than Nothing, so string operations on
    ''' them need no null check unless a caller assigns Nothing.
    ''' </summary>
    Public Norvaria_MoneyRate As String = ""
    Public Norvaria_MoneyTypeNote As String = ""
    Public Norvaria_descrip As String = ""
    Public Norvaria_MoneyUnit As String = "đồng"
    Public Norvaria_MoneySubUnit As String = ""
    Public Norvaria_MoneyDecimalNo As Short = 0
    Public Norvaria_XsltFile As String
    Public Norvaria_LogoBase64 As String = ""
    Public Norvaria_BackgroundBase64 As String = ""

    Public Norvaria_InvcSign As String = "" 'Ký hiệu hóa đơn
    Public Norvaria_InvcCode As String = "" 'Invoice No - Số hóa đơn
    ''' <summary>
    ''' Set to Now when the instance is created, so an invoice built now and used later still
    ''' carries its construction time unless reassigned.
    ''' </summary>
    Public Norvaria_InvcDate As DateTime = Now
    ''' <summary>
    ''' This field has no initializer, like the other Date fields without one, so it starts at
    ''' DateTime.MinValue until assigned.
    ''' </summary>
    Public Norvaria_InvSignedDate As DateTime
    Public Norvaria_InvSignedAndInvCode As String = ""
    Public Norvaria_InvCancelDate As Date
    Public Norvaria_DeleteInvc_No As String = ""
    Public Norvaria_invoiceAppRecordId As String = ""
    Public Norvaria_invoiceIssuedDate As String = ""
    Public Norvaria_signedDate As String = ""
    Public Norvaria_submittedDate As String = ""
    ''' <summary>
    ''' Totals, percentages and amounts are stored as strings, so any arithmetic needs parsing
    ''' first, and an empty string means the value has not been set.
    ''' </summary>
    Public Norvaria_InvcTotal As String = ""
    Public Norvaria_InvcFrm As String = ""
    Public Norvaria_InvcEnd As String = ""
    Public Norvaria_vatPercentage As String = ""
    Public Norvaria_vatTaxableAmount As String = ""
    Public Norvaria_vatTaxAmount As String = ""
    Public Norvaria_TotalVATAmount As String = ""
    Public Norvaria_totalAmountWithoutVAT As String = ""
    Public Norvaria_totalAmountWithVAT As String = ""
    Public Norvaria_totalAmountWithVATInWords As String = ""
    Public Norvaria_readAmountWithVATInWordsENG As String = ""
    Public Norvaria_DiscountAmt As String = ""
    Public Norvaria_isDiscountAmtPos As String = ""
    Public Norvaria_ExcTaxPercent As String = ""
    Public Norvaria_ExcTaxAmnt As String = ""
    Public Norvaria_ServiceChargePercent As String = ""
    Public Norvaria_ServiceChargeAmnt As String = ""
    Public Norvaria_userDefines As String = ""
    Public Norvaria_systemCode As String = ""
    Public Norvaria_qrCodeData As String = ""
    Public Norvaria_buyerDisplayName As String = ""
    Public Norvaria_buyerLegalName As String = ""
    Public buyerCsID As String = ""
    Public Norvaria_buyerTaxCode As String = ""
    Public Norvaria_buyerAddressLine As String = ""
    Public Norvaria_buyerPhoneNumber As String = ""
    Public Norvaria_buyerEmail As String = ""

    Public Norvaria_buyerBankNumber As String = ""
    Public Norvaria_buyerBankInfo As String = ""
    Public Norvaria_RegionCus As String = ""
    Public Norvaria_SampleCode As String = ""
    Public Norvaria_SampleID As String = ""
    Public Norvaria_SampleName As String = ""
    Public Norvaria_InvoiceHtml As String = ""
    Public Norvaria_InvoiceXslt As String = ""
    Public Norvaria_InvoiceXml As String = ""
    Public Norvaria_PdfToView As String = ""

    ''' <summary>
    ''' These two fields are declared without an As clause, so they are typed Object and start as
    ''' Nothing, and member access on them is resolved at run time.
    ''' </summary>
    Public Norvaria_InvcContent = Nothing
    Public Norvaria_InvcContent_ByCus = Nothing
    Public Norvaria_ReferenNo As String = ""
    Public Norvaria_ReferenDate As String = ""
    Public Norvaria_ContractNo As String = ""
    Public Norvaria_ContractDate As String = ""
    Public Norvaria_paymentMethodName As String = ""
    'fields for merchant
    Public PaymentTerm1 As String = "" 'Thời hạn thanh toán 1
    Public PaymentTerm2 As String = "" 'Thời hạn thanh toán 2
    ''' <summary>
    ''' This object is created eagerly, as are ftpConfig and sendMailConfig, so none of them is
    ''' Nothing on a new instance.
    ''' </summary>
    Public MerchantInfo As EInvoiceMerchantInfo = New EInvoiceMerchantInfo
    Public Norvaria_Note As String = ""
    Public Norvaria_Remarks As String = ""
    ''' <summary>
    ''' These three lists and otherInfo_List start as Nothing, not empty, so a caller must assign a
    ''' List before adding entries and readers must check for Nothing.
    ''' </summary>
    Public Norvaria_Items_List As List(Of InvItem) = Nothing
    Public Norvaria_Fees_List As List(Of InvFee) = Nothing
    Public Norvaria_TaxBreak_List As List(Of InvTaxBreak) = Nothing

    Public Norvaria_IsPriceBeforVAT As Boolean = True
    Public IsGetCodeAfter As Boolean = False
    Public IsViewForCodeAfter As Boolean = False
    Public Norvaria_IsSignServer As Boolean = True
    Public Norvaria_IsMailServer As Boolean = True
    Public FileName As String = ""
    Public Norvaria_FileNameHtml As String = ""
    Public IsViewSample As Boolean = False
    Public IsSigned As Boolean = False
    Public Norvaria_IsNORSAVAN As Boolean = False
    Public IsSignedDataErr As Boolean = False

    ''' <summary>
    ''' The FTP settings object exists from the start but holds three empty strings until it is
    ''' replaced or filled.
    ''' </summary>
    Public ftpConfig As EInvoiceFtpConfig = New EInvoiceFtpConfig("", "", "")
    Public sendMailConfig As EInvoiceSendMailConfig = New EInvoiceSendMailConfig

    Public Norvaria_PublicAddress As String = ""
#End Region

#Region "Additional-Properties"

    ''' <summary>
    ''' New instances start at InvStatus.RAW with AdjType.NONE and an adjustment source of 0.
    ''' </summary>
    Public status As InvStatus = InvStatus.RAW
    Public Norvaria_newInvoice As String = ""
    Public Norvaria_adjustmentType As AdjType = AdjType.NONE
    Public Norvaria_adjustmentSource As Integer = 0
    Public Norvaria_originalInvoice As String = ""
    Public Norvaria_originalInvoiceSign As String = ""
    Public Norvaria_originalInvoiceSample As String = ""
    Public Norvaria_originalInvoiceDate As String = ""
    Public Norvaria_originalInvoiceDateDate As Date
    ''' <summary>
    ''' This field defaults to 1, unlike adjustmentSource and adjTypeNumber, which default to 0.
    ''' </summary>
    Public RefInvcTypeNumber As Integer = 1
    Public OID As String = ""
    Public oldCreate_Date As Date
    Public PrivateCode As String = ""
    Public course As String = ""
    Public courseType As String = ""
    Public billDetail As String = ""
    Public isNotDataSystem As Boolean = False
    Public staffSeller As String = ""
    Public staffShipper As String = ""
    Public addressShipping As String = ""
    Public buyerCode As String = ""
    Public otherField1 As String = ""
    Public IsItemDC As Boolean = False

    Public deliverOrder As String = ""
    Public deliverDate As Date
    Public courseDate As Date
    Public vatNone As String = ""
    Public isTeleSale As Boolean = False
    Public totalQtty As String = ""
    Public contractNo As String = ""
    Public contractDate As Date
    Public dateNow As DateTime

    Public Beltetor_numberOrder As String = ""
    Public Beltetor_truck As String = ""
    Public Beltetor_plantName As String = ""
    Public Beltetor_plantAddress As String = ""
    Public Beltetor_shipToCustomer As String = ""
    Public Beltetor_billingDoc As String = ""
    Public Beltetor_SubTtQt As String = ""

    Public otherInfo_List As List(Of InvOtherInfor) = Nothing

    Public isDiscoutVAT406 As Boolean = False 'Mac dinh kmai la ko tinh thue
    Public isTT78 As Boolean = False

    Public IsGetDateAtSignature As Boolean = False 'Mac dinh lay ngay tren server - lay ky la false, lay ngay luc app gui GetCode la true
    Public maHoSoCapMa As String = ""
    Public isMultiTax As Boolean = False
    Public IsDiscoutVAT152022 As Boolean = False
    Public DscnAmntVAT152022 As String = ""
    Public buyerReceivingAddress As String = ""

    Public IsPTQ As Boolean = False
    Public IsRefundInv As Boolean = False
    Public IsSignDateAsInvDate As Boolean = False

    Public ShowFullDetail As Boolean = False
    Public ShowNoneDetail As Boolean = False
    Public MTT_GenCode As String = ""
    Public MaMTT As String = ""
    Public IsMTT As Boolean = False
    Public invStatusNum As Short = 0

    Public totalFeeAmount As String = ""
    Public providerTaxcode As String = ""
    Public providerCode As String = ""
    Public publicURL As String = ""
    Public isNewTaxTemplate As Boolean = False
    Public isAdjustInfo As Boolean = False
    Public adjTypeNumber As Short = 0
    Public rootStoreFolder As String = ""
    Public errorMessage As String = ""
#End Region
    ''' <summary>
    ''' New String(10) sets the upper bound, not the length, so the array has 11 slots (indices 0
    ''' through 10), each initially Nothing.
    ''' </summary>
    Dim MangChuSo() As String = New String(10) {}
    ''' <summary>
    ''' These fields are declared with Dim at class level, so they are private to each instance, and
    ''' because they have no initializer both start as Nothing.
    ''' </summary>
    Dim tu_bon As String
    Dim StrSo As String
    ''' <summary>
    ''' This is a per-instance Double, not a Const, so it holds 1.0E-13 only until something
    ''' reassigns it.
    ''' </summary>
    Dim soCongthem As Double = 1.0E-13

    ''' <summary>
    ''' Returns errorMessage unchanged, which is an empty string on a fresh instance; because the
    ''' field is also Public, it can be read or overwritten directly as well.
    ''' </summary>
    Public Function GetErrorMessage() As String
        Return errorMessage
    End Function
End Class
