' Builds an invoice XML file by filling a text template, loaded from a folder, with values held on
' this partial EInvoiceEx object, then saving the result to a given path. Scalar fields are
' substituted into @name@ placeholders, while the item, tax-rate and fee blocks are rebuilt from
' lists by the CreateItemsXMLTag_Tax, CreateTaxBreakXMLTag_Tax and CreateFeeXMLTag_Tax helpers.
' The finished string is parsed as XML before saving, so a template left malformed by the
' substitutions is reported as failure. Some total properties are also rewritten on the object
' while the XML is built.
Imports System.Windows.Forms
Imports System.Xml
Imports System.Web
Imports System.IO
Imports System.Collections.Generic
Imports [Select].Pdf

Partial Public Class EInvoiceEx



    ''' <summary>
    ''' Returns True only when the XML was written to saveTo. On any exception it stores the message
    ''' in errorMessage and returns False. The passed status decides the issue date, the status
    ''' number and the conversion fields; PREPARE is swapped for the object's own status part way
    ''' through.
    ''' </summary>
    Public Function CreateXmlData_Tax(ByVal saveTo As String, ByVal folderTemplate As String, ByVal Optional status As InvStatus = InvStatus.RAW, Optional ByVal fixedStatusValue As String = "") As Boolean
        Try
            Dim data = GetXmlDataTemplate(folderTemplate)
            If data Is Nothing Then
                ' A missing template is the one failure that is also logged. Nothing is replaced
                ' or written in that case.
                Me.errorMessage = "Missing XMl Template file."
                Util.WriteLogs(False, "CreateXmlData_Tax", Me.errorMessage, Util.CreateLogFile(Util.LogType.ERROR), True)
                Return False
            End If

            ' Default invoice title; the Select below swaps it for the three sample types it
            ' names, and any other type keeps this one.
            Dim InvName As String = "HÓA ĐƠN GIÁ TRỊ GIA TĂNG"

            Select Case Norvaria_SampleType
                Case InvSampleType.XKNB
                    InvName = "PHIẾU XUẤT KHO KIÊM VẬN CHUYỂN NỘI BỘ"
                Case InvSampleType.GTTT
                    InvName = "HÓA ĐƠN BÁN HÀNG"
                Case InvSampleType.HGDL
                    InvName = "PHIẾU XUẤT KHO HÀNG GỬI BÁN ĐẠI LÝ"
            End Select

            data = data.Replace("@referenceNo@", xmlInner(Norvaria_ReferenNo, False))

            data = data.Replace("@invoiceName@", xmlInner(InvName, False))
            data = data.Replace("@templateCode@", xmlInner(Norvaria_SampleName, False))
            data = data.Replace("@invoiceSeries@", xmlInner(Norvaria_InvcSign, False))
            data = data.Replace("@invoiceNumber@", xmlInner(Norvaria_InvcCode, False))

            ' In VB, And binds tighter than Or, so the zeroed date applies to a SAMPLE status, or
            ' to an unsigned invoice whose code is fetched later. The check runs before PREPARE is
            ' replaced, so a PREPARE call never takes the SAMPLE branch here.
            Dim strNgayLap As String = Norvaria_InvcDate.ToString("yyyy-MM-ddTHH:mm:ss")
            If status = InvStatus.SAMPLE Or Me.IsSigned = False And Me.IsGetCodeAfter = True Then
                strNgayLap = "0000-00-00T00:00:00"
            End If
            data = data.Replace("@invoiceIssuedDate@", xmlInner(strNgayLap, False))

            If status = InvStatus.PREPARE Then
                status = Me.status
            End If

            ' Status number: 7 for canceled or deleted. Otherwise it follows the adjustment type:
            ' 5 adjusted, 3 changed, 9 for ADJUST_DSCN, and 1 for anything else. Cancellation wins
            ' over the adjustment type.
            Dim numStatus As Int16 = 1
            If status = InvStatus.CANCELED Or status = InvStatus.DELETED Then
                numStatus = 7
            Else
                If (Norvaria_adjustmentType = AdjType.ADJUSTED) Then
                    numStatus = 5
                ElseIf Norvaria_adjustmentType = AdjType.CHANGED Then
                    numStatus = 3
                ElseIf Norvaria_adjustmentType = AdjType.ADJUST_DSCN Then
                    numStatus = 9
                End If
            End If

            data = data.Replace("@numStatus@", numStatus.ToString())

            data = data.Replace("@currencyCode@", Norvaria_MoneyType)
            data = data.Replace("@ExchangeRate@", Norvaria_MoneyRate)
            data = data.Replace("@moneyTypeNote@", xmlInner(Norvaria_MoneyTypeNote, False))
            data = data.Replace("@descrip@", xmlInner(Norvaria_MoneyTypeNote, False))
            'Tuong tu nhu hoa don dieu chinh:
            If (numStatus = 5 Or numStatus = 9) Then
                ' Statuses 5 and 9 fill the DC set of original-invoice fields and status 3 fills
                ' the TT set. Dashes in the original sample become slashes, so "01-GTKT" is
                ' written as "01/GTKT".
                data = data.Replace("@orgDCInvDate@", xmlInner(Norvaria_originalInvoiceDateDate.ToString("yyyy-MM-ddTHH:mm:ss"), False))
                data = data.Replace("@orgDCInvSample@", xmlInner(Norvaria_originalInvoiceSample.Replace("-", "/"), False))
                data = data.Replace("@orgDCInvSign@", xmlInner(Norvaria_originalInvoiceSign, False))
                data = data.Replace("@orgDCInvCode@", xmlInner(Norvaria_originalInvoice, False))
            ElseIf (numStatus = 3) Then
                data = data.Replace("@orgTTInvDate@", xmlInner(Norvaria_originalInvoiceDateDate.ToString("yyyy-MM-ddTHH:mm:ss"), False))
                data = data.Replace("@orgTTInvSample@", xmlInner(Norvaria_originalInvoiceSample.Replace("-", "/"), False))
                data = data.Replace("@orgTTInvSign@", xmlInner(Norvaria_originalInvoiceSign, False))
                data = data.Replace("@orgTTInvCode@", xmlInner(Norvaria_originalInvoice, False))
            End If
            ' Clears whichever original-invoice placeholders were not filled above, so no raw
            ' @...@ token reaches the XML. Tokens already replaced are no longer found, so this
            ' has no effect on them.
            data = data.Replace("@orgDCInvDate@", "")
            data = data.Replace("@orgDCInvSample@", "")
            data = data.Replace("@orgDCInvSign@", "")
            data = data.Replace("@orgDCInvCode@", "")
            data = data.Replace("@orgTTInvDate@", "")
            data = data.Replace("@orgTTInvSample@", "")
            data = data.Replace("@orgTTInvSign@", "")
            data = data.Replace("@orgTTInvCode@", "")


            data = data.Replace("@sellerLegalName@", xmlInner(Me.MerchantInfo.Norvaria_MerchantName, False))
            data = data.Replace("@sellerTaxCode@", xmlInner(Me.MerchantInfo.Norvaria_TaxNumber, False))
            data = data.Replace("@sellerAddressLine@", xmlInner(Me.MerchantInfo.Norvaria_FullAddress, False))
            data = data.Replace("@sellerPhoneNumber@", xmlInner(Me.MerchantInfo.Norvaria_Tel, False))
            data = data.Replace("@sellerFaxNumber@", xmlInner(Me.MerchantInfo.Norvaria_Fax, False))
            data = data.Replace("@sellerWebsite@", xmlInner(Me.MerchantInfo.Norvaria_Website, False))
            data = data.Replace("@sellerEmail@", xmlInner(Me.MerchantInfo.Norvaria_MerchantEmail, False))
            data = data.Replace("@sellerBankName@", xmlInner(Me.MerchantInfo.Norvaria_BankAddress, False))
            data = data.Replace("@sellerBankAccount@", xmlInner(Me.MerchantInfo.Norvaria_BankNumber, False))

            data = data.Replace("@THKDoanh@", xmlInner(Me.MerchantInfo.Norvaria_MerchantNameBrif, False))

            data = data.Replace("@buyerLegalName@", xmlInner(Norvaria_buyerLegalName, False))

            ' A valid tax code goes to @buyerTaxCode@. Any other value, including an empty one, is
            ' moved to @buyerTaxCodeEx@ instead, and the unused placeholder is blanked.
            If Util.IsValidTaxNumber(Norvaria_buyerTaxCode) Then
                data = data.Replace("@buyerTaxCode@", xmlInner(Norvaria_buyerTaxCode, False))
                data = data.Replace("@buyerTaxCodeEx@", "")
            Else
                data = data.Replace("@buyerTaxCode@", "")
                data = data.Replace("@buyerTaxCodeEx@", xmlInner(Norvaria_buyerTaxCode, False))
            End If
            data = data.Replace("@buyerAddressLine@", xmlInner(Norvaria_buyerAddressLine, False))
            data = data.Replace("@buyerDisplayName@", xmlInner(Norvaria_buyerDisplayName, False))

            data = data.Replace("@buyerPhoneNumber@", xmlInner(Norvaria_buyerPhoneNumber, False))
            data = data.Replace("@buyerCode@", xmlInner(buyerCode, False))
            data = data.Replace("@buyerEmail@", xmlInner(Norvaria_buyerEmail, False))
            ' Bank details are written only when the bank name is non-blank; otherwise the account
            ' number is dropped as well.
            If Norvaria_buyerBankInfo.Trim <> "" Then
                data = data.Replace("@buyerBankName@", xmlInner(Norvaria_buyerBankInfo, False))
                data = data.Replace("@buyerBankAccount@", xmlInner(Norvaria_buyerBankNumber, False))
            Else
                data = data.Replace("@buyerBankAccount@", "")
                data = data.Replace("@buyerBankName@", "")
            End If

            ' The item block is reduced using the bare opening tag as its replacement. The next
            ' Replace then expands every occurrence of that tag into a full block with the
            ' generated items. The tax-rate and fee blocks below follow the same pattern.
            data = Util.RemoveSubString(data, "<DSHHDVu>", "</DSHHDVu>", "<DSHHDVu>")
            Dim itemsxml As String = Me.CreateItemsXMLTag_Tax(Me.Norvaria_Items_List)
            data = data.Replace("<DSHHDVu>", "<DSHHDVu>" & itemsxml & "</DSHHDVu>")

            data = Util.RemoveSubString(data, "<THTTLTSuat>", "</THTTLTSuat>", "<THTTLTSuat>")
            Dim taxBreaksXml As String = Me.CreateTaxBreakXMLTag_Tax(Me.Norvaria_TaxBreak_List)
            data = data.Replace("<THTTLTSuat>", "<THTTLTSuat>" & taxBreaksXml & "</THTTLTSuat>")

            ' A "/" total is written back to the property as 0 before use, so the object keeps the
            ' zero after this call.
            If Me.Norvaria_totalAmountWithoutVAT = "/" Then
                Me.Norvaria_totalAmountWithoutVAT = 0
            End If
            If Me.Norvaria_TotalVATAmount = "/" Then
                Me.Norvaria_TotalVATAmount = 0
            End If

            data = data.Replace("@totalAmountWithoutVAT@", xmlInner(Me.Norvaria_totalAmountWithoutVAT, False))
            data = data.Replace("@totalVATAmount@", xmlInner(Me.Norvaria_TotalVATAmount, False))

            data = Util.RemoveSubString(data, "<DSLPhi>", "</DSLPhi>", "<DSLPhi>")
            Dim feexml As String = Me.CreateFeeXMLTag_Tax(Me.Norvaria_Fees_List)
            data = data.Replace("<DSLPhi>", "<DSLPhi>" & feexml & "</DSLPhi>")

            data = data.Replace("@discountAmount@", xmlInner(Me.Norvaria_DiscountAmt, False))

            If Me.Norvaria_totalAmountWithVAT = "/" Then
                Me.Norvaria_totalAmountWithVAT = 0
            End If

            data = data.Replace("@totalAmountWithVAT@", xmlInner(Me.Norvaria_totalAmountWithVAT, False))
            data = data.Replace("@totalAmountWithVATInWords@", xmlInner(Me.Norvaria_totalAmountWithVATInWords, False))

            data = data.Replace("@privateCode@", xmlInner(Me.PrivateCode.ToUpper, False))
            data = data.Replace("@cmpnKey@", xmlInner(Me.MerchantInfo.Norvaria_CmpnKey.ToUpper, False))
            data = data.Replace("@invUrl@", xmlInner(Me.publicURL, False))

            ' Maps the VAT mode to its label: "VAT0-00" gives "KCT", "VAT2-00" gives "KKKNT" and
            ' "VAT1-X" gives "X%". Other "VAT1-" codes keep their numeric tail, so "VAT1-10" gives
            ' retNumeric("10") followed by "%". Anything else stays "KHAC".
            Dim ovatnone As String = "KHAC"
            Select Case Me.vatNone.ToUpper
                Case "VAT0-00"
                    ovatnone = "KCT"
                Case "VAT2-00"
                    ovatnone = "KKKNT"
                Case "VAT1-X"
                    ovatnone = "X%"
                Case Else
                    If Me.vatNone.ToUpper.StartsWith("VAT1-") Then
                        ovatnone = Funtion.retNumeric(Me.vatNone.Replace("VAT1-", "")) & "%"
                    End If
            End Select

            ' Only labels exactly equal to "5%" or "10%" get the reduction suffix, so "10%"
            ' becomes "10% x 70%".
            If Me.isDiscoutVAT406 And (ovatnone = "5%" Or ovatnone = "10%") Then
                ovatnone = ovatnone & " x 70%"
            End If
            data = data.Replace("@vatNone@", xmlInner(ovatnone, False))
            data = data.Replace("@invoiceNote@", xmlInner(Me.Norvaria_Note.Trim, False))

            ' The conversion flag and date are set only for CONVERTED. The date comes from dateNow
            ' in yyyy-MM-dd form; otherwise the date is empty.
            data = data.Replace("@isConvert@", xmlInner(IIf(status = InvStatus.CONVERTED, "1", "0"), False))
            data = data.Replace("@convertDate@", xmlInner(IIf(status = InvStatus.CONVERTED, xmlInner(Format(Me.dateNow, "yyyy-MM-dd"), False), ""), False))

            ' A blank payment method name falls back to "TM/CK". @htThanhToan@ further down
            ' receives the raw value without this fallback.
            data = data.Replace("@paymentMethodName@", xmlInner(IIf(Norvaria_paymentMethodName.Trim <> "", Norvaria_paymentMethodName, "TM/CK"), False))
            data = data.Replace("@isAdjustInfo@", xmlInner(IIf(Me.isAdjustInfo = True, "1", "0"), False))

            data = data.Replace("@exciseTaxRate@", xmlInner(Me.Norvaria_ExcTaxPercent, False))
            data = data.Replace("@exciseTaxAmnt@", xmlInner(Me.Norvaria_ExcTaxAmnt, False))

            data = data.Replace("@totalQtty@", xmlInner(Me.totalQtty, False))
            data = data.Replace("@contractNo@", xmlInner(Me.contractNo, False))
            ' Without a contract number the contract date placeholder takes the invoice date, in
            ' dd/MM/yyyy form.
            data = data.Replace("@contractDate@", xmlInner(IIf(Me.contractNo.Trim <> "", Me.contractDate.ToString("dd/MM/yyyy"), Me.Norvaria_InvcDate.ToString("dd/MM/yyyy")), False))
            data = data.Replace("@isDiscountByNQ406@", xmlInner(IIf(Me.isDiscoutVAT406 = True, "1", "0"), False))

            ' Adjustment numbers 2, 3, 7 and 8 map to the four codes shown. Any other number
            ' leaves @adjCode@ empty.
            If adjTypeNumber = 2 Then
                data = data.Replace("@adjCode@", "DCT")
            ElseIf adjTypeNumber = 3 Then
                data = data.Replace("@adjCode@", "DCG")
            ElseIf adjTypeNumber = 7 Then
                data = data.Replace("@adjCode@", "DCT_T")
            ElseIf adjTypeNumber = 8 Then
                data = data.Replace("@adjCode@", "DCG_T")
            Else
                data = data.Replace("@adjCode@", "")
            End If
            data = data.Replace("@htThanhToan@", xmlInner(Me.Norvaria_paymentMethodName, False))

            'Phi Thue Quan
            data = data.Replace("@mstTCGP@", Me.providerTaxcode)
            data = data.Replace("@phiThueQuan@", IIf(Me.IsPTQ, "1", "0"))
            data = data.Replace("@signedDate@", Norvaria_InvSignedDate.ToString("yyyy-MM-ddTHH:mm:ss"))
            data = data.Replace("@otherField1@", xmlInner(Me.otherField1, False))
            data = data.Replace("@deliverOrder@", xmlInner(Me.deliverOrder, False))

            data = data.Replace("@deliverDate@", xmlInner(Format(Me.deliverDate, "yyyy-MM-dd"), False))
            ' The internal transfer order placeholder reuses deliverOrder, and the receiver name
            ' reuses the buyer display name.
            data = data.Replace("@lenhDieuDongNB@", xmlInner(Me.deliverOrder, False))
            data = data.Replace("@hoVaTenNguoiXuatHH@", xmlInner(Me.staffSeller, False))

            data = data.Replace("@tenNguoiVanChuyen@", xmlInner(Me.staffShipper, False))

            data = data.Replace("@phuongTienVanChuyen@", xmlInner(Me.courseType, False))

            data = data.Replace("@hoTenNguoiNhanHang@", xmlInner(Norvaria_buyerDisplayName, False))

            data = data.Replace("@hsSo@", xmlInner(Me.course, False))
            data = data.Replace("@course@", xmlInner(Me.course.Trim, False))
            data = data.Replace("@courseType@", xmlInner(Me.courseType.Trim, False))
            data = data.Replace("@addressShipping@", xmlInner(Me.addressShipping, False))

            ' The discount amount is filled only when that discount applies. It is passed through
            ' retNumeric first; otherwise the placeholder is emptied.
            If IsDiscoutVAT152022 Then
                data = data.Replace("@DscnAmntVAT152022@", CStr(Funtion.retNumeric(DscnAmntVAT152022)))
            Else
                data = data.Replace("@DscnAmntVAT152022@", "")
            End If

            data = data.Replace("@maHoSo@", "")

            ' If nothing has filled @refInvActionType@, the whole related-invoice section is
            ' removed with an empty replacement.
            If data.Contains("@refInvActionType@") Then
                data = Util.RemoveSubString(data, "<TTHDLQuan>", "</TTHDLQuan>", "")
            End If

            ' Parsing drops comments and whitespace from the template before saving. A
            ' substitution that breaks the markup makes Load throw, which the Catch below turns
            ' into a False result.
            Dim settings As XmlReaderSettings = New XmlReaderSettings
            settings.IgnoreComments = True
            Dim xmlFile As XmlReader
            xmlFile = XmlReader.Create(New StringReader(data), settings)
            Dim document As XmlDocument = New XmlDocument
            document.PreserveWhitespace = False
            document.Load(xmlFile)
            document.Save(saveTo)
            xmlFile.Close()

        Catch ex As Exception
            ' Unlike the missing-template path, exceptions here are not logged; only errorMessage
            ' records them.
            Me.errorMessage = ex.Message
            Return False
        End Try

        Return True
    End Function
End Class
