' Defines the data holders for invoice lines, fees, extra info and VAT breakdown rows, plus enums
' for sample, status and adjustment kinds, and builds XML text fragments from fee and
' tax-breakdown lists. Each builder first sorts the caller's list in place (fees by orderValue,
' tax rows by vatPercentage compared as text), then concatenates indented elements, mostly through
' createXMLNode, and returns the string for the caller to splice into a larger document. There are
' two output styles: "inv:"-prefixed elements, and LPhi/LTSuat elements carrying an Id attribute.
' The builders read instance state (adjTypeNumber, isDiscoutVAT406, isMultiTax and the Norvaria_
' totals), so that state must be set before they run. When adjTypeNumber is 3, positive amounts
' are written with a leading minus sign.
Imports System.Globalization
Imports System.Xml

Partial Public Class EInvoiceEx

    ''' <summary>
    ''' One invoice line. Amounts are kept as strings, and several numeric fields have a matching
    ''' _Text field alongside them.
    ''' </summary>
    Public Class InvItem
        Public itemSort As String = ""
        Public lineNumber As Integer
        Public lineOrder As Integer
        Public itemCode As String = ""
        Public itemName As String = ""
        Public unitName As String = ""
        Public itemPack As String = ""
        Public itemDate As String = ""
        Public itemOrigin As String = ""
        Public itemMftCompany As String = ""
        Public itemDscnAmnt As String = ""
        Public itemDscnAmnt_Text As String = ""
        Public itemDscnRate As String = ""
        Public unitPrice As String = ""
        Public unitPrice_Text As String = ""
        Public quantity As String = ""
        Public quantity_Text As String = ""
        Public currency As String = ""
        Public itemTotalAmountWithoutVat As String = ""
        Public itemTotalAmountWithoutVat_Text As String = ""
        Public vatPercentage As String = ""
        Public vatAmount As String = ""
        Public vatAmount_Text As String = ""
        Public vatNone As String = ""
        Public isAdjust As Boolean = False
        ''' <summary>
        ''' Defaults to an increasing line, while isAdjust defaults to False.
        ''' </summary>
        Public isIncreaseItem As Boolean = True
        ''' <summary>
        ''' Integer flags that default to 1, unlike the Boolean flags above.
        ''' </summary>
        Public isShowlineNumber As Integer = 1
        Public itemNote As String = ""
        Public isShowSaleQtty As Integer = 1
        Public itemViewType As String = "Product" 'Product/Note/Discount/Price
        Public ajdType As String = "none" 'none-Tang hoac Khong dieu chinh/dcTang-Dieu chinh tang/dcGiam-Dieu chinh Giam

    End Class
    ''' <summary>
    ''' One fee entry, read by both fee builders below. hasVAT is a string, and only the exact text
    ''' "True" enables the VAT details in CreateFeeXMLTag_Tax.
    ''' </summary>
    Public Class InvFee
        Public orderValue As Int32
        Public name As String = ""
        Public amnt As String = ""
        Public hasVAT As String = ""
        Public vatPercentage As String = ""
        Public vatAmount As String = ""
        Public isDiscount406 As Boolean = False
    End Class
    Public Class InvOtherInfor
        Public orderValue As Int32
        Public keyID As String = ""
        Public name As String = ""
        Public value As String = ""
    End Class
    ''' <summary>
    ''' One VAT breakdown row, read by the three tax builders. A vatPercentage of "*" or "-" marks
    ''' the no-rate category. A "/" in the amount fields is treated as zero, or as a row to skip.
    ''' vatTaxType values such as "VAT1-X", "VAT2-00" and "VAT-KHAC" override the element Id and
    ''' label.
    ''' </summary>
    Public Class InvTaxBreak
        Public vatPercentage As String = ""
        Public vatTaxableAmount As String = ""
        Public vatTaxableAmount_Text As String = ""
        Public vatTaxAmount As String = ""
        Public vatTaxAmount_Text As String = ""
        Public TotalAmount As String = ""
        Public TotalAmount_Text As String = ""
        Public vatTaxType As String = ""
    End Class
    Public Enum InvSampleType
        GTKT = 0
        GTTT = 1
        XKNB = 2
        HGDL = 3
        BLP = 4
        KHAC = 5
        MTT_GTGT = 6 'Máy tính tiền-GTTT
        MTT_BHANG = 7 'Máy tính tiền-Bán hàng
        MTT_VEXE = 8 'Máy tính tiền-Vé xe
    End Enum
    Public Enum InvStatus
        CANCELED = 0 'Bị hủy
        DELETED = 1 'Bản nháp
        CONVERTED = 2
        RAW = 3 'Hóa đơn mới
        ADJUSTED = 4 'Bị điều chỉnh
        CHANGED = 5 'Bị thay thế
        PREPARE = 6 'Đang xử lý xuất hóa đơn
        SAMPLE = 7 'Hóa đơn mẫu
    End Enum

    ''' <summary>
    ''' ADJUST_DSCN has value 3, the same number the builders compare adjTypeNumber against when
    ''' they negate amounts.
    ''' </summary>
    Public Enum AdjType
        NONE = 0
        ADJUSTED = 1
        CHANGED = 2
        ADJUST_DSCN = 3
    End Enum

#Region "Create XML"
    ''' <summary>
    ''' Returns "" for a null or empty list. Otherwise it writes each fee as a wrapper element at
    ''' indent 4 and its seven child nodes at indent 8.
    ''' </summary>
    Private Function CreateFeeXMLTag(ByVal feeDetail As List(Of InvFee)) As String
        If feeDetail Is Nothing OrElse feeDetail.Count = 0 Then Return ""
        Dim xml As String = ""
        ' Sorts the caller's list in place, so the caller sees the new order afterwards. Fees with
        ' equal orderValue have no guaranteed relative order.
        feeDetail.Sort(Function(x As InvFee, y As InvFee)
                           Return x.orderValue.CompareTo(y.orderValue)
                       End Function)
        Dim invF As New InvFee
        For ji = 0 To feeDetail.Count - 1
            invF = feeDetail(ji)
            ' The element name carries the order value, so orderValue 2 yields <inv:fees_2>. Two
            ' fees with the same orderValue produce two elements with the same name.
            Dim pNode As String = ("inv:fees_" & invF.orderValue).Replace(" ", "")
            xml &= Space(4) & "<" & pNode & ">" & vbNewLine
            xml &= createXMLNode("inv:orderValue", CStr(invF.orderValue), True, 8, False)
            xml &= createXMLNode("inv:name", invF.name, True, 8, False)
            xml &= createXMLNode("inv:amnt", invF.amnt, True, 8, False)
            xml &= createXMLNode("inv:hasVAT", invF.hasVAT, True, 8, False)
            xml &= createXMLNode("inv:vatPercentage", invF.vatPercentage, True, 8, False)
            xml &= createXMLNode("inv:vatAmount", invF.vatAmount, True, 8, False)
            ' The Boolean is written as 1 or 0 rather than True/False.
            xml &= createXMLNode("inv:isDiscount406", IIf(invF.isDiscount406 = True, 1, 0), True, 8, False)
            xml &= Space(4) & "</" & pNode & ">" & vbNewLine
        Next
        Return xml
    End Function
    ''' <summary>
    ''' Same sorting and empty-list behavior as CreateFeeXMLTag, but each fee is emitted as an LPhi
    ''' element with Id "fee" plus orderValue, for example Id="fee3".
    ''' </summary>
    Private Function CreateFeeXMLTag_Tax(ByVal feeDetail As List(Of InvFee)) As String
        If feeDetail Is Nothing OrElse feeDetail.Count = 0 Then Return ""
        Dim xml As String = ""
        feeDetail.Sort(Function(x As InvFee, y As InvFee)
                           Return x.orderValue.CompareTo(y.orderValue)
                       End Function)
        Dim invF As New InvFee
        Dim pID As String = ""
        Dim vatAmtNeg As Boolean = False
        For ji = 0 To feeDetail.Count - 1
            invF = feeDetail(ji)
            pID = "fee" + invF.orderValue.ToString()
            ' The amount is negated only in adjustment mode 3 and only when the fee amount is
            ' positive. For example, amnt "50000" becomes "-50000" in TPhi, and the same flag also
            ' prefixes vatAmount below.
            vatAmtNeg = (Me.adjTypeNumber = 3) And Funtion.retNumeric(invF.amnt) > 0
            xml &= Space(4) + "<LPhi Id=""" & pID & """>" & vbNewLine
            xml &= createXMLNode("TLPhi", invF.name, True, 8, False)
            xml &= createXMLNode("TPhi", IIf(vatAmtNeg, "-", "") & invF.amnt, True, 8, False)

            ' The TTKhac block is written only when hasVAT is exactly "True", so inside it the
            ' hasVAT DLieu value is always 1.
            If invF.hasVAT = "True" Then
                xml &= "<TTKhac>" + vbNewLine
                xml &= "<TTin type=""hasVAT""><TTruong>Có VAT</TTruong><KDLieu>Number</KDLieu><DLieu>" & IIf(invF.hasVAT = "True", 1, 0) & "</DLieu></TTin>" & vbNewLine
                xml &= "<TTin type=""vatRate""><TTruong>Thuế VAT</TTruong><KDLieu>Number</KDLieu><DLieu>" & invF.vatPercentage & "</DLieu></TTin>" & vbNewLine
                xml &= "<TTin type=""vatAmount""><TTruong>Tiền thuế</TTruong><KDLieu>Number</KDLieu><DLieu>" & IIf(vatAmtNeg, "-", "") & invF.vatAmount & "</DLieu></TTin>" & vbNewLine
                xml &= "</TTKhac>" + vbNewLine
            End If
            xml &= Space(4) & "</LPhi>" & vbNewLine
        Next
        Return xml
    End Function
    ''' <summary>
    ''' Unlike the fee builders, an empty or null list returns a bare newline instead of "". Each
    ''' row becomes an inv:invoiceTaxBreakdown element whose name ends in the rate, "None" or "X".
    ''' </summary>
    Private Function CreateTaxBreakXMLTag(ByVal taxList As List(Of InvTaxBreak)) As String
        If taxList Is Nothing OrElse taxList.Count = 0 Then Return vbNewLine
        Dim xml As String = vbNewLine
        If Not taxList Is Nothing Then
            ' The sort compares rate strings, not numbers, so "10" is placed before "5".
            taxList.Sort(Function(x As InvTaxBreak, y As InvTaxBreak)
                             Return x.vatPercentage.CompareTo(y.vatPercentage)
                         End Function)
            Dim i As Int32 = 0
            Dim taxB As New InvTaxBreak
            Dim pNode As String = ""

            For i = 0 To taxList.Count - 1
                taxB = taxList(i)
                Dim vPer As String = taxB.vatPercentage 'tam thoi de nguyen gia tri phan tram
                ' Example: vatPercentage "10" gives <inv:invoiceTaxBreakdown10>, "*" gives
                ' <inv:invoiceTaxBreakdownNone>, and a VAT1-X row gives
                ' <inv:invoiceTaxBreakdownX>.
                If taxB.vatPercentage = "*" Or taxB.vatPercentage = "-" Then
                    vPer = "None"
                ElseIf taxB.vatTaxType = "VAT1-X" Then
                    vPer = "X"
                End If
                pNode = "inv:invoiceTaxBreakdown" & vPer
                xml &= "<" & pNode & ">"

                ' A "*" rate is written as "-", so both no-rate markers appear the same inside the
                ' element.
                xml &= createXMLNode("inv:vatPercentage", IIf(taxB.vatPercentage = "*", "-", taxB.vatPercentage), True, 4, False)
                xml &= createXMLNode("inv:vatTaxableAmount", taxB.vatTaxableAmount, True, 4, False)
                xml &= createXMLNode("inv:vatTaxAmount", taxB.vatTaxAmount, True, 4, False)
                xml &= createXMLNode("inv:TotalAmount", taxB.TotalAmount, True, 4, False)
                xml &= "</" & pNode & ">" + vbNewLine
            Next
        End If
        xml &= vbNewLine
        Return xml
    End Function
    ''' <summary>
    ''' Builds LTSuat elements with an Id and a TSuat label per rate. It modifies the passed
    ''' InvTaxBreak objects directly: "/" amounts become "0", and in mode 3 positive amounts gain a
    ''' minus sign. Those changes remain on the caller's objects after the call.
    ''' </summary>
    Private Function CreateTaxBreakXMLTag_TT78(ByVal taxList As List(Of InvTaxBreak)) As String
        If taxList Is Nothing OrElse taxList.Count = 0 Then Return vbNewLine
        Dim xml As String = vbNewLine
        If Not taxList Is Nothing Then
            taxList.Sort(Function(x As InvTaxBreak, y As InvTaxBreak)
                             Return x.vatPercentage.CompareTo(y.vatPercentage)
                         End Function)
            Dim i As Int32 = 0
            Dim taxB As New InvTaxBreak
            Dim pNode As String = ""
            Dim codeN As New List(Of String)
            Dim rateLabel As String = ""

            For i = 0 To taxList.Count - 1
                taxB = taxList(i)
                ' Rows with no taxable amount ("0" or "/") are skipped entirely and add nothing to
                ' the output.
                If taxB.vatTaxableAmount = "0" Or taxB.vatTaxableAmount = "/" Then Continue For
                pNode = "vat" & IIf(taxB.vatPercentage = "*" Or taxB.vatPercentage = "-", "KCT", taxB.vatPercentage)
                rateLabel = IIf(taxB.vatPercentage = "*" Or taxB.vatPercentage = "-", "KCT", taxB.vatPercentage & "%")

                'Thay doi code cac loai thue GTGT bat dau tu 15/02/2023
                'Bo sung ma moi cho thue 0%
                If taxB.vatTaxType = "VAT2-00" Then
                    pNode = "vatKKKNT"
                    rateLabel = "KKKNT"
                End If

                'Bo sung ma moi cho thue 8%, 5.26%
                If taxB.vatTaxType = "VAT1-X" Then
                    pNode = "KHACABCD"
                    rateLabel = "KHAC:5.26%"
                End If

                'Bo sung ma tam thoi de phan biet cac loai thue GTGT khac thue suat 8% va 5.26%
                If taxB.vatTaxType = "VAT-KHAC" Then
                    pNode = "KHACABCD"
                    ' The rate is reformatted with an invariant culture, so vatPercentage "8"
                    ' gives the label "KHAC:8%" and "5.26" gives "KHAC:5.26%".
                    rateLabel = "KHAC:" + Funtion.retNumeric(taxB.vatPercentage).ToString("##.##", CultureInfo.InvariantCulture) & "%"
                End If

                codeN.Add(rateLabel)

                ' Assigning the number 0 stores the string "0" in the field.
                If taxB.vatTaxAmount = "/" Then taxB.vatTaxAmount = 0
                If taxB.TotalAmount = "/" Then taxB.TotalAmount = 0

                ' Negative sign is added only to positive values. The taxable amount is negated
                ' together with TotalAmount, so it depends on TotalAmount being positive, not on
                ' its own value.
                If Me.adjTypeNumber = 3 Then
                    If Funtion.retNumeric(taxB.vatTaxAmount) > 0 Then taxB.vatTaxAmount = "-" & taxB.vatTaxAmount
                    If Funtion.retNumeric(taxB.TotalAmount) > 0 Then
                        taxB.TotalAmount = "-" & taxB.TotalAmount
                        taxB.vatTaxableAmount = "-" & taxB.vatTaxableAmount
                    End If
                End If

                ' Applied after the label is stored in codeN, so only the written TSuat changes. A
                ' 10% row keeps Id "vat10" but shows "KHAC:7%".
                If isDiscoutVAT406 Then
                    If taxB.vatPercentage = "5" Then
                        rateLabel = "KHAC:3.5%"
                    ElseIf taxB.vatPercentage = "10" Then
                        rateLabel = "KHAC:7%"
                    End If
                End If


                xml &= "<LTSuat Id=""" & pNode & """>"
                xml &= createXMLNode("TSuat", rateLabel, True, 4, False)
                ' When isMultiTax is False, the function writes only the first row that passes the
                ' filter, fills TThue and ThTien from the document-level Norvaria_ totals rather
                ' than the row, and returns at once.
                If Not isMultiTax Then
                    ' A total VAT of "X" is written as 0. Otherwise the total is negated in mode 3
                    ' when it is positive.
                    xml &= createXMLNode("TThue", IIf(Norvaria_TotalVATAmount = "X", 0, IIf(Me.adjTypeNumber = 3 And Funtion.retNumeric(Norvaria_TotalVATAmount) > 0, "-", "") & Norvaria_TotalVATAmount), True, 4, False)
                    xml &= createXMLNode("ThTien", IIf(Me.adjTypeNumber = 3 And Funtion.retNumeric(Norvaria_totalAmountWithoutVAT) > 0, "-", "") & Norvaria_totalAmountWithoutVAT, True, 4, False)
                    xml &= "</LTSuat>" + vbNewLine
                    Return xml & vbNewLine
                Else
                    ' In multi-rate mode each row's own amounts are used, which may already carry
                    ' the mode-3 minus sign from above. A tax amount of "X" is written as 0.
                    xml &= createXMLNode("TThue", IIf(taxB.vatTaxAmount = "X", 0, taxB.vatTaxAmount), True, 4, False)
                    xml &= createXMLNode("ThTien", taxB.vatTaxableAmount, True, 4, False)
                    xml &= "</LTSuat>" + vbNewLine
                End If

            Next
        End If
        xml &= vbNewLine
        Return xml
    End Function
    ''' <summary>
    ''' A variant of the TT78 builder. No-rate rows get Id "vatNone" with label "KCT", and VAT1-X
    ''' rows use "KHAC" for both Id and label. It has no mode-3 negation and no single-rate
    ''' shortcut, so every row that passes the filter is written.
    ''' </summary>
    Private Function CreateTaxBreakXMLTag_Tax(ByVal taxList As List(Of InvTaxBreak)) As String
        If taxList Is Nothing OrElse taxList.Count = 0 Then Return vbNewLine
        Dim xml As String = vbNewLine
        If Not taxList Is Nothing Then
            taxList.Sort(Function(x As InvTaxBreak, y As InvTaxBreak)
                             Return x.vatPercentage.CompareTo(y.vatPercentage)
                         End Function)
            Dim i As Int32 = 0
            Dim taxB As New InvTaxBreak
            Dim pNode As String = ""
            Dim codeN As New List(Of String)
            Dim rateLabel As String = ""

            For i = 0 To taxList.Count - 1
                taxB = taxList(i)
                If taxB.vatTaxableAmount = "0" Or taxB.vatTaxableAmount = "/" Then Continue For
                pNode = "vat" & IIf(taxB.vatPercentage = "*" Or taxB.vatPercentage = "-", "None", taxB.vatPercentage)
                rateLabel = IIf(taxB.vatPercentage = "*" Or taxB.vatPercentage = "-", "KCT", taxB.vatPercentage & "%")
                If taxB.vatTaxType = "VAT1-X" Then
                    pNode = "KHAC"
                    rateLabel = "KHAC"
                End If
                codeN.Add(rateLabel)
                If taxB.vatTaxAmount = "/" Then taxB.vatTaxAmount = 0
                If taxB.TotalAmount = "/" Then taxB.TotalAmount = 0
                xml &= "<LTSuat Id=""" & pNode & """>"
                ' With the 406 discount on, 5% and 10% labels gain a suffix. For example, "10%"
                ' becomes "10% x 70%".
                xml &= createXMLNode("TSuat", rateLabel & IIf((taxB.vatPercentage = "5" Or taxB.vatPercentage = "10") And Me.isDiscoutVAT406, " x 70%", ""), True, 4, False)
                xml &= createXMLNode("TThue", taxB.vatTaxAmount, True, 4, False)
                xml &= createXMLNode("ThTien", taxB.vatTaxableAmount, True, 4, False)
                xml &= "</LTSuat>" + vbNewLine
            Next
        End If
        xml &= vbNewLine
        Return xml
    End Function


#End Region

End Class
