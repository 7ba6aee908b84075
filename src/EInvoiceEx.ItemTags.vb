' Builds the item-line part of an invoice XML document as text. Each function sorts the given item
' list in place by lineOrder, writes one HHDVu element per item and adds optional summary rows
' after the items. CreateItemsXMLTag_Tax writes a layout with Ten and a simple rate rule.
' CreateItemsXMLTag_TT78 writes a layout with MHHDVu and THHDVu, handles more rate codes and
' adjustment invoices, and can add commercial-discount and service-charge rows. Both read
' class-level flags and sample settings that must be set before the call, and both change item
' fields (unit name, amounts) before writing them.
Partial Public Class EInvoiceEx

    ''' <summary>
    ''' Returns an empty string for a null or empty list. Otherwise it returns the concatenated
    ''' HHDVu elements, with STT numbering that counts only ordinary rows.
    ''' </summary>
    Private Function CreateItemsXMLTag_Tax(invDetail As List(Of InvItem)) As String
        If invDetail Is Nothing OrElse invDetail.Count = 0 Then
            Return ""
        End If
        Dim renderData As String = ""
        Dim stt As Integer = 0
        If invDetail IsNot Nothing Then
            ' Sorts the caller's list in place, so the list stays in lineOrder after the call.
            invDetail.Sort(Function(x, y) x.lineOrder.CompareTo(y.lineOrder))
            Dim itemNumber As Integer = 0
            Dim item_TChat As Short
            Dim item_TSuat As String
            Dim it As New InvItem
            For itemNumber = 0 To invDetail.Count - 1
                it = invDetail(itemNumber)
                item_TChat = 1 '1: thuc te
                item_TSuat = "KHAC"
                ' "note" rows get TChat 4 and an empty unit. The unit is cleared here, so the
                ' "none" check on the next line no longer matches such a row.
                If it.unitName.ToLower = "note" Then item_TChat = 4 : it.unitName = ""
                If it.unitName.ToLower = "none" Then it.unitName = ""
                ' "VAT0-00" becomes "KCT". Any other code uses the raw percentage, so a
                ' vatPercentage of "10" gives "10%".
                If it.vatNone = "VAT0-00" Then
                    item_TSuat = "KCT"
                Else
                    item_TSuat = it.vatPercentage & "%"
                End If
                ' Information-only adjustments blank out the numbers of every row unless IsItemDC
                ' is set. Each row then carries a zero amount, the unit "/" and TChat 4.
                If isAdjustInfo And Not IsItemDC Then
                    it.quantity = 0
                    it.unitPrice = 0
                    it.itemDscnAmnt = 0
                    it.itemTotalAmountWithoutVat = 0
                    it.unitName = "/"
                    item_TChat = 4
                    item_TSuat = "KHAC"
                    it.vatAmount = 0
                End If
                renderData += Space(4) & "<HHDVu>" & vbCrLf
                renderData &= createXMLNode("TChat", item_TChat, True, 8, False)
                ' STT counts only rows that are neither note nor accessories. Items [product,
                ' note, product] get STT 1, no STT, then 2.
                If it.itemViewType.ToLower <> "note" AndAlso it.itemViewType.ToLower <> "accessories" Then
                    stt += 1
                    renderData &= createXMLNode("STT", stt, True, 8, False)
                End If
                renderData &= createXMLNode("Ten", it.itemName, True, 8, True)
                renderData &= createXMLNode("DVTinh", it.unitName, True, 8, True)
                renderData &= createXMLNode("SLuong", it.quantity, True, 8, False)
                renderData &= createXMLNode("DGia", it.unitPrice, True, 8, False)
                renderData &= createXMLNode("STCKhau", it.itemDscnAmnt, True, 8, False)
                renderData &= createXMLNode("TLCKhau", it.itemDscnRate, True, 8, False)
                renderData &= createXMLNode("ThTien", it.itemTotalAmountWithoutVat, True, 8, False)
                If Not Norvaria_SampleName.Contains("02GTTT") Then 'bmau KTT thi ko add thue suat
                    ' With isDiscoutVAT406 set, rates of 5 and 10 get a suffix, so "10%" becomes
                    ' "10% x 70%". Other rates are written unchanged.
                    renderData &= createXMLNode("TSuat", item_TSuat & IIf((it.vatPercentage = "5" Or it.vatPercentage = "10") And isDiscoutVAT406, " x 70%", ""), True, 8, False)
                End If

                renderData &= "<TTKhac>" & vbCrLf
                ' lineOrder is written only when it differs from the default value of its type.
                ' The other TTin entries are written only when their field is non-empty.
                If it.lineOrder <> Nothing Then renderData &= "<TTin type=""lineOrder""><TTruong>Thứ tự hiển thị</TTruong><KDLieu>Number</KDLieu><DLieu>" & it.lineOrder & "</DLieu></TTin>" & vbCrLf
                If it.itemCode <> "" Then renderData &= "<TTin type=""itemCode""><TTruong>Mã sản phẩm</TTruong><KDLieu>String</KDLieu><DLieu>" & xmlInner(it.itemCode, False) & "</DLieu></TTin>" & vbCrLf
                If it.itemPack <> "" Then renderData &= "<TTin type=""itemPack""><TTruong>Số lô sản phẩm</TTruong><KDLieu>String</KDLieu><DLieu>" & xmlInner(it.itemPack, False) & "</DLieu></TTin>" & vbCrLf
                If it.itemDate <> "" Then renderData &= "<TTin type=""itemDate""><TTruong>Hạn sử dụng</TTruong><KDLieu>String</KDLieu><DLieu>" & xmlInner(it.itemDate, False) & "</DLieu></TTin>" & vbCrLf
                If it.itemOrigin <> "" Then renderData &= "<TTin type=""itemOrigin""><TTruong>Xuất xứ</TTruong><KDLieu>String</KDLieu><DLieu>" & xmlInner(it.itemOrigin, False) & "</DLieu></TTin>" & vbCrLf
                If it.itemMftCompany <> "" Then renderData &= "<TTin type=""itemMtfCompany""><TTruong>Công ty sản xuất</TTruong><KDLieu>String</KDLieu><DLieu>" & xmlInner(it.itemMftCompany, False) & "</DLieu></TTin>" & vbCrLf
                If it.vatAmount <> "" Then renderData &= "<TTin type=""itemVatAmount""><TTruong>Tiền thuế sản phẩm</TTruong><KDLieu>Number</KDLieu><DLieu>" & it.vatAmount & "</DLieu></TTin>" & vbCrLf
                renderData &= "</TTKhac>" & vbCrLf
                renderData &= Space(4) & "</HHDVu>" & vbCrLf
            Next
            'dong giam gia theo 15/2022
            If IsDiscoutVAT152022 Then
                renderData &= Space(4) & "<HHDVu>" & vbCrLf
                renderData &= createXMLNode("TChat", 4, True, 8, False)
                renderData &= createXMLNode("DVTinh", "note", True, 8, False)
                renderData &= createXMLNode("Ten", xmlInner("Đã giảm " & retNumeric(DscnAmntVAT152022) & " tương ứng 20% mức tỷ lệ % để tính thuế giá trị gia tăng  theo Nghị quyết số 43/2022/QH15", False), True, 8, True)
                renderData &= createXMLNode("ThTien", DscnAmntVAT152022, True, 8, False)
                renderData &= "<TTKhac>" & vbCrLf
                renderData &= "<TTin type=""isDiscoutVAT152022""><TTruong>Giảm 20% theo Nghị quyết số 43/2022/QH15</TTruong><KDLieu>Number</KDLieu><DLieu>1</DLieu></TTin>" & vbCrLf
                renderData &= "</TTKhac>" & vbCrLf
                renderData &= Space(4) & "</HHDVu>" & vbCrLf
            End If
        End If

        Return renderData
    End Function


    ''' <summary>
    ''' Works like CreateItemsXMLTag_Tax but with the TT78 tag set. It also handles adjustment types
    ''' 2 and 3, and can add a commercial-discount row built from ckThuongMaiName and gtriCKTMai. It
    ''' can also add a service-charge row.
    ''' </summary>
    Private Function CreateItemsXMLTag_TT78(invDetail As List(Of InvItem), Optional ckThuongMaiName As String = "", Optional gtriCKTMai As Double = 0) As String
        If invDetail Is Nothing OrElse invDetail.Count = 0 Then
            Return ""
        End If
        Dim renderData As String = ""
        If invDetail IsNot Nothing Then
            invDetail.Sort(Function(x, y) x.lineOrder.CompareTo(y.lineOrder))
            Dim itemNumber As Integer = 0
            Dim item_TChat As Short
            Dim item_TSuat As String
            Dim SuatVatRieng As String = "phatht"
            ' Set when any row has itemViewType "discount". It then suppresses the summary
            ' commercial-discount row at the end.
            Dim haveDiscountByItemCode As Boolean = False 'ck ma san pham
            Dim it As New InvItem
            Dim stt As Integer = 0
            For itemNumber = 0 To invDetail.Count - 1
                it = invDetail(itemNumber)
                item_TChat = 1 '1: thuc te
                item_TSuat = "KHAC"
                ' Later checks override earlier ones. A row with unit "note" and view type
                ' "discount" ends with TChat 3. The adjustment block below can still force the
                ' value to 4.
                If it.unitName.ToLower = "note" Then item_TChat = 4 : it.unitName = ""
                If it.itemViewType.ToLower = "promo" Then item_TChat = 2
                If it.unitName.ToLower = "-gttt" Or it.itemViewType.ToLower = "discount" Then item_TChat = 3
                If it.itemViewType.ToLower = "discount" Then haveDiscountByItemCode = True

                ' Clears the unit only after it has been used to pick TChat. This way "-gttt"
                ' still sets type 3 and then prints as an empty unit.
                If it.unitName.ToLower = "none" Or it.unitName.ToLower = "-gttt" Then it.unitName = ""
                If it.vatNone = "VAT0-00" Then
                    item_TSuat = "KCT"
                ElseIf it.vatNone = "VAT2-00" Then
                    item_TSuat = "KKKNT"
                ElseIf it.vatNone = "VAT1-X" Then
                    item_TSuat = "KHAC:5.26%"
                ElseIf it.vatNone = "VAT-KHAC" Then
                    ' Formats the numeric value of vatPercentage with at most two decimals and
                    ' invariant culture, so the separator is always a dot. A value of "8.5" gives
                    ' "KHAC:8.5%".
                    item_TSuat = "KHAC:" & retNumericOfString(it.vatPercentage, "", "").ToString("##.##", System.Globalization.CultureInfo.InvariantCulture) & "%" 'xem xet them %
                Else
                    item_TSuat = it.vatPercentage & "%"
                    ' Under isDiscoutVAT406, rates 5 and 10 are replaced by 70% of their value: 5
                    ' gives "KHAC:3.5%" and 10 gives "KHAC:7%". Other rates keep the "n%" form.
                    If it.vatPercentage <> "0" And isDiscoutVAT406 Then
                        If it.vatPercentage = "5" Then
                            item_TSuat = "KHAC:3.5%"
                        End If
                        If it.vatPercentage = "10" Then
                            item_TSuat = "KHAC:7%"
                        End If
                    End If
                End If

                If isAdjustInfo And Not IsItemDC Then
                    it.quantity = 0
                    it.unitPrice = 0
                    it.itemDscnAmnt = 0
                    it.itemTotalAmountWithoutVat = 0
                    it.unitName = "/"
                    item_TChat = 4
                    item_TSuat = "KHAC"
                    it.vatAmount = 0
                End If


                ' Type 3 turns the row's amounts negative and type 2 keeps their sign. Only
                ' positive values get the minus, so "1500" becomes "-1500" and "-1500" stays as it
                ' is. A blank amount reads as 0 and is left as it is.
                Dim isDecreaseAdjust As Boolean = (adjTypeNumber = 3)
                Dim isIncreaseAdjust As Boolean = (adjTypeNumber = 2)

                '-- xet HDDC; truong hop adjust kieu 3 va value am
                Dim itemPriceReplace As String = ""
                Dim itemQrtyReplace As String = ""

                If isDecreaseAdjust Or isIncreaseAdjust Then
                    If isDecreaseAdjust Then
                        If retNumeric(it.itemTotalAmountWithoutVat) > 0 Then
                            it.itemTotalAmountWithoutVat = "-" & it.itemTotalAmountWithoutVat
                        End If

                        If retNumeric(it.vatAmount) > 0 Then
                            it.vatAmount = "-" & it.vatAmount
                        End If
                    End If


                    ' For a quantity adjustment, the quantity is prefixed with "-" on a decrease.
                    ' Unlike the amounts above, the sign of the quantity is not checked first. The
                    ' original unit price moves to orgPrice and DGia is not written. With quantity
                    ' "2", price "50000" and type 3, the output is SLuong "-2" and orgPrice 50000.
                    If it.ajdType = "qtty" Then
                        it.quantity = IIf(isDecreaseAdjust, "-", "") & it.quantity
                        itemPriceReplace = it.unitPrice
                        it.unitPrice = ""
                    End If

                    If it.ajdType = "price" Then
                        it.unitPrice = IIf(isDecreaseAdjust, "-", "") & it.unitPrice
                        itemQrtyReplace = it.quantity
                        it.quantity = ""
                    End If

                    ' A VAT-only adjustment writes neither quantity nor price. Both originals go
                    ' to the orgQtty and orgPrice TTin entries.
                    If it.ajdType = "vat" Then
                        itemPriceReplace = it.unitPrice
                        itemQrtyReplace = it.quantity
                        it.unitPrice = ""
                        it.quantity = ""
                    End If

                End If


                renderData += Space(4) & "<HHDVu>" & vbCrLf

                ' Accessories rows always print TChat 4, but item_TChat keeps its computed value.
                ' The STT, discount and TSuat checks below therefore test accessories separately
                ' or treat them by their computed type.
                If it.itemViewType.ToLower = "accessories" Then
                    renderData &= createXMLNode("TChat", "4", True, 8, False)
                Else
                    renderData &= createXMLNode("TChat", item_TChat, True, 8, False)
                End If

                If Not item_TChat = 4 AndAlso it.itemViewType.ToLower <> "accessories" Then
                    stt += 1
                    renderData &= createXMLNode("STT", stt, True, 8, False)
                End If

                renderData &= createXMLNode("MHHDVu", it.itemCode, True, 8, False)
                renderData &= createXMLNode("THHDVu", it.itemName, True, 8, True)
                renderData &= createXMLNode("DVTinh", it.unitName, True, 8, True)
                ' Adjustment rows write DGia before SLuong and drop both for TChat 4. Normal rows
                ' write SLuong then DGia, and TChat 4 rows still get DGia there.
                If isDecreaseAdjust Or isIncreaseAdjust Then
                    If it.unitPrice <> "" And Not item_TChat = 4 Then renderData &= createXMLNode("DGia", it.unitPrice, True, 8, False)
                    If it.quantity <> "" And Not item_TChat = 4 Then renderData &= createXMLNode("SLuong", it.quantity, True, 8, False)
                Else
                    If it.quantity <> "" And Not item_TChat = 4 Then renderData &= createXMLNode("SLuong", it.quantity, True, 8, False)
                    If it.unitPrice <> "" Then renderData &= createXMLNode("DGia", it.unitPrice, True, 8, False)
                End If

                ' The discount amount and rate are written only for TChat 1 rows whose discount is
                ' non-zero.
                If item_TChat = 1 Then
                    If retNumeric(it.itemDscnAmnt) <> 0 Then
                        renderData &= createXMLNode("STCKhau", it.itemDscnAmnt, True, 8, False)
                        renderData &= createXMLNode("TLCKhau", it.itemDscnRate, True, 8, False)
                    End If

                End If

                If it.itemTotalAmountWithoutVat <> "" Then
                    renderData &= createXMLNode("ThTien", it.itemTotalAmountWithoutVat, True, 8, False)
                End If

                ' TSuat is left out for samples whose name contains "02GTTT" or equals "2", for
                ' TChat 4 rows, and for the HGDL, GTTT and XKNB sample types.
                If Not Norvaria_SampleName.Contains("02GTTT") And Norvaria_SampleName <> "2" And Not item_TChat = 4 And Not Norvaria_SampleType = InvSampleType.HGDL And Not Norvaria_SampleType = InvSampleType.GTTT And Not Norvaria_SampleType = InvSampleType.XKNB Then 'bmau KTT thi ko add thue suat
                    renderData &= createXMLNode("TSuat", item_TSuat, True, 8, False)
                    ' The first TSuat written is kept and reused for the commercial discount row
                    ' and the service charge row. It stays "phatht" if no row wrote a TSuat, and
                    ' those rows then get no TSuat either.
                    If SuatVatRieng = "phatht" Then
                        SuatVatRieng = item_TSuat
                    End If
                End If

                renderData &= "<TTKhac>" & vbCrLf
                ' Unlike the Tax layout, lineOrder is written for every row.
                renderData &= "<TTin type=""lineOrder""><TTruong>Thứ tự hiển thị</TTruong><KDLieu>Number</KDLieu><DLieu>" & it.lineOrder & "</DLieu></TTin>" & vbCrLf
                If it.itemCode <> "" Then renderData &= "<TTin type=""itemCode""><TTruong>Mã sản phẩm</TTruong><KDLieu>String</KDLieu><DLieu>" & xmlInner(it.itemCode, False) & "</DLieu></TTin>" & vbCrLf
                If it.itemPack <> "" Then renderData &= "<TTin type=""itemPack""><TTruong>Số lô sản phẩm</TTruong><KDLieu>String</KDLieu><DLieu>" & xmlInner(it.itemPack, False) & "</DLieu></TTin>" & vbCrLf
                If it.itemDate <> "" Then renderData &= "<TTin type=""itemDate""><TTruong>Hạn sử dụng</TTruong><KDLieu>String</KDLieu><DLieu>" & xmlInner(it.itemDate, False) & "</DLieu></TTin>" & vbCrLf
                If it.itemOrigin <> "" Then renderData &= "<TTin type=""itemOrigin""><TTruong>Xuất xứ</TTruong><KDLieu>String</KDLieu><DLieu>" & xmlInner(it.itemOrigin, False) & "</DLieu></TTin>" & vbCrLf
                If it.itemMftCompany <> "" Then renderData &= "<TTin type=""itemMtfCompany""><TTruong>Công ty sản xuất</TTruong><KDLieu>String</KDLieu><DLieu>" & xmlInner(it.itemMftCompany, False) & "</DLieu></TTin>" & vbCrLf
                ' The per-item VAT amount is not written for the HGDL and XKNB sample types.
                If it.vatAmount <> "" And Not Norvaria_SampleType = InvSampleType.HGDL And Not Norvaria_SampleType = InvSampleType.XKNB Then renderData &= "<TTin type=""itemVatAmount""><TTruong>Tiền thuế sản phẩm</TTruong><KDLieu>Number</KDLieu><DLieu>" & it.vatAmount & "</DLieu></TTin>" & vbCrLf
                '--HDDC dieu chinh data ve dang goc 
                If itemQrtyReplace <> "" Then renderData &= "<TTin type=""orgQtty""><TTruong>Số lượng ở hóa đơn gốc</TTruong><KDLieu>Number</KDLieu><DLieu>" & itemQrtyReplace & "</DLieu></TTin>" & vbCrLf
                If itemPriceReplace <> "" Then renderData &= "<TTin type=""orgPrice""><TTruong>Đơn giá ở hóa đơn gốc</TTruong><KDLieu>Number</KDLieu><DLieu>" & itemPriceReplace & "</DLieu></TTin>" & vbCrLf
                renderData &= "</TTKhac>" & vbCrLf
                renderData &= Space(4) & "</HHDVu>" & vbCrLf
            Next

            'dong giam gia da ap dung cho tung item code
            If Not haveDiscountByItemCode And Not String.IsNullOrEmpty(ckThuongMaiName) And gtriCKTMai > 0 Then
                renderData &= Space(4) & "<HHDVu>" & vbCrLf
                renderData &= createXMLNode("TChat", 3, True, 8, False)
                renderData &= createXMLNode("THHDVu", xmlInner(ckThuongMaiName, False), True, 8, True)
                renderData &= createXMLNode("ThTien", gtriCKTMai, True, 8, False)
                If Norvaria_SampleName = "1" And SuatVatRieng <> "phatht" Then
                    renderData &= createXMLNode("TSuat", SuatVatRieng, True, 8, False)
                End If
                renderData &= Space(4) & "</HHDVu>" & vbCrLf
            End If

            'dong giam gia theo 15/2022
            If IsDiscoutVAT152022 Then
                renderData &= Space(4) & "<HHDVu>" & vbCrLf
                renderData &= createXMLNode("TChat", 4, True, 8, False)
                renderData &= createXMLNode("THHDVu", xmlInner("Đã giảm " & retNumeric(DscnAmntVAT152022) & " tương ứng 20% mức tỷ lệ % để tính thuế giá trị gia tăng  theo Nghị quyết số 43/2022/QH15", False), True, 8, True)
                renderData &= createXMLNode("ThTien", DscnAmntVAT152022, True, 8, False)
                renderData &= "<TTKhac>" & vbCrLf
                renderData &= "<TTin type=""isDiscoutVAT152022""><TTruong>Giảm 20% theo Nghị quyết số 43/2022/QH15</TTruong><KDLieu>Number</KDLieu><DLieu>1</DLieu></TTin>" & vbCrLf
                renderData &= "</TTKhac>" & vbCrLf
                renderData &= Space(4) & "</HHDVu>" & vbCrLf
            End If

            'dong phi phuc vu
            If retNumeric(Norvaria_ServiceChargeAmnt) > 0 And Not isMultiTax Then
                stt += 1
                renderData &= Space(4) & "<HHDVu>" & vbCrLf
                renderData &= createXMLNode("STT", stt, True, 8, False)
                renderData &= createXMLNode("TChat", 1, True, 8, False)
                renderData &= createXMLNode("THHDVu", xmlInner("Phí phục vụ", False), True, 8, True)
                renderData &= createXMLNode("DGia", Norvaria_ServiceChargeAmnt, True, 8, False)
                renderData &= createXMLNode("SLuong", 1, True, 8, False)
                renderData &= createXMLNode("ThTien", Norvaria_ServiceChargeAmnt, True, 8, False)
                If SuatVatRieng <> "phatht" Then renderData &= createXMLNode("TSuat", SuatVatRieng, True, 8, False)
                renderData &= "<TTKhac>" & vbCrLf
                renderData &= "<TTin type=""isServiceCharge""><TTruong>Là phí phục vụ</TTruong><KDLieu>Number</KDLieu><DLieu>1</DLieu></TTin>" & vbCrLf
                renderData &= "</TTKhac>" & vbCrLf
                renderData &= Space(4) & "</HHDVu>" & vbCrLf
            End If
        End If

        Return renderData
    End Function


End Class
