' Turns invoice amounts into Vietnamese words, with a separate English reading, and also builds
' escaped XML elements, an upper-case store name and the text of an invoice XML template.
' DocSoTien and DocSoTien_Ex split an amount into a truncated whole part and a rounded, scaled
' fraction, then pass each part to SpeakVND. SpeakVND strips three digits at a time from the right
' with getNum, spells each group with setNum and adds a scale word. DOI_SO_CHU_ENG fills the
' shared MangChuSo word table and then calls DOI_SO_CHU_NHOM_ENG for each padded three-digit
' group, so it must run before any group call. GetXmlDataTemplate picks a template file from the
' sample-type flags and returns its text, or Nothing when the file is absent.
Imports System.Security
Imports System.Xml

Partial Public Class EInvoiceEx

#Region "param"

    ''' <summary>
    ''' Loop state for DOI_SO_CHU_ENG: the group count, the position of the current group counted
    ''' from the right (1 is the units group), the digit index and the current three-character
    ''' slice.
    ''' </summary>
    Dim So_Nhom, Stt_Nhom, Stt_So, So_Phu As Object

#End Region

#Region "DocSoTien_Ex"
    ''' <summary>
    ''' Returns Object because no type is declared. Example: 12.5 with decimalNo 2 gives whole part
    ''' 12 and fraction 50, so both the unit and the subunit phrases are produced.
    ''' </summary>
    Public Function DocSoTien_Ex(ByVal value As Double, moneyCode As String, unitName As String, subUnitName As String, decimalNo As Short)
        Dim Doluong As Double = Math.Truncate(value)
        ' Math.Truncate rounds toward zero, so for -1.5 the whole part is -1 and the fraction is
        ' -50; both then read with the "Âm " prefix from SpeakVND.
        Dim Phanle As Double = (value - Doluong) * (10 ^ decimalNo)
        Dim Phanle_lamtron As Double = Math.Round(Phanle, 0)

        ' For đồng the fraction is dropped, not rounded: 1000.9 reads as one thousand.
        If moneyCode.ToUpper = "VND" Or moneyCode.ToUpper = "VNĐ" Then
            Return SpeakVND(Doluong, unitName)
        Else
            ' Only a subunit is read when the whole part is zero, so 0.25 with two decimals gives
            ' just the subunit phrase for 25.
            If Doluong = 0 And Phanle_lamtron > 0 Then
                Return SpeakVND(Phanle_lamtron, subUnitName)
            Else
                ' IIf is an ordinary function, so the subunit phrase is computed even when the
                ' fraction is zero. Each SpeakVND result ends in ".", so the joined text has a
                ' period after both units.
                Return SpeakVND(Doluong, unitName) & IIf(Phanle_lamtron = 0, "", " và " & SpeakVND(Phanle_lamtron, subUnitName).ToLower())
            End If
        End If
    End Function
#End Region

#Region "DocSoTien"
    ''' <summary>
    ''' Unit word, subunit word and decimal count come from moneyType. Any code other than USD or
    ''' YEN keeps "đồng" with zero decimals, so the scale factor is 10^0 = 1.
    ''' </summary>
    Public Function DocSoTien(ByVal sotien As Double, moneyType As String)

        Dim tiente As String = "đồng"
        Dim Bachphan As Integer = 0
        Dim dvphuNgoaite = ""
        Select Case moneyType.ToUpper
            Case "USD"
                tiente = " đô la Mỹ"
                Bachphan = 2
                dvphuNgoaite = " xu"
                ' For one fixed merchant tax number, the USD subunit word is "cent" instead of
                ' "xu".
                If MerchantInfo.Norvaria_TaxNumber = "3602227807" Then
                    dvphuNgoaite = " cent"
                End If
            Case "YEN"
                tiente = " yên"
                Bachphan = 2
                dvphuNgoaite = " sen"
        End Select

        Dim Doluong As Double = Math.Truncate(sotien)
        ' With two decimals, 3.07 gives whole part 3 and subunit 7.
        Dim Phanle As Double = (sotien - Doluong) * (10 ^ Bachphan)
        Dim Phanle_lamtron As Double = Math.Round(Phanle, 0)

        If moneyType.ToUpper = "VND" Or moneyType.ToUpper = "VNĐ" Then
            Return SpeakVND(Doluong, tiente)
        Else
            If Doluong = 0 And Phanle_lamtron > 0 Then
                Return SpeakVND(Phanle_lamtron, dvphuNgoaite)
            Else
                Return SpeakVND(Doluong, tiente) & IIf(Phanle_lamtron = 0, "", " và " & SpeakVND(Phanle_lamtron, dvphuNgoaite).ToLower())
            End If
        End If
    End Function
#End Region

#Region "DOI_SO_CHU_NHOM_ENG"
    ' Doi 1 nhom So thanh chu (ham nay duoc goi boi Ham DOI_SO_CHU)

    Public Function DOI_SO_CHU_NHOM_ENG(ByVal Nhom_So, Stt_Nhom, So_Nhom) As String
        ' Nhom_So is a three-digit string, Stt_Nhom is its position counted from the right and
        ' So_Nhom is the total number of groups. Digit words come from MangChuSo, which holds
        ' words with a leading space.
        Dim So_Dau, So_Giua, So_Cuoi As String
        Dim Cach_Doc_So As String
        Dim Ten_So_Dau, Ten_So_Giua, TenSoCuoi As String

        Cach_Doc_So = ""
        ' Tach thanh 3 chu so va bo khoang trang
        So_Dau = Microsoft.VisualBasic.Left(Nhom_So, 1)
        ' Substring(1, 1) needs at least two characters; DOI_SO_CHU_ENG always pads its slices to
        ' three.
        So_Giua = Nhom_So.Substring(1, 1)
        So_Cuoi = Microsoft.VisualBasic.Right(Nhom_So, 1)

        ' Doi cac chu so o hang tram, hang chuc
        Ten_So_Dau = MangChuSo(Val(So_Dau))
        Ten_So_Giua = MangChuSo(Val(So_Giua))

        ' Doi chu so o hang don vi
        TenSoCuoi = MangChuSo(Val(So_Cuoi))

        ' Kiem tra neu chu so dau co gia tri khac 0 thi doc ra so_hundred
        If So_Dau <> "0" Then
            Cach_Doc_So = Cach_Doc_So + Ten_So_Dau + " hundred"
        End If

        ' Kiem tra neu chu so giua co gia tri la 0
        Select Case Trim(Ten_So_Giua)
            Case "and"
                If Trim(TenSoCuoi) <> " zezo" Then
                    Cach_Doc_So = Cach_Doc_So + TenSoCuoi
                End If
            Case "zezo"
                If Trim(TenSoCuoi) <> "zezo" Then
                    Cach_Doc_So = Cach_Doc_So + TenSoCuoi
                End If
            Case "one"
                ' With a tens digit of 1, the values 10 to 15 and 18 have their own words, and 16,
                ' 17 and 19 add "teen" to the unit word (six → sixteen).
                Select Case Trim(TenSoCuoi)
                    Case "one"
                        Cach_Doc_So = Cach_Doc_So + " eleven"
                    Case "two"
                        Cach_Doc_So = Cach_Doc_So + " twelve"
                    Case "three"
                        Cach_Doc_So = Cach_Doc_So + " thirteen"
                    Case "four"
                        Cach_Doc_So = Cach_Doc_So + " fourteen"
                    Case "five"
                        Cach_Doc_So = Cach_Doc_So + " fifteen"
                    Case "zezo"
                        Cach_Doc_So = Cach_Doc_So + " ten"
                    Case "eight"
                        Cach_Doc_So = Cach_Doc_So + " eighteen"
                    Case Else
                        Cach_Doc_So = Cach_Doc_So & " " & Trim(TenSoCuoi) & "teen"
                End Select
            Case "two"
                ' Tens digits 2 to 9 add the tens word and then the unit word unless the unit is
                ' zero, so "245" gives " two hundred forty five".
                Cach_Doc_So = Cach_Doc_So + " twenty"
                If Trim(TenSoCuoi) <> "zezo" Then
                    Cach_Doc_So = Cach_Doc_So + TenSoCuoi
                End If
            Case "three"
                Cach_Doc_So = Cach_Doc_So + " thirty"
                If Trim(TenSoCuoi) <> "zezo" Then
                    Cach_Doc_So = Cach_Doc_So + TenSoCuoi
                End If
            Case "four"
                Cach_Doc_So = Cach_Doc_So + " forty"
                If Trim(TenSoCuoi) <> "zezo" Then
                    Cach_Doc_So = Cach_Doc_So + TenSoCuoi
                End If
            Case "five"
                Cach_Doc_So = Cach_Doc_So + " fifty"
                If Trim(TenSoCuoi) <> "zezo" Then
                    Cach_Doc_So = Cach_Doc_So + TenSoCuoi
                End If
            Case "six"
                Cach_Doc_So = Cach_Doc_So + " sixty"
                If Trim(TenSoCuoi) <> "zezo" Then
                    Cach_Doc_So = Cach_Doc_So + TenSoCuoi
                End If
            Case "seven"
                Cach_Doc_So = Cach_Doc_So + " seventy"
                If Trim(TenSoCuoi) <> "zezo" Then
                    Cach_Doc_So = Cach_Doc_So + TenSoCuoi
                End If
            Case "eight"
                Cach_Doc_So = Cach_Doc_So + " eighty"
                If Trim(TenSoCuoi) <> "zezo" Then
                    Cach_Doc_So = Cach_Doc_So + TenSoCuoi
                End If
            Case "nine"
                Cach_Doc_So = Cach_Doc_So + " ninety"
                If Trim(TenSoCuoi) <> "zezo" Then
                    Cach_Doc_So = Cach_Doc_So + TenSoCuoi
                End If
        End Select

        ' Khong doc so 0 o hang don vi neu chu so hang tran da doc xong
        ' Neu la nhom so thu nhat thi van doc ra
        If (So_Dau = "0") And (CDbl(So_Giua) = 0) And (CDbl(So_Cuoi) <> 0) And (Stt_Nhom > 1) Then
            ' A group such as "007" keeps only its unit word when it is not the lowest group.
            Cach_Doc_So = TenSoCuoi
        End If

        If (CDbl(So_Dau) = 0) And (CDbl(So_Giua) = 0) And (CDbl(So_Cuoi) <> 0) And (So_Nhom = 1) Then Cach_Doc_So = TenSoCuoi

        ' The scale word follows the position: 2 is thousand, 3 and 4 add the next two words, and
        ' 5 and 6 reuse the thousand and million words. Position 1 and any position above 6 get no
        ' scale word.
        Select Case Stt_Nhom
            Case 2
                Cach_Doc_So = Cach_Doc_So + " thousand"
            Case 3
                Cach_Doc_So = Cach_Doc_So + " milion"
            Case 4
                Cach_Doc_So = Cach_Doc_So + " bilion"
            Case 5
                Cach_Doc_So = Cach_Doc_So + " thousand"
            Case 6
                Cach_Doc_So = Cach_Doc_So + " milion"
        End Select

        ' An all-zero group returns an empty string and drops its scale word, so the caller adds
        ' no " and" after it.
        If (CDbl(So_Dau) = 0) And (CDbl(So_Giua) = 0) And (CDbl(So_Cuoi) = 0) Then Cach_Doc_So = ""

        DOI_SO_CHU_NHOM_ENG = Cach_Doc_So
    End Function
#End Region

#Region "DOI_SO_CHU_ENG"
    ''' <summary>
    ''' Reads the sign, then the integer part group by group, then any fraction after " dot". The
    ''' result is prefixed with "dong ", has its first word capitalised and ends with ps_sDVT.
    ''' </summary>
    Public Function DOI_SO_CHU_ENG(ByVal ps_nSo As Double, ByVal ps_sDVT As String, Optional ps_bSoBon As Boolean = False) As String

        Dim So As Double
        Dim pl, Cach_Doc_So As String
        So = ps_nSo
        tu_bon = " four"
        If ps_bSoBon = True Then tu_bon = "four"

        ' The table is rebuilt on every call because DOI_SO_CHU_NHOM_ENG reads it and does not
        ' fill it.
        MangChuSo(0) = " zezo"
        MangChuSo(1) = " one"
        MangChuSo(2) = " two"
        MangChuSo(3) = " three"
        MangChuSo(4) = " four"
        MangChuSo(5) = " five"
        MangChuSo(6) = " six"
        MangChuSo(7) = " seven"
        MangChuSo(8) = " eight"
        MangChuSo(9) = " nine"

        pl = ""
        Cach_Doc_So = ""
        '- Xu ly phan nguyen
        If So < 0 Then

            ' A negative number is read as its absolute value after " minus".
            So = -So
            Cach_Doc_So = Cach_Doc_So + " minus"
        End If
        ' pl is a String, so the fraction and the small added amount pass through implicit
        ' conversion and are stored back as text.
        pl = So - Int(So)
        pl = pl + 0.0000000000001
        So = Int(So)
        If So = 0 Then
            Cach_Doc_So = Cach_Doc_So + " zezo 0"
        Else
            ' Str puts a leading space before a positive number, which Trim removes.
            StrSo = Trim(Str(So))

            ' Pads to a multiple of three: "1234" becomes "001234", which is two groups.
            If Len(StrSo) Mod 3 = 1 Then
                StrSo = "00" + StrSo
            End If
            If Len(StrSo) Mod 3 = 2 Then
                StrSo = "0" + StrSo
            End If
            So_Nhom = Len(StrSo) / 3
            Stt_Nhom = So_Nhom
            Stt_So = 0
            Do While Stt_So <= Len(StrSo) - 2

                So_Phu = StrSo.Substring(Stt_So, 3)
                ' Converts the digit index into a group position: for length 6, index 0 gives
                ' round(7/3) = 2 and index 3 gives round(4/3) = 1.
                Stt_Nhom = Math.Round((Len(StrSo) - Stt_So + 1) / 3, 0)

                ' Every non-empty group is followed by " and", the last one included. For 1234 the
                ' text is " one thousand and two hundred thirty four and".
                If Len(DOI_SO_CHU_NHOM_ENG(So_Phu, Stt_Nhom, So_Nhom)) > 0 Then
                    Cach_Doc_So = Cach_Doc_So & DOI_SO_CHU_NHOM_ENG(So_Phu, Stt_Nhom, So_Nhom)
                    Cach_Doc_So = Cach_Doc_So + " and"
                Else
                    Cach_Doc_So = Cach_Doc_So + DOI_SO_CHU_NHOM_ENG(So_Phu, Stt_Nhom, So_Nhom)

                End If

                Stt_So = Stt_So + 3
            Loop

        End If
        ' Keeps the whole trimmed length, so this step only trims both ends.
        Cach_Doc_So = Microsoft.VisualBasic.Left(Trim(Cach_Doc_So), Len(Trim(Cach_Doc_So)))

        '- Xu ly phan XU
        If pl > 0 + soCongthem Then
            ' The fraction is read only when pl is greater than soCongthem.
            Cach_Doc_So = Cach_Doc_So + " dot"
            ' Takes the fraction digits after "0." from pl's text. The count is ps_nSo's text
            ' length minus the integer's length minus one for the point: 12.34 gives 5 - 2 - 1 = 2
            ' digits, "34".
            pl = pl.ToString.Substring(2, ps_nSo.ToString.Length() - So.ToString.Length() - 1)

            ' A fraction with a non-zero first digit is read as a grouped number ("34" becomes
            ' "034", then " thirty four"). A fraction that starts with zero is read one digit at a
            ' time ("05" gives " zezo five").
            If Microsoft.VisualBasic.Left(pl, 1) <> "0" Then

                Do While Microsoft.VisualBasic.Right(pl, 1) = "0"
                    pl = Microsoft.VisualBasic.Left(pl, Len(pl) - 1)
                Loop
                If Len(pl) Mod 3 = 1 Then
                    pl = "00" + pl
                End If
                If Len(pl) Mod 3 = 2 Then
                    pl = "0" + pl
                End If
                So_Nhom = Math.Round(Len(pl) / 3, 0)
                Stt_Nhom = So_Nhom

                Stt_So = 0
                Do While Stt_So <= Len(pl) - 2
                    So_Phu = pl.Substring(Stt_So, 3)
                    Stt_Nhom = Math.Round((Len(pl) - Stt_So + 1) / 3, 0)
                    Cach_Doc_So = Cach_Doc_So & DOI_SO_CHU_NHOM_ENG(So_Phu, Stt_Nhom, So_Nhom)
                    Stt_So = Stt_So + 3
                Loop

            Else

                Do While Microsoft.VisualBasic.Right(pl, 1) = "0"
                    pl = Microsoft.VisualBasic.Left(pl, Len(pl) - 1)
                Loop
                Dim i, Do_Dai As Integer
                Dim So_1_Chu_So As Integer
                Do_Dai = Len(pl) - 1
                For i = 0 To Do_Dai
                    ' The one-character string is converted implicitly to Integer before it
                    ' indexes MangChuSo.
                    So_1_Chu_So = pl.Substring(i, 1)
                    Cach_Doc_So = Cach_Doc_So + MangChuSo(Val(So_1_Chu_So))
                Next
            End If
        End If
        ' Puts "dong " in front and upper-cases the first character of the reading before
        ' appending the unit text.
        Cach_Doc_So = Microsoft.VisualBasic.Trim("dong " _
                                                        + Microsoft.VisualBasic.Left(Cach_Doc_So, 1).ToUpper _
                                                        + Cach_Doc_So.Substring(1) + ps_sDVT)
        DOI_SO_CHU_ENG = Cach_Doc_So
    End Function

    ''' <summary>
    ''' Callers that pass a Double have it converted to Long implicitly. For a negative amount, the
    ''' prefix "Âm " is added and the absolute value is read; Long.MinValue makes Math.Abs throw
    ''' OverflowException.
    ''' </summary>
    Public Function SpeakVND(ByVal Baonhieu As Long, Optional LoaiTien As String = "đồng") As String
        Dim giatien As String = ""

        If Baonhieu < 0 Then
            giatien = "Âm "
            Baonhieu = Math.Abs(Baonhieu)
        End If

        Dim str As String = Funtion.retNumericToString(Baonhieu)
        ' i counts the groups from the right and indexes cum_So, starting at 0 with no unit word.
        Dim i As Byte
        Dim str_So_Ba_Chu_So As String
        Dim str_Hang As String
        Dim cachDoc As String = ""
        ' Seven unit words cover every Long amount (up to 19 digits); indexes 4, 5 and 6 reuse
        ' "nghìn", "triệu" and "tỷ".
        Dim cum_So(6) As String

        cum_So(0) = ""
        cum_So(1) = "nghìn "
        cum_So(2) = "triệu "
        cum_So(3) = "tỷ "
        cum_So(4) = "nghìn "
        cum_So(5) = "triệu "
        cum_So(6) = "tỷ "

        ' Example "1234567": the groups "567", "234" and "1" give "một triệu hai trăm ba mươi bốn
        ' nghìn năm trăm sáu mươi bảy ", and each new group is prepended.
        While Not str.Equals("")
            If str.Length = 0 Then
            Else
                str_So_Ba_Chu_So = getNum(str)  'tach ra cum 3 chu so
                str = Microsoft.VisualBasic.Left(str, str.Length - str_So_Ba_Chu_So.Length)  'xoa ba chu so vua lay tu str
                str_Hang = setNum(str_So_Ba_Chu_So)
                str_So_Ba_Chu_So = str_Hang  'Set str_Hang suput tu dong!
                ' setNum returns "" for an all-zero group, so its unit word is skipped: "1000000"
                ' reads just "một triệu ".
                If Not str_So_Ba_Chu_So.Equals("") Then  'neu <> 0 thi them don vi vao cuoi
                    str_Hang = str_Hang & cum_So(i)
                    cachDoc = str_Hang & cachDoc
                ElseIf i = 3 AndAlso Not str.Equals("") Then
                    ' An all-zero billions group still carries "tỷ" when higher digits follow.
                    cachDoc = cum_So(i) & cachDoc
                End If
                'Tang don vi
                i += 1

            End If
        End While
        str_Hang = Microsoft.VisualBasic.UCase(Microsoft.VisualBasic.Left(cachDoc, 1))  'Doi ky tu dau thanh chu hoa
        ' When every group is zero, the result is "Không " followed by the currency word and a
        ' period.
        If cachDoc.Trim() <> "" Then
            SpeakVND = giatien & str_Hang & Microsoft.VisualBasic.Right(cachDoc, Len(cachDoc) - 1) & LoaiTien & "."

        Else
            SpeakVND = "Không " & LoaiTien & "."
        End If
    End Function

    ''' <summary>
    ''' Returns the last three characters, or the whole string when it is shorter. An empty string
    ''' gives "".
    ''' </summary>
    Private Function getNum(ByVal sSoTien As String) As String
        Dim str_Temp As String
        If sSoTien.Length >= 3 Then
            str_Temp = Microsoft.VisualBasic.Right(sSoTien, 3) 'Lay ba chu so ben phai
        Else
            str_Temp = Microsoft.VisualBasic.Right(sSoTien, sSoTien.Length)
        End If

        getNum = str_Temp
    End Function

    ''' <summary>
    ''' Spells a group of one to three digits. "005" gives "không trăm lẻ năm ", "15" gives "mười
    ''' lăm ", "21" gives "hai mươi mốt " and "11" gives "mười một ".
    ''' </summary>
    Private Function setNum(ByVal sSoTien As String) _
    As String
        Dim str_Num_3 As String = ""  'Bien kiem tra so hang o day Single/Tram/chuc
        Dim bIs_Hang_Tram As Boolean  'Kiem tra so do! Co phai khong?
        Dim bIs_Hang_Chuc As Boolean  'Kiem tra xem 1 so thuoc hang chuc hay khong
        Dim str_TextBackup As String = sSoTien
        Dim arrDonVi(9) As String

        arrDonVi(0) = "không "
        arrDonVi(1) = "một "
        arrDonVi(2) = "hai "
        arrDonVi(3) = "ba "
        arrDonVi(4) = "bốn "
        arrDonVi(5) = "năm "
        arrDonVi(6) = "sáu "
        arrDonVi(7) = "bảy "
        arrDonVi(8) = "tám "
        arrDonVi(9) = "chín "


        If sSoTien.Length = 3 Then
            If CDbl(Microsoft.VisualBasic.Left(sSoTien, 1)) = 0 And CDbl(Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(sSoTien, 2), 1)) = 0 And CDbl(Microsoft.VisualBasic.Right(sSoTien, 1)) = 0 Then
            Else
                ' Any non-zero three-digit group writes its hundreds word, even a zero hundreds
                ' digit: "045" gives "không trăm bốn mươi lăm ".
                str_Num_3 += arrDonVi(CDbl(Microsoft.VisualBasic.Left(sSoTien, 1))) & "trăm "
            End If
            sSoTien = Microsoft.VisualBasic.Right(sSoTien, 2)

        End If

        If sSoTien.Length = 2 Then
            If CDbl(Microsoft.VisualBasic.Left(sSoTien, 1)) = 0 Then
                If CDbl(Microsoft.VisualBasic.Right(sSoTien, 1)) = 0 Then  'neu la so le thi` phai'lẻ'
                Else
                    str_Num_3 += "lẻ "
                End If
                bIs_Hang_Tram = True
            Else
                If CDbl(Microsoft.VisualBasic.Left(sSoTien, 1)) = 1 Then  '10 - 19 dac biet
                    str_Num_3 += "mười "
                Else
                    str_Num_3 += arrDonVi(CDbl(Microsoft.VisualBasic.Left(sSoTien, 1))) & "mươi "
                    bIs_Hang_Chuc = True
                End If

            End If
            sSoTien = Microsoft.VisualBasic.Right(sSoTien, 1)
        End If

        If CDbl(Microsoft.VisualBasic.Right(sSoTien, 1)) <> 0 Then
            If CDbl(Microsoft.VisualBasic.Left(sSoTien, 1)) = 5 And Not bIs_Hang_Tram Then
                ' A lone digit 5 reads "năm". A 5 after a non-zero tens digit reads "lăm", while
                ' after "lẻ" it stays "năm".
                If str_TextBackup.Length = 1 Then  'co dau k
                    str_Num_3 += "năm "
                Else
                    str_Num_3 += "lăm "
                End If
            Else
                ' "mốt" is used only for a unit 1 after a tens digit of 2 to 9; after "mười" or
                ' "lẻ" it stays "một".
                If CDbl(Microsoft.VisualBasic.Left(sSoTien, 1)) = 1 And Not (Not bIs_Hang_Chuc Or bIs_Hang_Tram) And str_Num_3 <> "" Then
                    str_Num_3 += "mốt "
                Else
                    str_Num_3 += arrDonVi(CDbl(Microsoft.VisualBasic.Left(sSoTien, 1)))
                End If
            End If

        Else

        End If
        setNum = str_Num_3
    End Function
#End Region

#Region "Creates a node"

    ''' <summary>
    ''' Null or empty input gives an empty string. Other input is trimmed, then the XML special
    ''' characters are escaped.
    ''' </summary>
    Private Function xmlInner(input As String, Optional alwayAddCdata As Boolean = False) As String
        If String.IsNullOrEmpty(input) Then Return String.Empty

        Return SecurityElement.Escape(input.Trim())
    End Function
    Private Function createXMLNode(ByVal tagNode As String, ByVal value As String,
                                   Optional newLine As Boolean = True,
                                   Optional indent As Integer = 0,
                                   Optional alwayAddCData As Boolean = False)
        tagNode = tagNode.Trim()
        ' Example: ("Ten", "A&B", True, 2) gives two spaces, "<Ten>A&amp;B</Ten>" and a CRLF. With
        ' newLine False, a single space ends the element instead. The tag name itself is not
        ' escaped.
        Return IIf(indent > 0, Space(indent), "") & "<" & tagNode & ">" & xmlInner(value, alwayAddCData) & "</" & tagNode & ">" &
               IIf(newLine, vbCrLf, " ")
    End Function

#End Region

    Public Function CreateStoreName() As String
        ' Replaces slashes and backslashes with underscores, joins the sign and the code with "_",
        ' upper-cases the result and also keeps it in FileName: sign "AB/12" with code "x7" gives
        ' "AB_12_X7".
        FileName = (Norvaria_InvcSign.Replace("\", "_").Replace("/", "_").Trim() + "_" + Norvaria_InvcCode).Trim().ToUpper()
        Return FileName
    End Function

#Region "Read template from folder"
    ''' <summary>
    ''' Returns Nothing when the chosen file is absent, so callers must check before using the text.
    ''' </summary>
    Public Function GetXmlDataTemplate(folderTemplate As String) As String
        ' Sample types with no case below, BLP among them, keep the default tax78 template.
        If isTT78 Or Norvaria_SampleType = InvSampleType.BLP Then
            Dim xmlTemplateFile = "einvoice_template_tax78.xml"

            Select Case Norvaria_SampleType
                Case InvSampleType.GTTT
                    xmlTemplateFile = "einvoice_template_tax78_hdbh.xml"
                Case InvSampleType.XKNB
                    xmlTemplateFile = "einvoice_template_tax78_vcnb.xml"
                Case InvSampleType.HGDL
                    xmlTemplateFile = "einvoice_template_tax78_HGDL.xml"

                Case InvSampleType.MTT_GTGT
                    xmlTemplateFile = "einvoice_template_mtt.xml"
                Case InvSampleType.MTT_BHANG
                    xmlTemplateFile = "einvoice_template_mtt_hdbh.xml"
                Case InvSampleType.MTT_VEXE
                    xmlTemplateFile = "einvoice_template_mtt.xml"
            End Select
            Dim sampleFile As String = IO.Path.Combine(folderTemplate, xmlTemplateFile)
            If IO.File.Exists(sampleFile) = False Then
                Return Nothing
            End If
            Return IO.File.ReadAllText(sampleFile)
        Else
            If Not isNewTaxTemplate Then
                Dim sampleFile As String = IO.Path.Combine(folderTemplate, "einvoice_template.xml")
                If IO.File.Exists(sampleFile) = False Then
                    Return Nothing
                End If
                Return IO.File.ReadAllText(sampleFile)
            Else
                Dim xmlTemplateFile = "einvoice_template_tax.xml"
                ' If the sample name contains both markers, the later check decides the file.
                If Norvaria_SampleName.ToUpper().Contains("GTTT") Then
                    xmlTemplateFile = "einvoice_template_tax_hdbh.xml"
                End If
                If Norvaria_SampleName.ToUpper().Contains("03XKNB0") Then
                    xmlTemplateFile = "einvoice_template_tax78_vcnb.xml"
                End If
                Dim sampleFile As String = IO.Path.Combine(folderTemplate, xmlTemplateFile)
                If IO.File.Exists(sampleFile) = False Then
                    Return Nothing
                End If
                Return IO.File.ReadAllText(sampleFile)
            End If
        End If
    End Function
#End Region

End Class
