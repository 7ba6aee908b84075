' Builds an invoice data XML file by reading a template and filling its @-prefixed placeholders
' with invoice, seller, buyer, item and total values, then renders HTML from that XML through an
' XSLT. CreateXMLData hands off to CreateXmlData_TT78 or CreateXmlData_Tax when their flags are
' set. Otherwise it does the filling itself, splicing in the item rows from CreateItemsXMLTag and
' the tax and fee fragments, then parses and saves the result. GenHtml is meant to run afterwards
' on the saved file, injecting images into the stylesheet before transforming. CreateXMLData
' reports failure through errorMessage and a False return, while GenHtml swallows its exceptions.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml
Imports System.Xml.Xsl
Imports RestSharp
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Pkcs
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Security
Imports System.Web
Imports Newtonsoft.Json
Imports [Select].Pdf
Imports System.Data.SqlClient

Partial Public Class EInvoiceEx

    Public Function CreateXMLData(saveTo As String, folderTemplate As String, Optional status As InvStatus = InvStatus.RAW, Optional fixedStatusValue As String = "") As Boolean
        ' Cleared first so that a True return always leaves errorMessage empty, including when one
        ' of the delegated builders runs.
        errorMessage = ""
        ' The TT78 flag or a BLP sample type takes priority over the new tax template flag, and
        ' neither delegated path reads the template file used below.
        If isTT78 = True Or Norvaria_SampleType = InvSampleType.BLP Then
            Return CreateXmlData_TT78(saveTo, folderTemplate, status, fixedStatusValue)
        End If
        If isNewTaxTemplate = True Then
            Return CreateXmlData_Tax(saveTo, folderTemplate, status, fixedStatusValue)
        End If
        Try

            ' Path separators in the series become underscores and trailing ones are trimmed, so
            ' series "1C23/" with code "0000123" gives "1C23_0000123"; sample previews use
            ' "Sample" in place of the code.
            FileName = Norvaria_InvcSign.Replace("/", "_").Replace("\", "_").TrimEnd("_"c) & "_" & IIf(IsViewSample, "Sample", Norvaria_InvcCode)
            Dim xmlTemplate As String = IO.Path.Combine(folderTemplate, "einvoice_template.xml")
            If IO.File.Exists(xmlTemplate) = False Then
                errorMessage = "Missing XML Template File>>" & xmlTemplate
                Return False
            End If

            ' Every substitution below is a plain ordinal String.Replace on the whole text, so
            ' each one changes all occurrences and matching is case-sensitive ("@ContractNo" and
            ' "@contractNo" are separate slots).
            Dim sData As String = File.ReadAllText(xmlTemplate)

            sData = sData.Replace("@XMLFile", FileName & ".xml")
            sData = sData.Replace("@invoiceAppRecordId", xmlInner(Norvaria_invoiceAppRecordId, False))


            sData = sData.Replace("@invoiceType", xmlInner(MerchantInfo.Norvaria_MerchantID & "|" & Norvaria_SampleID, False))

            ''VAT
            Dim vatPercentageBill As String = Norvaria_vatPercentage.Replace("*", "X")
            ' Under the 406 VAT discount, a 5 or 10 percent rate is shown as, for example, "10% x
            ' 70 ". Items get the same wording in CreateItemsXMLTag.
            If (Norvaria_vatPercentage = "5" Or Norvaria_vatPercentage = "10") And isDiscoutVAT406 Then vatPercentageBill = Norvaria_vatPercentage & "% x 70 "
            ' This must run before "@vatPercentage" is replaced, because that shorter placeholder
            ' is a prefix of this one and would otherwise corrupt it.
            sData = sData.Replace("@vatPercentageBill", xmlInner(vatPercentageBill, False))


            sData = sData.Replace("@templateCode", xmlInner(Norvaria_SampleName, False))
            If Norvaria_ReferenNo <> "" Then
                sData = sData.Replace("@referentNo", xmlInner(Norvaria_ReferenNo, False))
            Else
                sData = sData.Replace("@referentNo", xmlInner(Norvaria_ReferenNo, False))
            End If
            If Norvaria_ReferenDate <> "" Then
                sData = sData.Replace("@referentDate", xmlInner(Norvaria_ReferenDate, False))
            Else
                ' A missing reference date is written as the "00/00/0000" placeholder date rather
                ' than left blank.
                sData = sData.Replace("@referentDate", xmlInner("00/00/0000", False))
            End If

            sData = sData.Replace("@ContractNo", xmlInner(Norvaria_ContractNo, False))
            sData = sData.Replace("@ContractDate", xmlInner(Norvaria_ContractDate, False))

            sData = sData.Replace("@printSample", IsViewSample.ToString)
            sData = sData.Replace("@numStatus", invStatusNum.ToString)
            ' A caller-supplied status text is substituted first. Once "@status" is gone, the
            ' status branches below find nothing left to replace, so the fixed value wins.
            If Not String.IsNullOrWhiteSpace(fixedStatusValue) Then sData = sData.Replace("@status", fixedStatusValue)
            ' PREPARE is not emitted itself; it falls back to the instance's own status field
            ' before the mapping below.
            If status = InvStatus.PREPARE Then status = Me.status
            If status = InvStatus.ADJUSTED Then
                sData = sData.Replace("@status", "ADJUSTED")
            ElseIf status = InvStatus.CHANGED Then
                sData = sData.Replace("@status", "CHANGED")
            ElseIf status = InvStatus.CANCELED Or status = InvStatus.DELETED Then
                ' Both CANCELED and DELETED are written as "DELETED".
                sData = sData.Replace("@status", "DELETED")
            ElseIf status = InvStatus.CONVERTED Then
                sData = sData.Replace("@status", "CONVERTED")
            Else
                sData = sData.Replace("@status", "")
            End If

            ' Only converted invoices set the print flag to True.
            If status = InvStatus.CONVERTED Then
                sData = sData.Replace("@printFlag", "True")
            Else
                sData = sData.Replace("@printFlag", "False")
            End If


            If Norvaria_adjustmentType = AdjType.ADJUSTED Then
                sData = sData.Replace("@adjustmentType", xmlInner("ADJUSTED", False))
            ElseIf Norvaria_adjustmentType = AdjType.CHANGED Then
                sData = sData.Replace("@adjustmentType", xmlInner("CHANGED", False))
            Else
                sData = sData.Replace("@adjustmentType", "")
            End If

            ' The original-invoice reference is filled when an original number exists or the
            ' invoice is itself an adjustment or replacement; otherwise the slot is emptied.
            If String.IsNullOrWhiteSpace(Norvaria_originalInvoice) = False Or status = InvStatus.ADJUSTED Or status = InvStatus.CHANGED Then
                ' When the original date equals this exact value, only the number and series are
                ' listed.
                If Norvaria_originalInvoiceDate = "08/08/9998" Then
                    sData = sData.Replace("@originalInvoice", xmlInner(String.Join(", ", New String() {"Số: " & Norvaria_originalInvoice, " Ký hiệu: " & Norvaria_originalInvoiceSign}), False))
                Else
                    ' A full reference needs number, form and series all non-blank. Dashes in the
                    ' form become slashes, so "01-GTKT" prints as "01/GTKT". Otherwise a fixed
                    ' text is used instead.
                    If Norvaria_originalInvoice.Trim <> "" And Norvaria_originalInvoiceSample.Trim <> "" And Norvaria_originalInvoiceSign.Trim <> "" Then
                        sData = sData.Replace("@originalInvoice", xmlInner(String.Join(", ", New String() {"Mẫu số: " & Norvaria_originalInvoiceSample.Replace("-", "/"), "Ký hiệu: " & Norvaria_originalInvoiceSign, "Số: " & Norvaria_originalInvoice, "Ngày: " & Norvaria_originalInvoiceDate}), False))
                    Else
                        sData = sData.Replace("@originalInvoice", xmlInner(String.Join(", ", New String() {"theo nội dung đính kèm"}), False))
                    End If

                End If
            Else
                sData = sData.Replace("@originalInvoice", "")
            End If

            ' In a custom format string "/" is the culture's date separator, so the output depends
            ' on the current culture's settings.
            Dim invoiceIssuedDate = Norvaria_InvcDate.ToString("dd/MM/yyyy")

            ' Sample prints, and invoices whose code is fetched after signing but not yet signed,
            ' show "00/00/0000". The same value fills @signedDate, @submittedDate and
            ' Norvaria_invoiceIssuedDate.
            If status = InvStatus.SAMPLE Or (Not IsSigned And IsGetCodeAfter) Then invoiceIssuedDate = "00/00/0000"
            ' From here on, this single date string feeds the issued, signed and submitted dates
            ' and the Norvaria_invoiceIssuedDate field.
            sData = sData.Replace("@invoiceSeries", xmlInner(Norvaria_InvcSign, False))

            sData = sData.Replace("@invoiceNumber", xmlInner(Norvaria_InvcCode, False))
            Dim invoiceName = "HÓA ĐƠN GIÁ TRỊ GIA TĂNG"

            ' These checks run in sequence and each match overwrites the last, so a form name
            ' containing both "GTTT" and "HGDL" gets the HGDL title.
            If Norvaria_SampleName.ToUpper.Contains("XKNB") Then
                invoiceName = "PHIẾU XUẤT KHO KIÊM VẬN CHUYỂN NỘI BỘ"
            End If
            If Norvaria_SampleName.ToUpper.Contains("GTTT") Then
                invoiceName = "HÓA ĐƠN BÁN HÀNG"
            End If
            If Norvaria_SampleName.ToUpper.Contains("HGDL") Then
                invoiceName = "PHIẾU XUẤT KHO HÀNG GỬI BÁN ĐẠI LÝ"
            End If

            sData = sData.Replace("@invoiceName", xmlInner(invoiceName, False))

            ' "@invoiceIssuedDate" is replaced before "@invoiceIssued..."-style shorter names
            ' could clash; the name set here has no shorter prefix among the placeholders.
            sData = sData.Replace("@invoiceIssuedDate", xmlInner(invoiceIssuedDate, False))
            sData = sData.Replace("@signedDate", xmlInner(invoiceIssuedDate, False))
            Norvaria_invoiceIssuedDate = Funtion.retString(invoiceIssuedDate)

            If status <> InvStatus.CONVERTED Then
                sData = sData.Replace("@submittedDate", xmlInner(invoiceIssuedDate, False))
            Else
                ' For a converted invoice, the submitted date is the invoice date only when that
                ' date is later than dateNow. Otherwise dateNow is used, so converting on 10/05 an
                ' invoice dated 01/05 shows 10/05.
                If Norvaria_InvcDate.Date.CompareTo(dateNow.Date) > 0 Then
                    sData = sData.Replace("@submittedDate", xmlInner(invoiceIssuedDate, False))
                Else
                    sData = sData.Replace("@submittedDate", xmlInner(Format(dateNow, "dd/MM/yyyy"), False))

                End If
            End If
            ' Currency code, exchange rate and fee total go in without passing through xmlInner,
            ' unlike most other values.
            sData = sData.Replace("@currencyCode", Norvaria_MoneyType)
            sData = sData.Replace("@ExchangeRate", Norvaria_MoneyRate)

            sData = sData.Replace("@moneyTypeNote", xmlInner(Norvaria_MoneyTypeNote, False))

            ' A blank payment method falls back to a fixed default wording.
            sData = sData.Replace("@paymentMethodName", xmlInner(IIf(Norvaria_paymentMethodName.Trim <> "", Norvaria_paymentMethodName, "Tiền mặt/Chuyển khoản"), False))

            sData = sData.Replace("@sellerLegalName", xmlInner(MerchantInfo.Norvaria_MerchantName, False))
            sData = sData.Replace("@sellerTaxCode", xmlInner(MerchantInfo.Norvaria_TaxNumber, False))
            sData = sData.Replace("@sellerAddressLine", xmlInner(MerchantInfo.Norvaria_FullAddress, False))
            sData = sData.Replace("@sellerPhoneNumber", xmlInner(MerchantInfo.Norvaria_Tel, False))
            sData = sData.Replace("@sellerFaxNumber", xmlInner(MerchantInfo.Norvaria_Fax, False))
            sData = sData.Replace("@sellerWebsite", xmlInner(MerchantInfo.Norvaria_Website, False))
            sData = sData.Replace("@sellerEmail", xmlInner(MerchantInfo.Norvaria_MerchantEmail, False))
            sData = sData.Replace("@sellerBankName", xmlInner(MerchantInfo.Norvaria_BankAddress, False))
            sData = sData.Replace("@sellerBankAccount", xmlInner(MerchantInfo.Norvaria_BankNumber, False))
            sData = sData.Replace("@sellerSignedPersonName", xmlInner(MerchantInfo.Norvaria_PersonOfMerchant, False))
            sData = sData.Replace("@invoiceNote", xmlInner(Norvaria_Note.Trim, False))
            sData = sData.Replace("@remarks", xmlInner(Norvaria_Remarks.Trim, False))

            sData = sData.Replace("@buyerDisplayName", xmlInner(Norvaria_buyerDisplayName, False))
            sData = sData.Replace("@buyerLegalName", xmlInner(Norvaria_buyerLegalName, False))
            sData = sData.Replace("@buyerTaxCode", xmlInner(Norvaria_buyerTaxCode, False))
            sData = sData.Replace("@buyerAddressLine", xmlInner(Norvaria_buyerAddressLine, False))
            sData = sData.Replace("@buyerPhoneNumber", xmlInner(Norvaria_buyerPhoneNumber, False))
            sData = sData.Replace("@buyerEmail", xmlInner(Norvaria_buyerEmail, False))

            ' Buyer bank name and account are filled only when the bank info is non-blank, so an
            ' account number alone is dropped.
            If Norvaria_buyerBankInfo.Trim <> "" Then
                sData = sData.Replace("@buyerBankName", xmlInner(Norvaria_buyerBankInfo, False))
                sData = sData.Replace("@buyerBankAccount", xmlInner(Norvaria_buyerBankNumber, False))
            Else
                sData = sData.Replace("@buyerBankAccount", "")
                sData = sData.Replace("@buyerBankName", "")
            End If


            ' The three list placeholders are replaced by whole XML fragments built from the
            ' lists, not by single values.
            sData = sData.Replace("@INVOICE_ITEMS@", CreateItemsXMLTag(Norvaria_Items_List))

            sData = sData.Replace("@Table_VAT@", CreateTaxBreakXMLTag(Norvaria_TaxBreak_List))

            sData = sData.Replace("@OTHER_FEES_ITEMS@", CreateFeeXMLTag(Norvaria_Fees_List))

            sData = sData.Replace("@totalFeeAmount", totalFeeAmount)
            sData = sData.Replace("@totalAmountWithVATInWords", xmlInner(Norvaria_totalAmountWithVATInWords, False))
            sData = sData.Replace("@readAmountWithVATInWordsENG", xmlInner(Norvaria_readAmountWithVATInWordsENG, False))

            sData = sData.Replace("@totalAmountWithoutVAT", xmlInner(Norvaria_totalAmountWithoutVAT, False))
            sData = sData.Replace("@totalAmountWithVAT", xmlInner(Norvaria_totalAmountWithVAT, False))
            sData = sData.Replace("@vatPercentage", xmlInner(vatPercentageBill, False))
            sData = sData.Replace("@vatNone", xmlInner(vatNone, False))
            sData = sData.Replace("@vatTaxableAmount", xmlInner(Norvaria_vatTaxableAmount, False))
            sData = sData.Replace("@vatTaxAmount", xmlInner(Norvaria_vatTaxAmount, False))
            sData = sData.Replace("@totalVATAmount", xmlInner(Norvaria_TotalVATAmount, False))

            ' Only the exact text "0" is treated as no discount and left empty; a value such as
            ' "0.00" is still printed.
            sData = sData.Replace("@discountAmount", xmlInner(IIf(Norvaria_DiscountAmt = "0", "", Norvaria_DiscountAmt), False))
            sData = sData.Replace("@isDiscountAmtPos", xmlInner(Norvaria_isDiscountAmtPos, False))
            sData = sData.Replace("@userDefines", xmlInner(Norvaria_userDefines, False))
            sData = sData.Replace("@systemCode", xmlInner(Norvaria_systemCode, False))
            sData = sData.Replace("@qrCodeData", xmlInner(Norvaria_qrCodeData.ToUpper, False))

            sData = sData.Replace("@serviceChargePercent", xmlInner(Norvaria_ServiceChargePercent, False))
            sData = sData.Replace("@serviceChargeAmnt", xmlInner(Norvaria_ServiceChargeAmnt, False))

            sData = sData.Replace("@privateCode", xmlInner(PrivateCode.ToUpper, False))
            sData = sData.Replace("@cmpnKey", xmlInner(MerchantInfo.Norvaria_CmpnKey.ToUpper, False))
            sData = sData.Replace("@numberOrder", xmlInner(Beltetor_numberOrder, False))
            sData = sData.Replace("@truck", xmlInner(Beltetor_truck, False))
            sData = sData.Replace("@plantName", xmlInner(Beltetor_plantName, False))
            sData = sData.Replace("@plantAddress", xmlInner(Beltetor_plantAddress, False))
            sData = sData.Replace("@shipToCustomer", xmlInner(Beltetor_shipToCustomer, False))
            sData = sData.Replace("@billingDoc", xmlInner(Beltetor_billingDoc, False))
            sData = sData.Replace("@SubTtQt", xmlInner(Beltetor_SubTtQt, False))
            sData = sData.Replace("@custCode", xmlInner(buyerCsID, False))

            sData = sData.Replace("@courseDate", xmlInner(Format(courseDate, "dd/MM/yyyy"), False))
            sData = sData.Replace("@courseType", xmlInner(courseType, False))
            sData = sData.Replace("@course", xmlInner(course, False))
            sData = sData.Replace("@billDetail", xmlInner(billDetail, False))
            ' Flags use different encodings per placeholder: this one and "@printSample" use
            ' True/False, while "@isTeleSale" and the discount flags below use 1/0.
            sData = sData.Replace("@isNotDataSystem", CStr(IIf(isNotDataSystem, "True", "False")))
            sData = sData.Replace("@staffSeller", xmlInner(staffSeller, False))
            sData = sData.Replace("@staffShipper", xmlInner(staffShipper, False))

            sData = sData.Replace("@addressShipping", xmlInner(addressShipping, False))
            sData = sData.Replace("@buyerCode", xmlInner(buyerCode, False))
            sData = sData.Replace("@otherField1", xmlInner(otherField1, False))
            sData = sData.Replace("@deliverOrder", xmlInner(deliverOrder, False))
            sData = sData.Replace("@deliverDate", xmlInner(Format(deliverDate, "dd/MM/yyyy"), False))
            sData = sData.Replace("@isTeleSale", CStr(IIf(isTeleSale, 1, 0)))
            sData = sData.Replace("@totalQtty", xmlInner(totalQtty, False))

            sData = sData.Replace("@contractNo", xmlInner(contractNo, False))
            sData = sData.Replace("@contractDate", xmlInner(Format(contractDate, "dd/MM/yyyy"), False))
            sData = sData.Replace("@providerTaxcode", xmlInner(providerTaxcode, False))
            sData = sData.Replace("@providerCode", xmlInner(providerCode, False))

            sData = sData.Replace("@publicURL", xmlInner(publicURL, False))

            sData = sData.Replace("@adjTypeNumber", xmlInner(CStr(adjTypeNumber), False))
            sData = sData.Replace("@isDiscountByNQ406", CStr(IIf(isDiscoutVAT406, 1, 0)))
            ' IsHDBH is 1 exactly when the sample type is GTTT.
            sData = sData.Replace("@IsHDBH", CStr(IIf(Norvaria_SampleType = InvSampleType.GTTT, 1, 0)))
            sData = sData.Replace("@IsDiscoutVAT152022", CStr(IIf(IsDiscoutVAT152022, 1, 0)))

            sData = sData.Replace("@DscnAmntVAT152022", DscnAmntVAT152022)
            sData = sData.Replace("@invoiceSigned", "")

            sData = sData.Replace("@numberOrder", "")
            sData = sData.Replace("@truck", "")
            sData = sData.Replace("@plantName", "")
            sData = sData.Replace("@plantAddress", "")
            sData = sData.Replace("@shipToCustomer", "")
            sData = sData.Replace("@billingDoc", "")
            sData = sData.Replace("@custCode", "")

            ' Parsing the filled text makes any result that is not well-formed XML throw. The
            ' catch below turns that into errorMessage and False, and nothing is written in that
            ' case.
            Dim xmlDoc = New XmlDocument
            xmlDoc.PreserveWhitespace = False
            xmlDoc.LoadXml(sData)
            ' Saving through XmlDocument with PreserveWhitespace off rewrites the layout and
            ' overwrites any existing file at saveTo.
            xmlDoc.Save(saveTo)


        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        End Try

        Return True
    End Function
    Public Sub GenHtml(xmlDataFile As String, xsltFile As String, saveTo As String, Optional ByRef InvoiceHtml As String = "",
                       Optional ByRef InvoiceXslt As String = "", Optional ByRef InvoiceXml As String = "")
        Try

            ' The output folder decides where a copied stylesheet goes.
            Dim folderContainTemp As String = Path.GetDirectoryName(saveTo)
            ' A blank stylesheet path, or one in a different folder from saveTo (compared
            ' case-insensitively), causes the configured template from rootStoreFolder\Template to
            ' be copied next to the output.
            If String.IsNullOrEmpty(xsltFile.Trim) OrElse Path.GetDirectoryName(saveTo).ToUpper <> Path.GetDirectoryName(xsltFile).ToUpper() Then
                ' For a rooted saveTo, Path.Combine returns the second argument unchanged, so
                ' "C:\out\inv.html" becomes "C:\out\inv.xslt". Every ".html" in the path is
                ' swapped, not only the extension.
                Dim xslttemp As String = Path.Combine(folderContainTemp, saveTo.Replace(".html", ".xslt"))
                ' The copy overwrites an existing file of that name.
                File.Copy(Path.Combine(rootStoreFolder, "Template", Me.Norvaria_XsltFile), xslttemp, True)
                xsltFile = xslttemp
            End If


            InvoiceXslt = IO.File.ReadAllText(xsltFile)

            ' The background and logo placeholders are filled with base64 data from the instance.
            If InvoiceXslt.Contains("@IMAGE_BACKGROUND@") Then
                InvoiceXslt = InvoiceXslt.Replace("@IMAGE_BACKGROUND@", Norvaria_BackgroundBase64)
            End If
            If InvoiceXslt.Contains("@COMPANY_LOGO@") Then
                InvoiceXslt = InvoiceXslt.Replace("@COMPANY_LOGO@", Norvaria_LogoBase64)
            End If
            ' The stylesheet file is rewritten with the injected images, so the change persists on
            ' disk and a later call finds no placeholders left to replace.
            File.WriteAllText(xsltFile, InvoiceXslt)

            Dim xslt = New XslCompiledTransform()
            Dim args As New XsltArgumentList

            ' The stylesheet is loaded from the file just written, so it includes the injected
            ' images.
            xslt.Load(xsltFile)

            Dim sb = New StringBuilder()
            Dim writer = New StringWriter(sb)


            Dim reader As XmlReader = XmlReader.Create(xmlDataFile)

            Try
                ' Transform errors only show a message box and execution continues. The HTML then
                ' holds whatever was written before the failure, possibly nothing, and is still
                ' saved.
                xslt.Transform(reader, args, writer)
            Catch ex As Exception
                Util.ShowMessage(Util.MessageType.Error, "Lổi chuyển đổi xem in của mẫu !" & vbCrLf & ex.Message, "")
            End Try


            InvoiceHtml = sb.ToString
            ' Callers receive the stylesheet, the produced HTML and the raw data XML through the
            ' ByRef parameters.
            InvoiceXml = File.ReadAllText(xmlDataFile)

            writer.Close()
            sb.Clear()

            reader.Close()
            ' Written after the reader is closed; the HTML file at saveTo is overwritten.
            File.WriteAllText(saveTo, InvoiceHtml)

            ' The stylesheet name is handed to Funtion before its cleanup call runs.
            Funtion.Norvaria_XsltFile = Norvaria_XsltFile
            Funtion.CreateFileTemp_ClearProcess("WELMENO", False, "fix_using", False, False, False, False, "21")

        Catch ex As Exception
        End Try
    End Sub

    Private Function CreateItemsXMLTag(invDetail As List(Of InvItem)) As String
        If invDetail Is Nothing OrElse invDetail.Count = 0 Then Return "<inv:items />" & vbCrLf
        Dim rows = "<inv:items>" & vbCrLf

        If invDetail IsNot Nothing Then
            ' List.Sort works in place, so the caller's list stays reordered by lineOrder after
            ' this call.
            invDetail.Sort(Function(x, y) x.lineOrder.CompareTo(y.lineOrder))

            Dim c = 0
            Dim lineNumber = 0
            Dim item As InvItem = New InvItem

            For c = 0 To invDetail.Count - 1
                item = invDetail(c)

                rows &= Space(4) & "<inv:item>" & vbCrLf
                ' Rows whose view type is "note" or "accessories" (any case) get no line number
                ' and do not advance the counter. For the order product, note, product, the
                ' numbers are 1, none, 2.
                If item.itemViewType.ToLower <> "note" AndAlso item.itemViewType.ToLower <> "accessories" Then
                    lineNumber += 1
                    rows &= createXMLNode("inv:lineNumber", CStr(lineNumber), True, 8, False)
                End If
                ' lineOrder is emitted for every row, so notes keep their position even without a
                ' line number.
                rows &= createXMLNode("inv:lineOrder", CStr(item.lineOrder), True, 8, False)

                rows &= createXMLNode("inv:itemCode", item.itemCode, True, 8, True)
                rows &= createXMLNode("inv:itemName", item.itemName, True, 8, True)
                rows &= createXMLNode("inv:unitName", item.unitName, True, 8, True)
                rows &= createXMLNode("inv:ItemPack", item.itemPack, True, 8, True)
                rows &= createXMLNode("inv:ItemDate", item.itemDate, True, 8, False)
                rows &= createXMLNode("inv:itemOrigin", item.itemOrigin, True, 8, False)
                rows &= createXMLNode("inv:itemMtfCompany", item.itemMftCompany, True, 8, False)
                rows &= createXMLNode("inv:ItemDscnAmnt", item.itemDscnAmnt, True, 8, False)
                rows &= createXMLNode("inv:ItemDscnAmnt_Text", item.itemDscnAmnt_Text, True, 8, False)
                rows &= createXMLNode("inv:unitPrice", item.unitPrice, True, 8, False)
                rows &= createXMLNode("inv:unitPrice_Text", item.unitPrice_Text, True, 8, False)
                rows &= createXMLNode("inv:quantity", item.quantity, True, 8, False)
                rows &= createXMLNode("inv:quantity_Text", item.quantity_Text, True, 8, False)
                rows &= createXMLNode("inv:itemTotalAmountWithoutVat", item.itemTotalAmountWithoutVat, True, 8, False)
                rows &= createXMLNode("inv:itemTotalAmountWithoutVat_Text", item.itemTotalAmountWithoutVat_Text, True, 8, False)

                Dim vatp = item.vatPercentage
                ' Mirrors the header rule in CreateXMLData: under the 406 discount, an item at 5
                ' or 10 percent shows "10% x 70", without the header's trailing space.
                If isDiscoutVAT406 And (vatp = "5" Or vatp = "10") Then vatp &= "% x 70"
                rows &= createXMLNode("inv:vatPercentage", vatp, True, 8, False)
                rows &= createXMLNode("inv:vatAmount", item.vatAmount, True, 8, False)
                rows &= createXMLNode("inv:vatAmount_Text", item.vatAmount_Text, True, 8, False)
                rows &= createXMLNode("inv:vatNone", item.vatNone, True, 8, False)
                rows &= createXMLNode("inv:currency", item.currency, True, 8, False)
                rows &= createXMLNode("inv:itemNote", item.itemNote, True, 8, False)
                rows &= createXMLNode("inv:isAdjust", item.isAdjust.ToString, True, 0, False)
                rows &= createXMLNode("inv:isIncreaseItem", item.isIncreaseItem.ToString, True, 0, False)
                rows &= createXMLNode("inv:isShowSaleQtty", item.isShowSaleQtty.ToString, True, 0, False)
                rows &= Space(4) & "</inv:item>" & vbCrLf

            Next
        End If

        ' Each row is built by repeated string concatenation, so the cost grows with the square of
        ' the item count for long lists.
        rows &= "</inv:items>" & vbCrLf
        Return rows
    End Function

End Class
