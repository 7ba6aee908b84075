' Loads one invoice from a DataSet into the fields of this partial class, reading its tables by
' position: header row, publication-file row, detail lines, tax breakdown, send settings, fees,
' provider data and extra key/value info. Most values go through the Funtion helpers, which turn
' them into strings, booleans or numbers, and later steps read flags set by earlier ones, such as
' isTT78, IsItemDC and Norvaria_MoneyType. When Invc_DCInvc is 1, amounts, item cells and tax rows
' show "/" instead of figures. The function returns True once every step has run. It logs and
' returns False when any step throws outside the inner Try blocks, or when an unsigned invoice has
' no detail rows.
Partial Public Class EInvoiceEx

    Public Function LoadInvoice(getInforVAT As DataSet) As Boolean

        Try

            ' Tables 0 to 6 are indexed without checks. A missing table, or an empty table whose
            ' Rows(0) is read, throws and reaches the outer Catch, so the load returns False. Only
            ' tables 7 and 8 are read inside their own Try blocks.
            Dim tblInvoice As DataTable = getInforVAT.Tables(0)
            Dim data As DataRow = getInforVAT.Tables(0).Rows(0)
            Dim Rows_Template As DataRow = getInforVAT.Tables(1).Rows(0)
            Dim dr_row_InvcPBFile As DataRow = getInforVAT.Tables(2).Rows(0)
            Dim dataDetail As DataTable = getInforVAT.Tables(3)
            Dim dataTax As DataTable = getInforVAT.Tables(4)
            Dim configSend As DataRow = getInforVAT.Tables(5).Rows(0)


            ' The header row "data" is the main source for the rest of the method. Columns read
            ' directly, without a Contains check, must exist, or the lookup throws and the load
            ' fails.
            IsRefundInv = Funtion.retBoolean(data("IsRefundInv"))
            Norvaria_RegionCus = Funtion.retString(data("RegionCus"))
            MaMTT = Funtion.retString(data("MaMTT"))
            isTT78 = Funtion.retBoolean(data("IsTT78"))
            IsGetDateAtSignature = Funtion.retBoolean(data("IsGetDateAtSignature"))
            ' IsSignDateAsInvDate is read only when the optional column exists, the invoice is
            ' TT78 and IsGetDateAtSignature is off. For example, a TT78 row with
            ' IsGetDateAtSignature = True forces it to False whatever the column holds.
            If tblInvoice.Columns.Contains("IsSignDateAsInvDate") = True And isTT78 = True And IsGetDateAtSignature = False Then
                IsSignDateAsInvDate = Funtion.retBoolean(data("IsSignDateAsInvDate"))
            Else
                IsSignDateAsInvDate = False
            End If

            maHoSoCapMa = Funtion.retString(data("maHoSoCapMa"))

            isDiscoutVAT406 = Funtion.retBoolean(data("IsDiscoutVAT406"))
            ' isNewTaxTemplate is forced True for every TT78 invoice, even when
            ' IsUsingNewXmlTemplate is false. That makes the signed-date override below depend
            ' only on isTT78.
            isNewTaxTemplate = Funtion.retBoolean(data("IsUsingNewXmlTemplate")) Or isTT78
            ' isAdjustInfo is True only for Invc_DCInvc = 1. adjTypeNumber keeps the converted
            ' value itself, so 2 and 3 stay distinguishable; the detail loop also re-reads the
            ' column to pick ajdType.
            isAdjustInfo = Funtion.retNumericToString(data("Invc_DCInvc")) = 1
            adjTypeNumber = Funtion.retNumericToString(data("Invc_DCInvc"))
            MerchantInfo = New EInvoiceMerchantInfo()
            With MerchantInfo
                .Norvaria_BankAddress = Funtion.retString(data("BankAddress"))
                .Norvaria_BankNumber = Funtion.retString(data("BankNumber"))
                .Norvaria_Fax = Funtion.retString(data("Fax"))
                .Norvaria_FullAddress = Funtion.retString(data("FullAddress"))
                .Norvaria_MerchantEmail = Funtion.retString(data("Email"))
                ' CmpnKey alone comes from the send-config table (table 5). Every other merchant
                ' field comes from the invoice header row.
                .Norvaria_CmpnKey = Funtion.retString(configSend("CmpnKey"))
                .Norvaria_MerchantID = Funtion.retString(data("CmpnID"))
                .Norvaria_MerchantName = Funtion.retString(data("MerchantName"))
                .Norvaria_MerchantNameBrif = Funtion.retString(data("MerchantNameBrif"))
                .Norvaria_PersonOfMerchant = Funtion.retString(data("PersonOfMerchant"))
                .Norvaria_PositionName = Funtion.retString(data("PositionName"))
                .Norvaria_TaxNumber = Funtion.retString(data("TaxNumber"))
                .Norvaria_Tel = Funtion.retString(data("Tel"))
                .Norvaria_Website = Funtion.retString(data("website"))
            End With

            ' These publication-file fields use ToString, so a DBNull value becomes an empty
            ' string and does not throw.
            Norvaria_XsltFile = dr_row_InvcPBFile("XsltFile").ToString
            Norvaria_LogoBase64 = dr_row_InvcPBFile("LogoBase64").ToString
            Norvaria_BackgroundBase64 = dr_row_InvcPBFile("BackgroundBase64").ToString
            Norvaria_InvcCode = data("InvcCode").ToString
            ' Norvaria_InvcDate holds the raw column value, not a formatted string, so DBNull
            ' passes through unchanged.
            Norvaria_InvcDate = data("InvcDate")
            Norvaria_InvcSign = data("InvcSign").ToString
            ' Norvaria_InvSignedDate is copied from InvcDate before the override below. For
            ' new-template TT78 invoices, Norvaria_InvcDate becomes the signed date while
            ' Norvaria_InvSignedDate keeps the invoice date.
            Norvaria_InvSignedDate = data("InvcDate")
            If isNewTaxTemplate = True And isTT78 = True Then
                Norvaria_InvcDate = data("Invc_signedDate")
            End If
            ' The stored HTML, XSLT and XML of the invoice are loaded as strings.
            ' Norvaria_PdfToView is cleared on every load.
            Norvaria_InvoiceHtml = Funtion.retString(data("InvcHtml"))
            Norvaria_InvoiceXslt = Funtion.retString(data("InvcXslt"))
            Norvaria_InvoiceXml = Funtion.retString(data("InvcXml"))
            Norvaria_PdfToView = ""
            Norvaria_InvcContent = data("InvcContent")
            Norvaria_FileNameHtml = Funtion.retString(data("LinkView_HD"))
            Norvaria_invoiceAppRecordId = data("OID").ToString
            ' All three display dates come from InvcDate as dd/MM/yyyy. None of them follows the
            ' Invc_signedDate override applied above.
            Norvaria_invoiceIssuedDate = Format(data("InvcDate"), "dd/MM/yyyy")
            Norvaria_signedDate = Format(data("InvcDate"), "dd/MM/yyyy")
            Norvaria_submittedDate = Format(data("InvcDate"), "dd/MM/yyyy")
            ' Norvaria_SampleCode and Norvaria_SampleID both take the same SampleID column.
            Norvaria_SampleCode = Funtion.retString(dr_row_InvcPBFile("SampleID"))
            Norvaria_SampleID = Funtion.retString(dr_row_InvcPBFile("SampleID"))
            Norvaria_SampleName = Funtion.retString(data("SampleName"))
            'tìm dạng hóa đơn để in ra loại tương ứng
            Dim tenMauHD = Norvaria_InvcSign.ToUpper.Substring(3, 1)
            ' Branch order matters. A name that contains a type keyword wins over the numeric
            ' code. Sample name "6" splits into XKNB or HGDL by the sign letter. "5" with letter
            ' "M" becomes MTT_VEXE before the plain KHAC branch is reached. When nothing matches,
            ' Norvaria_SampleType keeps its previous value.
            If Norvaria_SampleName.ToUpper.Contains("GTKT") Or (Norvaria_SampleName = "1" And tenMauHD = "T") Then
                Norvaria_SampleType = InvSampleType.GTKT
            ElseIf Norvaria_SampleName.ToUpper.Contains("XKNB") Or (Norvaria_SampleName = "6" And tenMauHD = "N") Then
                Norvaria_SampleType = InvSampleType.XKNB
            ElseIf Norvaria_SampleName.ToUpper.Contains("GTTT") Or (Norvaria_SampleName = "2" And tenMauHD = "T") Then
                Norvaria_SampleType = InvSampleType.GTTT
            ElseIf Norvaria_SampleName.ToUpper.Contains("HGDL") Or (Norvaria_SampleName = "6" And tenMauHD = "B") Then
                Norvaria_SampleType = InvSampleType.HGDL
            ElseIf tenMauHD = "M" Then
                If Norvaria_SampleName = "1" Then
                    Norvaria_SampleType = InvSampleType.MTT_GTGT
                ElseIf Norvaria_SampleName = "2" Then
                    Norvaria_SampleType = InvSampleType.MTT_BHANG
                ElseIf Norvaria_SampleName = "5" Then
                    Norvaria_SampleType = InvSampleType.MTT_VEXE
                End If
            ElseIf Norvaria_SampleName = "5" Then
                Norvaria_SampleType = InvSampleType.KHAC
            ElseIf Norvaria_SampleName.StartsWith("01BLP0") Then
                Norvaria_SampleType = InvSampleType.BLP
            End If

            ' The original-invoice fields come straight from the Ref columns, which must exist.
            ' Only RefInvcSampleName is guarded, and it falls back to "" when the column is
            ' missing or the read fails.
            Norvaria_originalInvoiceDate = Format(data("RefInvcDate"), "dd/MM/yyyy")
            Norvaria_originalInvoice = data("RefInvcCode")
            Norvaria_originalInvoiceSign = data("RefInvcSign")
            Norvaria_originalInvoiceDateDate = data("RefInvcDate")
            RefInvcTypeNumber = data("RefInvcTypeNumber")
            Try
                Norvaria_originalInvoiceSample = data("RefInvcSampleName")
            Catch ex As Exception
                Norvaria_originalInvoiceSample = ""
            End Try
            Norvaria_MoneyType = Funtion.retString(data("MoneyType"))
            Norvaria_MoneyTypeNote = Funtion.retString(data("MoneyTypeNote"))
            ' An empty currency code means domestic currency: rate 1, no decimals, no sub-unit and
            ' the unit word "đồng". Otherwise rate, decimals and unit names come from the row.
            ' Norvaria_MoneyDecimalNo takes MoneySubUnitRate as it stands.
            If Norvaria_MoneyType = "" Then
                Norvaria_MoneyType = "VND"
                Norvaria_MoneyRate = 1
                Norvaria_MoneyDecimalNo = 0
                Norvaria_MoneySubUnit = ""
                Norvaria_MoneyUnit = "đồng"
            Else
                Norvaria_MoneyRate = Funtion.retNumericToString(data("MoneyRate"))
                Norvaria_MoneyDecimalNo = data("MoneySubUnitRate")
                Norvaria_MoneySubUnit = Funtion.retString(data("MoneySubUnitName"))
                Norvaria_MoneyUnit = Funtion.retString(data("MoneyUnit"))
            End If

            ' The range and total fields are cleared on every load.
            Norvaria_InvcTotal = ""
            Norvaria_InvcFrm = ""
            Norvaria_InvcEnd = ""

            ' Invc_DCInvc = 1 marks an information-only adjustment. Every header total, including
            ' both amount-in-words fields, service charge and excise tax, is replaced by "/", so
            ' no money text is generated.
            If Funtion.retNumericToString(data("Invc_DCInvc")) = 1 Then
                Norvaria_vatPercentage = "/"
                Norvaria_vatTaxableAmount = "/"
                Norvaria_vatTaxAmount = "/"
                Norvaria_TotalVATAmount = "/"
                Norvaria_totalAmountWithoutVAT = "/"
                Norvaria_totalAmountWithVAT = "/"
                Norvaria_totalAmountWithVATInWords = "/"
                Norvaria_readAmountWithVATInWordsENG = "/"
                Norvaria_ServiceChargeAmnt = "/"
                Norvaria_ServiceChargePercent = "/"
                Norvaria_ExcTaxPercent = "/"
                Norvaria_ExcTaxAmnt = "/"

            Else
                ' A VAT_Rate of "*" is shown as "X". IIf evaluates both arguments, so
                ' retNumericToString still runs on "*" before the choice is made.
                Norvaria_vatPercentage = IIf(data("VAT_Rate") = "*", "X", Funtion.retNumericToString(data("VAT_Rate")))
                Norvaria_vatTaxableAmount = Funtion.retNumericToString(data("VAT_Amnt")) 'Tiền thuế GTGT cùa sản phẩm có thuế suất cụ thể
                Norvaria_vatTaxAmount = Funtion.retNumericToString(data("Sum_Amnt")) ' Thuế GTGT : happy case - tổng tiền thâu
                Norvaria_TotalVATAmount = IIf(data("VAT_Rate") = "*", "X", Funtion.retNumericToString(data("VAT_Amnt").ToString)) 'Tổng tiền thuế GTGT. Happy: Tiền thuế GTGT có thuế suất cụ thể + tiền thuế GTGT áp dụng thuế suất không hợp lý
                Norvaria_totalAmountWithoutVAT = Funtion.retNumericToString(data("PrdcAmnt").ToString) 'đã gồm giảm trừ
                Norvaria_totalAmountWithVAT = Funtion.retNumericToString(data("Sum_Amnt").ToString)
                ' The Vietnamese amount in words comes from Sum_Amnt, using the currency settings
                ' fixed above. Later steps can still change it before it is stored.
                Dim amountInWords As String = DocSoTien_Ex(data("Sum_Amnt"), Norvaria_MoneyType, Norvaria_MoneyUnit, Norvaria_MoneySubUnit, Norvaria_MoneyDecimalNo)

                ' For these two tax numbers only, a comma goes after a scale word when a smaller
                ' scale follows it. For example, "một tỷ hai triệu ba trăm nghìn" has "triệu"
                ' after "tỷ", so it becomes "một tỷ, hai triệu, ba trăm nghìn". Replace changes
                ' every occurrence, but only the text after the first occurrence is tested.
                If {"0300460907", "0312187868"}.Contains(MerchantInfo.Norvaria_TaxNumber) Then
                    If amountInWords.Contains("tỷ") Then
                        Dim parts = amountInWords.Split(New String() {"tỷ"}, StringSplitOptions.None)
                        If parts(1).Contains("triệu") Or parts(1).Contains("nghìn") Then
                            amountInWords = amountInWords.Replace("tỷ", "tỷ, ")
                        End If
                    End If
                    If amountInWords.Contains("triệu") Then
                        Dim parts = amountInWords.Split(New String() {"triệu"}, StringSplitOptions.None)
                        If parts(1).Contains("nghìn") Then
                            amountInWords = amountInWords.Replace("triệu", "triệu, ")
                        End If
                    End If
                    If amountInWords.Contains("nghìn") Then
                        Dim parts = amountInWords.Split(New String() {"nghìn"}, StringSplitOptions.None)
                        If parts(1).Contains("trăm") Then
                            amountInWords = amountInWords.Replace("nghìn", "nghìn, ")
                        End If
                    End If
                End If
                ' A GTTT sample under the 406 discount gets the gap between the pre-tax and the
                ' total amounts appended as the discount. For example, 1,000,000 and 990,000
                ' append "đã giảm 10,000". The wording comes after any comma insertion above.
                If Norvaria_SampleName.ToUpper.Contains("GTTT") And isDiscoutVAT406 Then
                    Dim discountAmount As Decimal = Math.Abs(CDbl(Norvaria_totalAmountWithoutVAT) - CDbl(Norvaria_totalAmountWithVAT))
                    amountInWords = amountInWords & " (đã giảm " & discountAmount.ToString("#,##0") & " tương ứng 30% mức tỉ lệ để tính thuế giá trị gia tăng theo Nghị quyết số 406/NQ-UBTVQH15)"
                End If
                Norvaria_totalAmountWithVATInWords = amountInWords
                ' The English words use the formatted Sum_Amnt string, not the raw value.
                Norvaria_readAmountWithVATInWordsENG = DOI_SO_CHU_ENG(Funtion.retNumericToString(data("Sum_Amnt")), " decimals", True)
                Norvaria_ServiceChargeAmnt = Funtion.retNumericToString(data("Service_Amnt"))
                Norvaria_ServiceChargePercent = Funtion.retNumericToString(data("Service_Percent"))
                Norvaria_ExcTaxPercent = Funtion.retNumericToString(data("ExciseTax_Rate"))
                Norvaria_ExcTaxAmnt = Funtion.retNumericToString(data("ExciseTax_Amnt"))
            End If
            ' Unlike the totals above, the discount amount is read even for information-only
            ' adjustments. Norvaria_isDiscountAmtPos is always the string "True", and the user
            ' note is a fixed text.
            Norvaria_DiscountAmt = Funtion.retNumericToString(data("DscnAmnt"))
            Norvaria_isDiscountAmtPos = "True"
            Norvaria_userDefines = "Ghi chú : (Cần kiểm tra, đối chiếu khi lập, giao nhận hóa đơn)"
            Norvaria_buyerDisplayName = Funtion.retString(data("PaymObjcCsName"))
            Norvaria_buyerLegalName = Funtion.retString(data("PaymObjcName"))  'Tên đơn vị
            ' Hidden characters are stripped from the buyer tax code before it is stored.
            Norvaria_buyerTaxCode = Util.RemoveHiddenChar(Funtion.retString(data("PaymTaxInfo")), "")
            buyerCsID = Funtion.retString(data("CustomerID"))
            buyerCode = Funtion.retString(data("PaymObjcCs"))
            Norvaria_buyerAddressLine = Funtion.retString(data("PaymCardInfo"))
            Norvaria_buyerPhoneNumber = Funtion.retString(data("PaymObjcTel"))
            Norvaria_buyerEmail = Funtion.retString(data("PaymObjcEmail"))
            Norvaria_buyerBankNumber = Funtion.retString(data("PaymCardNumber"))
            Norvaria_buyerBankInfo = Funtion.retString(data("PaymCard"))
            ' If ReferenceID or ReferenceDate is missing or cannot be formatted, both reference
            ' fields fall back to "". TT78 invoices use the ISO yyyy-MM-dd form; others use
            ' dd/MM/yyyy. The contract block below follows the same rule.
            Try
                Norvaria_ReferenNo = Funtion.retString(data("ReferenceID"))
                If isTT78 = True Then
                    Norvaria_ReferenDate = Format(data("ReferenceDate"), "yyyy-MM-dd")
                Else
                    Norvaria_ReferenDate = Format(data("ReferenceDate"), "dd/MM/yyyy")
                End If
            Catch ex As Exception
                Norvaria_ReferenNo = ""
                Norvaria_ReferenDate = ""
            End Try
            Try
                Norvaria_ContractNo = Funtion.retString(data("ContractNo"))
                If isTT78 = True Then
                    Norvaria_ContractDate = Format(data("ContractDate"), "yyyy-MM-dd")
                Else
                    Norvaria_ContractDate = Format(data("ContractDate"), "dd/MM/yyyy")
                End If

            Catch ex As Exception
                Norvaria_ContractNo = ""
                Norvaria_ContractDate = ""
            End Try
            ' When the website contains this marker, the payment method is a fixed text and the QR
            ' data comes from PrivateCode. Otherwise both come from the row, with the QR data
            ' taken from ReferenceID.
            If data("WebSite").ToString.ToUpper.Contains("IXVATRA") Then
                Norvaria_paymentMethodName = "Tiền mặt/Chuyển khoản"
                Norvaria_qrCodeData = Funtion.retString(data("PrivateCode"))
            Else
                Norvaria_paymentMethodName = Funtion.retString(data("PaymentMethod"))
                Norvaria_qrCodeData = Funtion.retString(data("ReferenceID"))
            End If
            ' The payment terms are assigned only when PaymentTerm1 exists. Otherwise both keep
            ' whatever value this instance already held; PaymentTerm2 is assumed present whenever
            ' PaymentTerm1 is.
            If tblInvoice.Columns.Contains("PaymentTerm1") Then
                PaymentTerm1 = Funtion.retString(data("PaymentTerm1"))
                PaymentTerm2 = Funtion.retString(data("PaymentTerm2"))
            End If
            Norvaria_systemCode = Funtion.retString(data("OID"))
            PrivateCode = Funtion.retString(data("PrivateCode"))
            Norvaria_Note = Funtion.retString(data("Descrip"))
            Norvaria_Remarks = Funtion.retString(data("InvNote"))
            ' IsItemDC must be set here, before the detail loop, because it decides whether
            ' adjustment lines hide their figures.
            IsItemDC = Funtion.retBoolean(data("IsItemDC"))

            ' These fields reuse columns that are also read elsewhere, such as Staff_Shipper,
            ' Address_Shipping and ReferenceID, and store them under separate names.
            Beltetor_numberOrder = Funtion.retString(data("SourceFile"))
            Beltetor_truck = Funtion.retString(data("Staff_Shipper"))
            Beltetor_plantName = Funtion.retString(data("Address_Shipping"))
            Beltetor_shipToCustomer = Funtion.retString(data("buyerReceivingAddress"))
            Beltetor_billingDoc = Funtion.retString(data("ReferenceID"))
            Beltetor_SubTtQt = Funtion.retNumericToString(data("SubTtQt"))
            Norvaria_IsPriceBeforVAT = Funtion.retBoolean(data("IsPriceBeforVAT"))
            ' The view, file and SAVAN flags are reset on every load, so no state from a previous
            ' invoice carries over.
            IsGetCodeAfter = Funtion.retBoolean(data("IsGetCodeAfter"))
            IsViewForCodeAfter = False
            Norvaria_IsSignServer = Funtion.retBoolean(data("IsSignServer"))
            Norvaria_IsMailServer = Funtion.retBoolean(data("IsMailServer"))
            FileName = ""
            IsViewSample = False
            Norvaria_IsNORSAVAN = False
            Norvaria_PublicAddress = Funtion.retString(data("PublicAddress"))
            OID = data("OID").ToString
            ' Aid numbers the visible lines, OrderNumber numbers every row in the normal branch,
            ' and totalQttyOutData adds up the quantities that count toward the total.
            Dim totalQttyOutData As Double = 0
            Dim Aid As Integer = 1
            Dim OrderNumber As Integer = 1
            Norvaria_Items_List = New List(Of InvItem)
            ' A detail table with no rows simply leaves the item list empty here. The
            ' unsigned-invoice check further down rejects that case.
            If dataDetail IsNot Nothing Then
                If dataDetail.Rows.Count > 0 Then

                    For Each dr As DataRow In dataDetail.Rows

                        Dim item As New InvItem()

                        With item
                            .currency = ""
                            .itemCode = Funtion.retString(dr("ICodeNORVARIA"))
                            .itemName = Funtion.retString(dr("IName"))
                            .itemSort = Funtion.retString(dr("SortID"))
                            .unitName = Funtion.retString(dr("UName"))
                            .isShowlineNumber = True
                            .vatNone = Funtion.retString(dr("VAT_None"))
                            .itemViewType = Funtion.retString(dr("ItemViewType"))
                            ' The per-line adjustment type is read only for Invc_DCInvc 2 or 3.
                            ' Every other invoice gets "none".
                            If Funtion.retNumericToString(data("Invc_DCInvc")) = 2 Or Funtion.retNumericToString(data("Invc_DCInvc")) = 3 Then
                                .ajdType = Funtion.retString(dr("AjdType"))
                            Else
                                .ajdType = "none"
                            End If
                            ' isShowSaleQtty is set to 1 or 0 from the header's IsCustomer flag,
                            ' so every line of the invoice gets the same value.
                            If Funtion.retBoolean(data("IsCustomer")) Then
                                .isShowSaleQtty = 1
                            Else
                                .isShowSaleQtty = 0
                            End If
                            ' On an information-only adjustment without item-level changes, every
                            ' numeric cell shows "/". Lines still get sequential numbers, but
                            ' lineOrder, origin and manufacturer are left unset.
                            If Funtion.retNumericToString(data("Invc_DCInvc")) = 1 And IsItemDC = False Then
                                .unitName = "/"
                                .quantity = "/"
                                .quantity_Text = "/"
                                .itemDscnAmnt = "/"
                                .itemDscnAmnt_Text = "/"
                                .unitPrice = "/"
                                .unitPrice_Text = "/"
                                .itemTotalAmountWithoutVat = "/"
                                .itemTotalAmountWithoutVat_Text = "/"
                                .vatAmount = "/"
                                .vatAmount_Text = "/"
                                .vatPercentage = "/"
                                .itemDate = "/"
                                .itemPack = "/"
                                .itemNote = "/"
                                .lineNumber = Aid
                                Aid = Aid + 1
                            Else

                                .unitName = Funtion.retString(dr("UName"))
                                ' NOTE rows get lineNumber -1 and use up no line number, but every
                                ' row still takes an OrderNumber. For example, Item, Note, Item
                                ' gives line numbers 1, -1, 2 and line orders 1, 2, 3.
                                If .unitName.ToUpper = "NOTE" Then
                                    .lineNumber = -1
                                    .unitName = "note"
                                Else
                                    .lineNumber = Aid
                                    Aid = Aid + 1
                                End If
                                .lineOrder = OrderNumber
                                OrderNumber = OrderNumber + 1
                                ' The marker units are lower-cased so later comparisons can rely
                                ' on "none", "note" and "-gttt".
                                If .unitName.ToUpper = "NONE" Then
                                    .unitName = "none"
                                End If
                                If .unitName.ToUpper = "-GTTT" Then
                                    .unitName = "-gttt"
                                End If
                                .quantity = Funtion.retNumericToString(dr("StoreQtty"))
                                .quantity_Text = Funtion.retString(dr("StoreQtty_Text"))
                                ' Only rows with a real unit add to the total quantity. A counted
                                ' row whose StoreQtty cannot be parsed makes Double.Parse throw,
                                ' and the whole load returns False.
                                Dim listUnitName = {"NONE", "NOTE", "-GTTT", ""}
                                If Not listUnitName.Contains(.unitName.ToUpper) Then
                                    totalQttyOutData = totalQttyOutData + Double.Parse(dr("StoreQtty"))
                                End If
                                .itemDscnAmnt = Funtion.retNumericToString(dr("DscnAmnt"))
                                .itemDscnAmnt_Text = Funtion.retString(dr("DscnAmnt_Text"))
                                .isShowlineNumber = True
                                ' The v-prefixed columns are used when prices are shown before
                                ' VAT. Math.Abs displays negative amounts as positive, while the
                                ' matching _Text columns are copied as they are.
                                If Norvaria_IsPriceBeforVAT Then
                                    .unitPrice = Funtion.retNumericToString(Math.Abs(dr("vItemPrice")))
                                    .unitPrice_Text = Funtion.retString(dr("vItemPrice_Text"))
                                    .itemTotalAmountWithoutVat = Funtion.retNumericToString(Math.Abs(dr("vPrdcAmnt")))
                                    .itemTotalAmountWithoutVat_Text = Funtion.retString(dr("vPrdcAmnt_Text"))
                                Else
                                    .unitPrice = Funtion.retNumericToString(Math.Abs(dr("ItemPrice")))
                                    .unitPrice_Text = Funtion.retString(dr("ItemPrice_Text"))
                                    .itemTotalAmountWithoutVat = Funtion.retNumericToString(Math.Abs(dr("PrdcAmnt")))
                                    .itemTotalAmountWithoutVat_Text = Funtion.retString(dr("PrdcAmnt_Text"))
                                End If

                                .vatAmount = Funtion.retNumericToString(dr("Vat_Amnt"))
                                .vatAmount_Text = Funtion.retString(dr("Vat_Amnt_Text"))
                                ' Lines whose VAT_None is "VAT0-00" show "-" instead of a rate.
                                .vatPercentage = "-"
                                If Funtion.retString(dr("Vat_None")) <> "VAT0-00" Then
                                    .vatPercentage = Funtion.retNumericToString(dr("Vat_Rate"))
                                End If
                                .itemDate = Funtion.retString(dr("ItemDate"))
                                .itemPack = Funtion.retString(dr("ItemPack"))
                                .itemOrigin = Funtion.retString(dr("ItemOrigin"))
                                .itemMftCompany = Funtion.retString(dr("Mft_Company"))
                                .itemNote = Funtion.retString(dr("Descrip"))
                            End If
                        End With

                        Norvaria_Items_List.Add(item)
                    Next
                End If
            End If
            ' totalQtty is computed even when no item was counted, and is then the formatted 0.
            totalQtty = Funtion.retNumericToString(totalQttyOutData)
            Norvaria_TaxBreak_List = New List(Of InvTaxBreak)
            ' For information-only adjustments, only the tax rate survives. Otherwise TotalAmount
            ' is VAT plus taxable amount; for example, 10,000 and 100,000 give 110,000. The _Text
            ' fields are left empty.
            For Each dr As DataRow In dataTax.Rows
                Dim taxBreak As New InvTaxBreak()
                With taxBreak
                    If Funtion.retNumericToString(data("Invc_DCInvc")) = 1 Then
                        .vatPercentage = Funtion.retString(dr("Tax_Rate"))
                        .vatTaxAmount = "/"
                        .vatTaxAmount_Text = "/"
                        .vatTaxableAmount = "/"
                        .vatTaxableAmount_Text = "/"
                        .TotalAmount = "/"
                        .TotalAmount_Text = "/"
                        .vatTaxType = "/"
                    Else
                        .vatPercentage = Funtion.retString(dr("Tax_Rate"))
                        .vatTaxAmount = Funtion.retNumericToString(dr("VAT_Amnt"))
                        .vatTaxAmount_Text = ""
                        .vatTaxableAmount = Funtion.retNumericToString(dr("vPrdcAmnt"))
                        .vatTaxableAmount_Text = ""
                        .TotalAmount = Funtion.retNumericToString(Funtion.retNumeric(dr("VAT_Amnt")) + Funtion.retNumeric(dr("vPrdcAmnt")))
                        .TotalAmount_Text = ""
                        .vatTaxType = Funtion.retString(dr("TAX_Type"))
                    End If
                End With
                Norvaria_TaxBreak_List.Add(taxBreak)
            Next
            ' The FTP settings are created empty and then filled from the send-config row.
            ftpConfig = New EInvoiceFtpConfig("", "", "")
            With ftpConfig
                .Norvaria_PassUpload = Funtion.retString(configSend("PassUpload"))
                .Norvaria_UploadAddress = Funtion.retString(configSend("UploadAddress"))
                .Norvaria_UserUpload = Funtion.retString(configSend("UserUpload"))
            End With
            sendMailConfig = New EInvoiceSendMailConfig()
            With sendMailConfig
                .Norvaria_IsSSLEmail = Funtion.retString(configSend("IsSSLEmail"))
                .Norvaria_PassEmail = Funtion.retString(configSend("PassEmail"))
                .Norvaria_PortEmail = Funtion.retString(configSend("PortEmail"))
                .Norvaria_ServerMail = Funtion.retString(configSend("ServerMail"))
                .Norvaria_UserEmail = Funtion.retString(configSend("UserEmail"))
                .Norvaria_SenderEmail = Funtion.retString(configSend("UserSMTP"))
                ' When no sender name is configured, the merchant name from the invoice row is
                ' used instead.
                .Norvaria_SenderName = IIf(Funtion.retString(configSend("MailSenderName")) = "", Funtion.retString(data("MerchantName")), Funtion.retString(configSend("MailSenderName")))
                .Norvaria_CCMail = Funtion.retString(configSend("MailCC"))
                .Norvaria_BCCMail = Funtion.retString(configSend("MailBCC"))
            End With
            ' The fee list is cleared here and set again only after the fee table is read. If the
            ' load fails in between, it stays Nothing.
            Norvaria_Fees_List = Nothing

            ' Invc_ChangeInvc takes precedence over Invc_DCInvc. invStatusNum starts at 0 and
            ' becomes "2" or "3"; cancel and delete below can still overwrite it with "1".
            Norvaria_adjustmentType = AdjType.NONE
            invStatusNum = 0
            If Funtion.retBoolean(data("Invc_ChangeInvc")) Then
                Norvaria_adjustmentType = AdjType.CHANGED
                invStatusNum = "2"
            ElseIf Funtion.retBoolean(data("Invc_DCInvc")) Then
                Norvaria_adjustmentType = AdjType.ADJUSTED
                invStatusNum = "3"
            End If
            IsSigned = Funtion.retBoolean(data("Invc_signed"))
            ' A signed invoice whose signed content is missing is flagged as a data error rather
            ' than rejected.
            If IsDBNull(data("InvcContent")) And IsSigned = True Then
                IsSignedDataErr = True
            Else
                IsSignedDataErr = False
            End If
            ' Cancel wins over delete, delete over convert, and convert over adjusted. A
            ' replacement flag on the publication-file row then overrides any of them and sets the
            ' replacing invoice. If no flag is set, status keeps its previous value.
            If Funtion.retBoolean(data("Invc_Cancel")) Then
                status = InvStatus.CANCELED
                invStatusNum = "1"
            ElseIf Funtion.retBoolean(data("Invc_IsDelete")) Then
                status = InvStatus.DELETED
                invStatusNum = "1"
            ElseIf Funtion.retBoolean(data("Invc_Convert")) Then
                status = InvStatus.CONVERTED
            ElseIf Funtion.retBoolean(dr_row_InvcPBFile("Invc_IsDC")) Then
                status = InvStatus.ADJUSTED
                Norvaria_newInvoice = Funtion.retString(dr_row_InvcPBFile("InvcDC_By"))
            End If
            If Funtion.retBoolean(dr_row_InvcPBFile("Invc_IsChange")) Then
                status = InvStatus.CHANGED
                Norvaria_newInvoice = Funtion.retString(dr_row_InvcPBFile("InvcChange_By"))
            End If
            ' isNotDataSystem and vatNone below take raw column values, without any conversion.
            course = data("Course").ToString
            courseType = data("CourseType").ToString
            isNotDataSystem = data("IsNotDataSystem")

            staffSeller = Funtion.retString(data("Staff_Seller"))
            staffShipper = Funtion.retString(data("Staff_Shipper"))
            addressShipping = Funtion.retString(data("Address_Shipping"))
            buyerReceivingAddress = Funtion.retString(data("buyerReceivingAddress"))

            ' Optional columns fall back when missing: DeliverDate and CourseDate use InvcDate,
            ' and DateNow uses the local clock. deliverOrder keeps its previous value.
            otherField1 = If(getInforVAT.Tables(0).Columns.Contains("OtherField1"), Funtion.retString(data("OtherField1")), "")
            If tblInvoice.Columns.Contains("DeliverOrder") Then
                deliverOrder = Funtion.retString(data("DeliverOrder"))
            End If
            If tblInvoice.Columns.Contains("DeliverDate") Then
                deliverDate = data("DeliverDate")
            Else
                deliverDate = data("InvcDate")
            End If
            If tblInvoice.Columns.Contains("CourseDate") Then
                courseDate = data("CourseDate")
            Else
                courseDate = data("InvcDate")

            End If
            If tblInvoice.Columns.Contains("DateNow") Then
                dateNow = data("DateNow")
            Else
                dateNow = Date.Now
            End If
            vatNone = data("VAT_None")
            If tblInvoice.Columns.Contains("IsTeleSale") Then
                isTeleSale = Funtion.retBoolean(data("IsTeleSale"))
            Else
                isTeleSale = False
            End If
            ' contractNo and contractDate are separate from Norvaria_ContractNo above. They keep
            ' the raw value and are set only when both columns exist.
            If tblInvoice.Columns.Contains("ContractNo") And tblInvoice.Columns.Contains("ContractDate") Then
                contractNo = data("ContractNo").ToString
                contractDate = data("ContractDate")
            End If
            ' Table 6 must exist; only a Nothing value is guarded.
            Dim dataFee As DataTable = getInforVAT.Tables(6)
            Dim feeList As New List(Of InvFee)
            Dim totalFee As Double = 0
            If dataFee IsNot Nothing Then
                For Each dr As DataRow In dataFee.Rows

                    Dim fee As New InvFee()
                    With fee
                        .orderValue = dr("OrderValue").ToString
                        .name = dr("Name").ToString
                        .amnt = Funtion.retNumericToString(dr("Amnt"))
                        ' hasVAT becomes "True" only when the column text equals
                        ' Boolean.TrueString. Any other value, including an empty one, gives
                        ' "False".
                        .hasVAT = IIf(dr("HasVAT").ToString = True.ToString, "True", "False")
                        .vatAmount = Funtion.retNumericToString(dr("Vat_Amnt"))
                        .vatPercentage = Funtion.retNumericToString(dr("Vat_Rate"))
                        .isDiscount406 = Funtion.retBoolean(dr("IsDiscount406"))
                        If .isDiscount406 Then
                            ' A fee under the 406 discount has its rate shown as a reduced rate;
                            ' for example, "8" becomes "8% x 70".
                            .vatPercentage = .vatPercentage + "% x 70"
                        End If
                        ' Each fee adds both its amount and its VAT to the total. For example,
                        ' 200,000 plus 16,000 adds 216,000.
                        totalFee = totalFee + Funtion.retNumericOfString(dr("Amnt"), "", "") + Funtion.retNumericOfString(dr("Vat_Amnt"), "", "")
                    End With


                    feeList.Add(fee)
                Next
            End If
            totalFeeAmount = Funtion.retNumericToString(totalFee)
            Norvaria_Fees_List = feeList

            ' Table 8 is optional, and rows with a blank KeyID are skipped. Any exception stops
            ' the loop silently, keeping only the rows already added.
            otherInfo_List = New List(Of InvOtherInfor)
            Try
                Dim datainfo As DataTable = getInforVAT.Tables(8)
                For Each dr As DataRow In datainfo.Rows
                    Dim otherInfo As New InvOtherInfor With {
                        .keyID = Funtion.retString(dr("KeyID")),
                        .name = Funtion.retString(dr("Name")),
                        .value = Funtion.retString(dr("Value"))
                        }
                    If (Not String.IsNullOrWhiteSpace(otherInfo.keyID)) Then
                        otherInfo_List.Add(otherInfo)
                    End If
                Next
            Catch ex As Exception

            End Try
            ' billDetail takes the name of the first detail line. An unsigned invoice with no
            ' detail rows is logged and rejected, while a signed one still loads.
            If dataDetail.Rows.Count > 0 Then
                billDetail = dataDetail.Rows(0).Item("IName").ToString
            Else
                If IsSigned = False Then
                    Util.WriteLogs(False, "LoadInvoice", Norvaria_invoiceAppRecordId & "-> FAIL: Detail NOT FOUND", Util.CreateLogFile(Util.LogType.ERROR), False)
                    Return False
                End If
            End If
            publicURL = Funtion.retString(data("PublicAddress"))

            Try
                ' The provider data in table 7 is optional. If it is missing, both provider fields
                ' keep their earlier values.
                Dim drManInfo As DataRow = getInforVAT.Tables(7).Rows(0)
                providerCode = Funtion.retString(drManInfo("providerCode"))
                providerTaxcode = Funtion.retString(drManInfo("providerTaxcode"))
            Catch e As Exception

            End Try

            isMultiTax = Funtion.retBoolean(data("IsMultiTax"))
            IsDiscoutVAT152022 = Funtion.retBoolean(data("IsDiscoutVAT152022"))
            DscnAmntVAT152022 = Funtion.retNumericToString(data("DscnAmntVAT152022"))
            ' For single-tax TT78 invoices, a positive service charge is added to the pre-tax
            ' total. For example, 1,000,000 plus 50,000 gives 1,050,000. The result is a number,
            ' not the formatted string used elsewhere.
            If isTT78 = True And isMultiTax = False And Funtion.retNumeric(Norvaria_ServiceChargeAmnt) > 0 Then
                Norvaria_totalAmountWithoutVAT = Funtion.retNumeric(Norvaria_totalAmountWithoutVAT) + Funtion.retNumeric(Norvaria_ServiceChargeAmnt)
            End If

            ' IsPTQ defaults to False when the column is missing.
            If tblInvoice.Columns.Contains("IsPTQ") Then
                IsPTQ = Funtion.retBoolean(data("IsPTQ"))
            Else
                IsPTQ = False
            End If

            ' The two display flags are read last, with no column check, so their columns must
            ' exist.
            ShowFullDetail = Funtion.retBoolean(data("ShowFullDetail"))
            ShowNoneDetail = Funtion.retBoolean(data("ShowNoneDetail"))
        Catch ex As Exception
            ' Norvaria_invoiceAppRecordId may be empty or hold an earlier value when the failure
            ' happens before it is set.
            Util.WriteLogs(False, "LoadInvoice", Norvaria_invoiceAppRecordId & "-> FAIL" & ex.Message, Util.CreateLogFile(Util.LogType.ERROR), False)
            Return False
        End Try

        ' True is reached only when no step outside the inner Try blocks threw and the detail
        ' check did not reject the invoice.
        Return True

    End Function

End Class
