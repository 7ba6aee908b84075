' Builds an invoice XML file from a template by loading the template text from folderTemplate,
' replacing @name@ placeholders with the instance's invoice, seller, buyer, total and reference
' values, and splicing in item, tax-summary and fee blocks built by CreateItemsXMLTag_TT78,
' CreateTaxBreakXMLTag_TT78 and CreateFeeXMLTag_Tax. The filled text is then parsed into an
' XmlDocument, extra-info nodes are appended, SignTokenEx.RemoveEmptyXMLTag prunes empty elements,
' and the result is saved to saveTo. Several instance fields are rewritten along the way, so a
' later call sees the changed values: the discount and the three totals. Failure at any step
' returns False with errorMessage set.
Imports GarlaRen.Sign
Imports System.Runtime.InteropServices
Imports itext.io
Imports Ionic.Zip
Imports System.Xml
Imports System.IO
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography
Partial Public Class EInvoiceEx


    'Thông tin điều chỉnh (nếu có)

    ''' <summary>
    ''' Tạo Xml dữ liệu Theo TT78
    ''' </summary>
    ''' <param name="saveTo">Đường dẫn lưu file Xml dữ liệu</param>
    ''' <param name="folderTemplate">Đường dẫn thư mục có chứa file xml <template></template></param>
    Public Function CreateXmlData_TT78(ByVal saveTo As String, ByVal folderTemplate As String, Optional ByVal status As InvStatus = InvStatus.RAW,
                                       Optional ByVal fixedStatusValue As String = "") As Boolean
        ' Any exception inside the Try, including a Nothing in one of the string fields that are
        ' trimmed or uppercased below (course, vatNone, Norvaria_Note, PrivateCode and others), ends
        ' in the Catch, so the method returns False with errorMessage set and no file is written.
        Try
            ' Only a series whose first character is an uppercase "C" takes the record-number
            ' path. StartsWith here is case-sensitive, so a series starting with "c" drops the
            ' MHSo and MCCQT elements instead.
            Dim isHDMay As Boolean = False
            If Norvaria_InvcSign.StartsWith("C") Then isHDMay = True

            ' bat dau
            ' tao xml template dua vao thu muc template
            Dim XmlDataTemplate As String = GetXmlDataTemplate(folderTemplate)
            ' A missing template stops the method before any placeholder is filled or any field is
            ' changed.
            If XmlDataTemplate Is Nothing Then
                errorMessage = "Missing XML Template File"
                Return False
            End If

            If isHDMay Then
                ' thêm thông tin Máy tính tiền
                XmlDataTemplate = XmlDataTemplate.Replace("@maHoSo@", maHoSoCapMa)
            Else
                ' For series that do not start with "C", an empty fourth argument drops the whole
                ' MHSo element, and the MCCQT element below is dropped the same way, so neither
                ' placeholder is left to fill later.
                XmlDataTemplate = Util.RemoveSubString(XmlDataTemplate, "<MHSo>", "</MHSo>", "")
                XmlDataTemplate = Util.RemoveSubString(XmlDataTemplate, "<MCCQT>", "</MCCQT>", "")
            End If
            ' phuong thuc thanh toan
            XmlDataTemplate = XmlDataTemplate.Replace("@htThanhToan@", xmlInner(Norvaria_paymentMethodName, False))
            ' doanh nghiep/nguoi ban le giai phap hoa don dien tu
            XmlDataTemplate = XmlDataTemplate.Replace("@mstTCGP@", providerTaxcode)
            ' thu quan
            XmlDataTemplate = XmlDataTemplate.Replace("@phiThueQuan@", IIf(IsPTQ, 1, 0))

            ' "T" is not a .NET date format specifier, so it is copied literally, giving the date,
            ' a T, then the 24-hour time.
            XmlDataTemplate = XmlDataTemplate.Replace("@signedDate@", Norvaria_InvSignedDate.ToString("yyyy-MM-ddTHH:mm:ss"))

            XmlDataTemplate = XmlDataTemplate.Replace("@otherField1@", xmlInner(otherField1, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@deliverOrder@", xmlInner(deliverOrder, False))
            ' VB's Format is used here, while @HDKTNgay@ below formats the same deliverDate with
            ' ToString; both produce yyyy-MM-dd.
            XmlDataTemplate = XmlDataTemplate.Replace("@deliverDate@", xmlInner(Format(deliverDate, "yyyy-MM-dd"), False))

            ' deliverOrder fills three placeholders: @deliverOrder@, this one and @HDKTSo@.
            XmlDataTemplate = XmlDataTemplate.Replace("@lenhDieuDongNB@", xmlInner(deliverOrder, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@hoVaTenNguoiXuatHH@", xmlInner(staffSeller, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@tenNguoiVanChuyen@", xmlInner(staffShipper, False))
            ' EINV-2199
            XmlDataTemplate = XmlDataTemplate.Replace("@phuongTienVanChuyen@", xmlInner(courseType, False))
            ' For the HGDL sample type the receiver name is left empty, and for every other type
            ' it is the buyer display name.
            XmlDataTemplate = XmlDataTemplate.Replace("@hoTenNguoiNhanHang@", IIf(Norvaria_SampleType = InvSampleType.HGDL, "", xmlInner(Norvaria_buyerDisplayName, False)))

            ' @hsSo@ gets course untrimmed, while @course@ below gets the trimmed value.
            XmlDataTemplate = XmlDataTemplate.Replace("@hsSo@", xmlInner(course, False))
            ' An empty reference number falls back to Norvaria_ContractNo, and an empty reference date
            ' falls back to courseDate.
            If Norvaria_ReferenNo <> "" Then
                XmlDataTemplate = XmlDataTemplate.Replace("@referenceNo@", xmlInner(Norvaria_ReferenNo, False))
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@referenceNo@", xmlInner(Norvaria_ContractNo, False))
            End If
            If Norvaria_ReferenDate <> "" Then
                XmlDataTemplate = XmlDataTemplate.Replace("@referenceDate@", xmlInner(Norvaria_ReferenDate, False))
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@referenceDate@", xmlInner(Format(courseDate, "yyyy-MM-dd"), False))
            End If

            ' String.Replace substitutes every occurrence, so after this line the later @course@
            ' replacements find nothing to change.
            XmlDataTemplate = XmlDataTemplate.Replace("@course@", xmlInner(course.Trim, False))

            ' them ten hoa don
            Dim invoiceName As String = "HÓA ĐƠN GIÁ TRỊ GIA TĂNG"
            ' isMTTSample is set only by the three MTT sample types and later decides whether
            ' @MCCQT@ receives MTT_GenCode.
            Dim isMTTSample As Boolean = False
            ' Any sample type not listed here, including the plain VAT type, keeps the default VAT
            ' invoice name.
            Select Case Norvaria_SampleType
                Case InvSampleType.XKNB
                    invoiceName = "PHIẾU XUẤT KHO KIÊM VẬN CHUYỂN NỘI BỘ"
                Case InvSampleType.GTTT
                    invoiceName = "HÓA ĐƠN BÁN HÀNG"
                Case InvSampleType.HGDL
                    invoiceName = "PHIẾU XUẤT KHO HÀNG GỬI BÁN ĐẠI LÝ"
                Case InvSampleType.MTT_BHANG
                    invoiceName = "HÓA ĐƠN BÁN HÀNG KHỞI TẠO TỪ MÁY TÍNH TIỀN"
                    isMTTSample = True
                Case InvSampleType.MTT_GTGT
                    invoiceName = "HÓA ĐƠN GIÁ TRỊ GIA TĂNG KHỞI TẠO TỪ MÁY TÍNH TIỀN"
                    isMTTSample = True
                Case InvSampleType.MTT_VEXE
                    invoiceName = "HÓA ĐƠN KHÁC KHỞI TẠO TỪ MÁY TÍNH TIỀN"
                    isMTTSample = True
                Case InvSampleType.KHAC
                    invoiceName = "HOÁ ĐƠN KHÁC"
            End Select
            XmlDataTemplate = XmlDataTemplate.Replace("@invoiceName@", xmlInner(invoiceName, False))

            XmlDataTemplate = XmlDataTemplate.Replace("@templateCode@", xmlInner(Norvaria_SampleName, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@invoiceSeries@", xmlInner(Norvaria_InvcSign, False))

            ' The invoice number is stored as an Integer, so leading zeros in Norvaria_InvcCode are
            ' not written. For example, "0000123" becomes 123.
            Dim invNumber As Integer = Funtion.retNumeric(Norvaria_InvcCode)
            ' The Integer is converted to text for the placeholder, so the number carries no
            ' padding.
            XmlDataTemplate = XmlDataTemplate.Replace("@invoiceNumber@", xmlInner(invNumber, False))

            Dim invoiceIssuedDate As String = Norvaria_InvcDate.ToString("yyyy-MM-dd")
            ' The real issue date is replaced by "0000-00-00" only when IsGetDateAtSignature is
            ' set and either the status is SAMPLE or the invoice is unsigned and gets its code
            ' later. Otherwise Norvaria_InvcDate is used.
            If status = InvStatus.SAMPLE Or (IsSigned = False And IsGetCodeAfter = True) Then
                If IsGetDateAtSignature Then
                    invoiceIssuedDate = "0000-00-00"
                End If
            End If
            XmlDataTemplate = XmlDataTemplate.Replace("@invoiceIssuedDate@", xmlInner(invoiceIssuedDate, False))

            If status = InvStatus.PREPARE Then
                ' PREPARE is resolved to the instance's own status before the status number is
                ' chosen. The resolved value is also what the isConvert and convertDate
                ' placeholders test further down.
                status = Me.status
            End If

            ' The status number defaults to 1. Cancel and delete are checked first, so a CANCELED
            ' invoice whose adjustment type is ADJUSTED gets 7, not 5.
            Dim numStatus As Int16 = 1 ' Mat dinh van la 01- moi
            If status = InvStatus.CANCELED Or status = InvStatus.DELETED Then
                numStatus = 7
            Else
                ' Among the adjustment types, ADJUSTED gives 5, CHANGED gives 3 and ADJUST_DSCN
                ' gives 9. Any other type keeps 1.
                If Me.Norvaria_adjustmentType = AdjType.ADJUSTED Then ' dang chi co dieu chinh
                    numStatus = 5
                ElseIf Me.Norvaria_adjustmentType = AdjType.CHANGED Then ' Hoa don thay the
                    numStatus = 3
                ElseIf Norvaria_adjustmentType = AdjType.ADJUST_DSCN Then ' Hoa don DC giam
                    numStatus = 9
                End If
            End If

            XmlDataTemplate = XmlDataTemplate.Replace("@numStatus@", numStatus.ToString)

            ' For an ordinary invoice with status number 1, the reference placeholders are blanked
            ' here. The later branch would blank them again, and that second replacement finds
            ' nothing.
            If numStatus <> 5 And numStatus <> 3 And numStatus <> 7 And numStatus <> 9 Then
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvActionType@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvType@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvSample@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvSign@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvCode@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvDate@", "")
            End If

            ' The currency code and rate are inserted exactly as stored, not passed through
            ' xmlInner.
            XmlDataTemplate = XmlDataTemplate.Replace("@currencyCode@", Norvaria_MoneyType)
            XmlDataTemplate = XmlDataTemplate.Replace("@ExchangeRate@", Norvaria_MoneyRate)
            XmlDataTemplate = XmlDataTemplate.Replace("@moneyTypeNote@", xmlInner(Norvaria_MoneyTypeNote, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@descrip@", xmlInner(Norvaria_descrip, False))

            ' This test reads the adjustment type, not the status number. A cancelled invoice with
            ' status number 7 whose type is ADJUSTED, CHANGED or ADJUST_DSCN still gets the
            ' reference fields filled.
            If Me.Norvaria_adjustmentType = AdjType.ADJUSTED Or Me.Norvaria_adjustmentType = AdjType.CHANGED Or
                Me.Norvaria_adjustmentType = AdjType.ADJUST_DSCN Then
                ' bi dieu chinh hoac thay the
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvActionType@", IIf(Norvaria_adjustmentType = AdjType.CHANGED, "1", "2"))
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvType@", RefInvcTypeNumber)
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvDate@", xmlInner(Norvaria_originalInvoiceDateDate.ToString("yyyy-MM-dd"), False))
                ' Dashes in the original sample name become slashes, so "A-B" is written as "A/B".
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvSample@", xmlInner(Me.Norvaria_originalInvoiceSample.Replace("-", "/"), False))
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvSign@", xmlInner(Me.Norvaria_originalInvoiceSign, False))
                ' The original invoice number goes through Funtion.retNumericToString rather than
                ' being written as stored.
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvCode@", xmlInner(Funtion.retNumericToString(Me.Norvaria_originalInvoice), False))
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvActionType@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvType@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvDate@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvSample@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvSign@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@refInvCode@", "")
            End If

            XmlDataTemplate = XmlDataTemplate.Replace("@sellerLegalName@", xmlInner(MerchantInfo.Norvaria_MerchantName, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@sellerTaxCode@", xmlInner(MerchantInfo.Norvaria_TaxNumber, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@sellerAddressLine@", xmlInner(MerchantInfo.Norvaria_FullAddress, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@sellerPhoneNumber@", xmlInner(MerchantInfo.Norvaria_Tel, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@sellerFaxNumber@", xmlInner(MerchantInfo.Norvaria_Fax, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@sellerWebsite@", xmlInner(MerchantInfo.Norvaria_Website, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@sellerEmail@", xmlInner(MerchantInfo.Norvaria_MerchantEmail, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@sellerBankName@", xmlInner(MerchantInfo.Norvaria_BankAddress, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@sellerBankAccount@", xmlInner(MerchantInfo.Norvaria_BankNumber, False))

            '<HKDoanh>1</HKDoanh>@IsHKDoanh@
            '<THKDoanh></THKDoanh>@THKDoanh@
            Dim THKDoanh As String = MerchantInfo.Norvaria_MerchantNameBrif.Trim
            ' Both household-business placeholders depend on the trimmed short name: a non-empty
            ' name fills THKDoanh and sets IsHKDoanh to 1, and a blank one gives an empty THKDoanh
            ' and 0.
            XmlDataTemplate = XmlDataTemplate.Replace("@THKDoanh@", xmlInner(THKDoanh, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@IsHKDoanh@", xmlInner(IIf(THKDoanh = "", 0, 1), False))

            XmlDataTemplate = XmlDataTemplate.Replace("@buyerLegalName@", xmlInner(Norvaria_buyerLegalName, False))
            ' Exactly one of the two tax-code placeholders gets a value. A code that passes
            ' Util.IsValidTaxNumber goes to @buyerTaxCode@, and any other value is kept in
            ' @buyerTaxCodeEx@ so it is not lost.
            If Util.IsValidTaxNumber(Norvaria_buyerTaxCode) Then
                XmlDataTemplate = XmlDataTemplate.Replace("@buyerTaxCode@", xmlInner(Norvaria_buyerTaxCode, False))
                XmlDataTemplate = XmlDataTemplate.Replace("@buyerTaxCodeEx@", "")
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@buyerTaxCode@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@buyerTaxCodeEx@", xmlInner(Norvaria_buyerTaxCode, False))
            End If

            XmlDataTemplate = XmlDataTemplate.Replace("@buyerAddressLine@", xmlInner(Norvaria_buyerAddressLine, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@buyerDisplayName@", xmlInner(Norvaria_buyerDisplayName, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@buyerPhoneNumber@", xmlInner(Norvaria_buyerPhoneNumber, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@buyerCode@", xmlInner(buyerCode, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@buyerEmail@", xmlInner(Norvaria_buyerEmail, False))

            ' A blank bank name also blanks the account number, even when Norvaria_buyerBankNumber
            ' is set.
            If Norvaria_buyerBankInfo.Trim <> "" Then
                XmlDataTemplate = XmlDataTemplate.Replace("@buyerBankName@", xmlInner(Norvaria_buyerBankInfo, False))
                XmlDataTemplate = XmlDataTemplate.Replace("@buyerBankAccount@", xmlInner(Norvaria_buyerBankNumber, False))
            Else
                ' bỏ nếu giá trị rỗng
                XmlDataTemplate = XmlDataTemplate.Replace("@buyerBankAccount@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@buyerBankName@", "")
            End If

            ' The item list element is reduced to a bare opening tag, and the Replace below puts
            ' the generated items plus a new closing tag after it. The tax-summary and fee blocks
            ' are built the same way.
            XmlDataTemplate = Util.RemoveSubString(XmlDataTemplate, "<DSHHDVu>", "</DSHHDVu>", "<DSHHDVu>")
            ' The discount is normalised to a number before it is handed to the item builder. With
            ' isMultiTax it is overwritten again below, after the items have already been built
            ' with this value.
            Norvaria_DiscountAmt = Funtion.retNumeric(Norvaria_DiscountAmt)

            Dim productItem As String = CreateItemsXMLTag_TT78(Norvaria_Items_List, Norvaria_Note.Trim, Norvaria_DiscountAmt)

            XmlDataTemplate = XmlDataTemplate.Replace("<DSHHDVu>", "<DSHHDVu>" & productItem & "</DSHHDVu>")

            ' thongtin tien --------------------------------
            Dim TongHopThueSuat As String
            ' XKNB, GTTT ko can in => Ko tao
            If Norvaria_SampleType = InvSampleType.XKNB Or Norvaria_SampleType = InvSampleType.HGDL Or Norvaria_SampleType = InvSampleType.GTTT Then
                ' XKNB, HGDL and GTTT invoices drop the tax-rate summary and the total-tax element
                ' altogether, and their @totalVATAmount@ is blanked below.
                XmlDataTemplate = Util.RemoveSubString(XmlDataTemplate, "<THTTLTSuat>", "</THTTLTSuat>", "")
                XmlDataTemplate = Util.RemoveSubString(XmlDataTemplate, "<TgTCThue>", "</TgTCThue>", "")
            Else
                XmlDataTemplate = Util.RemoveSubString(XmlDataTemplate, "<THTTLTSuat>", "</THTTLTSuat>", "<THTTLTSuat>")
                ' All other sample types rebuild the summary from Norvaria_TaxBreak_List between
                ' fresh THTTLTSuat tags.
                TongHopThueSuat = CreateTaxBreakXMLTag_TT78(Norvaria_TaxBreak_List)
                XmlDataTemplate = XmlDataTemplate.Replace("<THTTLTSuat>", "<THTTLTSuat>" & TongHopThueSuat & "</THTTLTSuat>")
            End If

            ' "/" in a total stands for no value and becomes 0. For the VAT total, "X" is treated
            ' the same way. These writes change the instance fields.
            If Norvaria_totalAmountWithoutVAT = "/" Then Norvaria_totalAmountWithoutVAT = 0
            If Norvaria_TotalVATAmount = "/" Or Norvaria_TotalVATAmount = "X" Then Norvaria_TotalVATAmount = 0
            ' nêu là hóa đơn giảm -> giá trị trước thuế > 0
            If adjTypeNumber = 3 And Funtion.retNumeric(Norvaria_totalAmountWithoutVAT) > 0 Then Norvaria_totalAmountWithoutVAT = "-" & Norvaria_totalAmountWithoutVAT
            If adjTypeNumber = 3 And Funtion.retNumeric(Norvaria_TotalVATAmount) > 0 Then Norvaria_TotalVATAmount = "-" & Norvaria_TotalVATAmount
            ' XKNB, GTTT ko can in => Ko tao
            If Norvaria_SampleType = InvSampleType.XKNB Or Norvaria_SampleType = InvSampleType.HGDL Or Norvaria_SampleType = InvSampleType.GTTT Then
                XmlDataTemplate = XmlDataTemplate.Replace("@totalVATAmount@", "")
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@totalVATAmount@", xmlInner(Norvaria_TotalVATAmount, False))
            End If
            XmlDataTemplate = XmlDataTemplate.Replace("@totalAmountWithoutVAT@", xmlInner(Norvaria_totalAmountWithoutVAT, False))

            ' The fee list gets the same reduce-then-splice treatment as the item list, using
            ' CreateFeeXMLTag_Tax.
            XmlDataTemplate = Util.RemoveSubString(XmlDataTemplate, "<DSLPhi>", "</DSLPhi>", "<DSLPhi>")
            Dim LePhiString As String = CreateFeeXMLTag_Tax(Norvaria_Fees_List)
            XmlDataTemplate = XmlDataTemplate.Replace("<DSLPhi>", "<DSLPhi>" & LePhiString & "</DSLPhi>")

            ' With isMultiTax, the invoice discount becomes the sum of the positive per-item
            ' discounts. For item discounts of 100, 0 and 50 it becomes 150, and zero or negative
            ' item discounts are not counted.
            If isMultiTax Then ' isNotFixTax
                Dim sumDisc As Double = 0
                For Each p As EInvoiceEx.InvItem In Norvaria_Items_List
                    ' binh thuong
                    If p.itemDscnAmnt > 0 Then
                        sumDisc += Funtion.retNumeric(p.itemDscnAmnt)
                    End If
                Next
                Norvaria_DiscountAmt = sumDisc
            End If

            ' A zero discount leaves the element empty, and RemoveEmptyXMLTag later acts on empty
            ' elements.
            If Funtion.retNumeric(Norvaria_DiscountAmt) <> 0 Then
                XmlDataTemplate = XmlDataTemplate.Replace("@discountAmount@", xmlInner(Norvaria_DiscountAmt, False))
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@discountAmount@", "")
            End If
            If Norvaria_totalAmountWithVAT = "/" Then Norvaria_totalAmountWithVAT = 0

            ' nêu là hóa đơn giảm -> giá trị sau thuế > 0
            If adjTypeNumber = 3 And Funtion.retNumeric(Norvaria_totalAmountWithVAT) > 0 Then Norvaria_totalAmountWithVAT = "-" & Norvaria_totalAmountWithVAT

            XmlDataTemplate = XmlDataTemplate.Replace("@totalAmountWithVAT@", xmlInner(Norvaria_totalAmountWithVAT, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@totalAmountWithVATInWords@", xmlInner(Norvaria_totalAmountWithVATInWords, False))
            ' The private code and company key are uppercased. A Nothing value throws here and
            ' ends in the Catch.
            XmlDataTemplate = XmlDataTemplate.Replace("@privateCode@", xmlInner(PrivateCode.ToUpper, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@cmpnKey@", xmlInner(MerchantInfo.Norvaria_CmpnKey.ToUpper, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@invUrl@", xmlInner(Me.publicURL, False))

            ' Mien thue
            Dim vatNoneCode As String = "KHAC"
            ' Tax-exemption codes map as follows: "VAT0-00" gives "KCT", "VAT2-00" gives "KKKNT"
            ' and "VAT1-X" gives "X%". Anything that matches no case and lacks the "VAT1-" prefix
            ' stays "KHAC".
            Select Case vatNone.ToUpper
                Case "VAT0-00"
                    vatNoneCode = "KCT"
                Case "VAT2-00"
                    vatNoneCode = "KKKNT"
                Case "VAT1-X"
                    vatNoneCode = "X%"
                Case Else
                    ' Any other "VAT1-" code becomes its number plus "%". For example, "VAT1-8"
                    ' gives "8%". The Select and this Replace both work on the uppercased value.
                    If vatNone.ToUpper.StartsWith("VAT1-") Then
                        vatNoneCode = Funtion.retNumeric(vatNone.ToUpper.Replace("VAT1-", "")) & "%"
                    End If
            End Select
            ' doi voi hóa đơn giảm thuế  NQ406 
            If isDiscoutVAT406 Then
                If vatNoneCode = "5%" Then
                    vatNoneCode = "KHAC:3.5%"
                ElseIf vatNoneCode = "10%" Then
                    vatNoneCode = "KHAC:7%"
                End If
            End If
            XmlDataTemplate = XmlDataTemplate.Replace("@vatNone@", xmlInner(vatNoneCode, False))
            ' ghi chu
            XmlDataTemplate = XmlDataTemplate.Replace("@invoiceNote@", xmlInner(Norvaria_Note.Trim, False))
            ' them thong tin chuyen doi 
            XmlDataTemplate = XmlDataTemplate.Replace("@isConvert@", xmlInner(IIf(status = InvStatus.CONVERTED, 1, 0), False)) ' da duoc chuyen doi hay chua
            XmlDataTemplate = XmlDataTemplate.Replace("@convertDate@", xmlInner(IIf(status = InvStatus.CONVERTED, xmlInner(Format(dateNow, "yyyy-MM-dd"), False), ""), False)) ' ngay chuyen doi
            ' thong tin hinh thức thanh toan
            XmlDataTemplate = XmlDataTemplate.Replace("@paymentMethodName@", xmlInner(IIf(Norvaria_paymentMethodName.Trim <> "", Norvaria_paymentMethodName, "TM/CK"), False))
            XmlDataTemplate = XmlDataTemplate.Replace("@paymentTerm1@", xmlInner(PaymentTerm1, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@paymentTerm2@", xmlInner(PaymentTerm2, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@isAdjustInfo@", xmlInner(IIf(isAdjustInfo, 1, 0), False))
            ' thuế suất khác , bỏ vào ở dưới thẻ Exchange rate
            If Norvaria_ExcTaxPercent = "0" Or Norvaria_ExcTaxAmnt = "0" Then
                XmlDataTemplate = XmlDataTemplate.Replace("@exciseTaxRate@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@exciseTaxAmnt@", "")
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@exciseTaxRate@", xmlInner(Norvaria_ExcTaxPercent, False))
                XmlDataTemplate = XmlDataTemplate.Replace("@exciseTaxAmnt@", xmlInner(Norvaria_ExcTaxAmnt, False))
            End If
            XmlDataTemplate = XmlDataTemplate.Replace("@totalQtty@", xmlInner(totalQtty, False))

            ' An empty contract number blanks both contract fields. The date uses dd/MM/yyyy,
            ' unlike the yyyy-MM-dd used elsewhere.
            If contractNo = "" Then
                XmlDataTemplate = XmlDataTemplate.Replace("@contractNo@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@contractDate@", "")
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@contractNo@", xmlInner(Me.contractNo, False))
                ' Because contractNo is already non-empty here, the invoice date is used only when
                ' contractNo is whitespace only, such as "  ".
                XmlDataTemplate = XmlDataTemplate.Replace("@contractDate@", xmlInner(IIf(contractNo.Trim <> "", contractDate.ToString("dd/MM/yyyy"), Norvaria_InvcDate.ToString("dd/MM/yyyy")), False)) ' ngay cua hop dong
            End If
            XmlDataTemplate = XmlDataTemplate.Replace("@isDiscountByNQ406@", xmlInner(IIf(isDiscoutVAT406, "1", ""), False))

            ' adjTypeNumber maps 2 to DCT, 3 to DCG, 7 to DCT_T and 8 to DCG_T, and any other
            ' value gives an empty code. The value 3 also controls the negative totals above.
            If adjTypeNumber = 2 Then ' DCTang
                XmlDataTemplate = XmlDataTemplate.Replace("@adjCode@", "DCT")
            ElseIf adjTypeNumber = 3 Then ' Giam 
                XmlDataTemplate = XmlDataTemplate.Replace("@adjCode@", "DCG")
            ElseIf adjTypeNumber = 7 Then ' thực tế
                XmlDataTemplate = XmlDataTemplate.Replace("@adjCode@", "DCT_T")
            ElseIf adjTypeNumber = 8 Then ' thực tế
                XmlDataTemplate = XmlDataTemplate.Replace("@adjCode@", "DCG_T")
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@adjCode@", "")
            End If

            XmlDataTemplate = XmlDataTemplate.Replace("@course@", xmlInner(course.Trim, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@courseType@", xmlInner(courseType.Trim, False)) ' <!--  Hình thức vận chuyển-->
            XmlDataTemplate = XmlDataTemplate.Replace("@HDKTSo@", xmlInner(deliverOrder, False)) '<!-- Số hóa đơn đã được ký -->
            XmlDataTemplate = XmlDataTemplate.Replace("@HDKTNgay@", xmlInner(deliverDate.ToString("yyyy-MM-dd"), False)) '<!-- Ngày lập hoá đơn -->

            ' The dispatch warehouse address placeholders (@diaChiKhoXuatHang@ and
            ' @diaChiKhoXuat@) are filled from the buyer address line, and the receiving ones from
            ' addressShipping.
            XmlDataTemplate = XmlDataTemplate.Replace("@diaChiKhoXuatHang@", xmlInner(Norvaria_buyerAddressLine, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@staffSeller@", xmlInner(staffSeller, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@diaChiKhoNhanHang@", xmlInner(addressShipping, False))

            ' EINV-2709 29/09/2022
            XmlDataTemplate = XmlDataTemplate.Replace("@otherfield1@", xmlInner(otherField1, False))
            XmlDataTemplate = XmlDataTemplate.Replace("@addressShipping@", xmlInner(addressShipping, False))

            ' AndAlso keeps "/" from reaching retNumeric. Both service-charge fields are written
            ' only for a positive amount.
            If Norvaria_ServiceChargeAmnt <> "/" AndAlso Funtion.retNumeric(Norvaria_ServiceChargeAmnt) > 0 Then
                XmlDataTemplate = XmlDataTemplate.Replace("@serviceChargePercent@", xmlInner(Norvaria_ServiceChargePercent, False))
                XmlDataTemplate = XmlDataTemplate.Replace("@serviceChargeAmnt@", xmlInner(Norvaria_ServiceChargeAmnt, False))
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@serviceChargePercent@", "")
                XmlDataTemplate = XmlDataTemplate.Replace("@serviceChargeAmnt@", "")
            End If

            If IsDiscoutVAT152022 Then
                ' The NQ15 discount goes in as the numeric result, without xmlInner.
                XmlDataTemplate = XmlDataTemplate.Replace("@DscnAmntVAT152022@", Funtion.retNumeric(DscnAmntVAT152022))
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@DscnAmntVAT152022@", "")
            End If

            ' These placeholders are escaped with Util.xmlInner_Ex instead of xmlInner.
            XmlDataTemplate = XmlDataTemplate.Replace("@diaChiKhoXuat@", Util.xmlInner_Ex(Norvaria_buyerAddressLine))
            XmlDataTemplate = XmlDataTemplate.Replace("@diaChiKhoNhap@", Util.xmlInner_Ex(addressShipping))

            ' Both display flags become "1" when set and empty otherwise.
            XmlDataTemplate = XmlDataTemplate.Replace("@showFullDetail@", IIf(ShowFullDetail, 1, ""))
            '@showNone@
            XmlDataTemplate = XmlDataTemplate.Replace("@showNone@", IIf(ShowNoneDetail, 1, ""))
            XmlDataTemplate = XmlDataTemplate.Replace("@CCCDan@", Util.xmlInner_Ex(Norvaria_RegionCus))
            ' The name shown for signing falls back to the display name when the legal name is
            ' blank or whitespace.
            Dim buyerNameAtSign As String = IIf(Trim(Norvaria_buyerLegalName) = "", Norvaria_buyerDisplayName, Norvaria_buyerLegalName)
            XmlDataTemplate = XmlDataTemplate.Replace("@buyerName@", Util.xmlInner_Ex(buyerNameAtSign))

            ' MTT_GenCode
            If isMTTSample Then
                ' The "C" series test above decides whether the MCCQT element survives, but this
                ' code value is filled only for the MTT sample types.
                XmlDataTemplate = XmlDataTemplate.Replace("@MCCQT@", Util.xmlInner_Ex(Me.MTT_GenCode))
            Else
                XmlDataTemplate = XmlDataTemplate.Replace("@MCCQT@", "")
            End If

            ' xoa cac the con lai chua duoc dien
            XmlDataTemplate = XmlDataTemplate.Replace("@course@", "")
            XmlDataTemplate = XmlDataTemplate.Replace("@refInvNote@", "")
            XmlDataTemplate = XmlDataTemplate.Replace("@custCode@", "")
            XmlDataTemplate = XmlDataTemplate.Replace("@plantName@", "")
            XmlDataTemplate = XmlDataTemplate.Replace("@plantAddress@", "")
            XmlDataTemplate = XmlDataTemplate.Replace("@truck@", "")
            XmlDataTemplate = XmlDataTemplate.Replace("@shipToCustomer@", "")
            XmlDataTemplate = XmlDataTemplate.Replace("@numberOrder@", "")
            XmlDataTemplate = XmlDataTemplate.Replace("@isTeleSale@", "")

            Dim xmlReaderSettings As XmlReaderSettings = New XmlReaderSettings()
            xmlReaderSettings.IgnoreComments = True
            ' The filled text is parsed with comments ignored. If a replacement produced malformed
            ' XML, Load throws and the method returns False.
            Dim reader As XmlReader = XmlReader.Create(New StringReader(XmlDataTemplate), xmlReaderSettings)

            Dim xDoc As XmlDocument = New XmlDocument()
            xDoc.PreserveWhitespace = False
            xDoc.Load(reader)
            ' noi ky hieu them thong tin 
            If otherInfo_List IsNot Nothing AndAlso otherInfo_List.Count > 0 Then
                ' The extra-info entries need a TTKhac element under HDon/DLHDon. If it is
                ' missing, SelectSingleNode returns Nothing and the AppendChild below throws into
                ' the Catch.
                Dim xnode_otherInfo As XmlNode = xDoc.SelectSingleNode("//HDon/DLHDon/TTKhac")
                For Each v As EInvoiceEx.InvOtherInfor In otherInfo_List
                    ' In VB, Nothing = "" is True, so entries with a Nothing value are skipped as
                    ' well as empty ones.
                    If v.value = "" Then Continue For
                    ' Each entry becomes a TTin element with an Id attribute and three children in
                    ' fixed order: TTruong holds the name, KDLieu holds the constant "String" and
                    ' DLieu holds the value.
                    Dim newNode As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "TTin", Nothing)
                    Dim xatt As XmlAttribute = xDoc.CreateAttribute("Id")
                    xatt.Value = v.keyID
                    Dim tempNode As XmlNode = xDoc.CreateNode(XmlNodeType.Text, "", Nothing)
                    Dim node_ttruong As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "TTruong", Nothing)
                    ' The name and value are set on text nodes, so the XmlDocument escapes them on
                    ' save instead of relying on xmlInner.
                    tempNode.Value = v.name
                    node_ttruong.AppendChild(tempNode)
                    Dim node_kdlieu As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "KDLieu", Nothing)
                    node_kdlieu.InnerText = "String"
                    Dim node_dulieu As XmlNode = xDoc.CreateNode(XmlNodeType.Element, "DLieu", Nothing)
                    tempNode = xDoc.CreateNode(XmlNodeType.Text, "", Nothing)
                    tempNode.Value = v.value
                    node_dulieu.AppendChild(tempNode)

                    newNode.Attributes.Append(xatt)
                    newNode.AppendChild(node_ttruong)
                    newNode.AppendChild(node_kdlieu)
                    newNode.AppendChild(node_dulieu)

                    xnode_otherInfo.AppendChild(newNode)
                Next
            End If

            ' xóa cac dong bi rong
            Dim sig As New SignTokenEx
            ' Pruning runs on the parsed document after every placeholder has been filled or
            ' blanked and after the extra-info nodes have been added.
            sig.RemoveEmptyXMLTag(xDoc, True)

            xDoc.Save(saveTo)
            reader.Close()
        Catch ex As Exception
            ' Only the exception message is kept, and the caller sees False.
            errorMessage = ex.Message
            Return False
        End Try
        ' True is returned only after the document has been saved to saveTo.
        Return True
    End Function
End Class
