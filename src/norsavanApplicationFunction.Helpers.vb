' Helpers for an invoicing module. They split a line's amount into pre-VAT and VAT parts and do
' arithmetic and string handling that tolerates null or DBNull values. Other helpers detect
' changed values, copy files, build a random permutation, compute label ranges for a page,
' validate input against a pattern, and spell a whole amount out in Vietnamese words. They also
' release COM objects, print a file through a bundled batch-print program, and read certificate
' serials for a tax code. Most routines stand alone. SpeakVND depends on getNum and setNum,
' makeArray depends on alreadyExists, and GetTT78RegisToken must resolve a company database
' connection before it can query serials.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Text.Encoding
Imports System.Security.Cryptography

Partial Module norsavanApplicationFunction
    '08/07/2015: BEGIN
    Public Sub sysCalc_SplitVATofItem(ByVal pdbl_ItemQtty As Double, _
                                        ByRef pdbl_ItemPrice As Double, _
                                        ByRef pdbl_ItemVATrate As Double, _
                                        ByRef pdbl_ItemPrice_befVAT As Double, _
                                        ByRef pdbl_ItemAmnt As Double, _
                                        ByRef pdbl_ItemAmnt_befVAT As Double, _
                                        ByRef pdbl_VAT_Amnt As Double, _
                                        Optional ByVal IsPrice_withoutVAT As Boolean = True, _
                                        Optional ByVal HasVAT_AMNT As Boolean = False)
        'bat loi tinh toan 06/01/2014
        Try

            ' Every ByRef figure is passed through retNumeric first, so the caller also gets these
            ' normalized values back even when a later step fails.
            pdbl_ItemQtty = retNumeric(pdbl_ItemQtty)
            pdbl_ItemPrice = retNumeric(pdbl_ItemPrice)
            pdbl_ItemVATrate = retNumeric(pdbl_ItemVATrate)
            pdbl_ItemPrice_befVAT = retNumeric(pdbl_ItemPrice_befVAT)
            pdbl_ItemAmnt = retNumeric(pdbl_ItemAmnt)
            pdbl_ItemAmnt_befVAT = retNumeric(pdbl_ItemAmnt_befVAT)
            pdbl_VAT_Amnt = retNumeric(pdbl_VAT_Amnt)

            ' A zero quantity zeroes the three amounts and leaves the prices and rate untouched,
            ' so the divisions by quantity below are never reached with zero.
            If pdbl_ItemQtty <> 0 Then
                ' Either the pre-VAT unit price is the source and the gross price is derived, or
                ' the gross unit price is the source and the pre-VAT price is derived. When
                ' HasVAT_AMNT is set, the VAT amount the caller passed in is kept instead of being
                ' computed.
                If IsPrice_withoutVAT Then
                    If HasVAT_AMNT Then
                        '14/04/2014: lay so lieu thue ra: khong tinh toan
                    Else
                        ' Example: qty 3, pre-VAT price 100, rate 10 gives VAT round(300 × 0.1, 2)
                        ' = 30, pre-VAT amount 300, gross amount 330 and gross price 110.
                        pdbl_VAT_Amnt = Math.Round((pdbl_ItemQtty * pdbl_ItemPrice_befVAT) * (pdbl_ItemVATrate / 100), 2)
                    End If

                    pdbl_ItemAmnt_befVAT = Math.Round(pdbl_ItemQtty * pdbl_ItemPrice_befVAT, 2)
                    pdbl_ItemAmnt = Math.Round(pdbl_ItemAmnt_befVAT + pdbl_VAT_Amnt, 2)
                    ' The gross unit price comes from the rounded gross amount, so price × qty can
                    ' differ from the amount by rounding.
                    pdbl_ItemPrice = Math.Round(pdbl_ItemAmnt / pdbl_ItemQtty, 2)
                Else
                    ' Example: gross price 110, qty 3 gives amount 330, pre-VAT 330 / 1.1 = 300,
                    ' VAT 30 and pre-VAT price 100.
                    pdbl_ItemAmnt = Math.Round(pdbl_ItemPrice * pdbl_ItemQtty, 2)

                    ' With a supplied VAT amount, the pre-VAT amount is simply gross minus that
                    ' VAT.
                    If HasVAT_AMNT Then
                        '14/04/2014: lay so lieu thue ra: khong tinh toan
                        pdbl_ItemAmnt_befVAT = Math.Round(pdbl_ItemAmnt - pdbl_VAT_Amnt, 2)
                    Else
                        pdbl_ItemAmnt_befVAT = Math.Round(pdbl_ItemAmnt / (1 + (pdbl_ItemVATrate / 100)), 2)
                        ' VAT is taken as the difference rather than rate × base, so the two parts
                        ' add back to the rounded gross amount.
                        pdbl_VAT_Amnt = Math.Round(pdbl_ItemAmnt - pdbl_ItemAmnt_befVAT, 2)
                    End If

                    pdbl_ItemPrice_befVAT = Math.Round(pdbl_ItemAmnt_befVAT / pdbl_ItemQtty, 2)
                End If
            Else
                pdbl_ItemAmnt = 0
                pdbl_ItemAmnt_befVAT = 0
                pdbl_VAT_Amnt = 0
            End If
        Catch ex As Exception
            ' On any exception the user sees a critical message box, and the outputs keep whatever
            ' was assigned before the failure.
            MsgBox("Việc tính toán giá trị tiền thuế bị lổi. Vui lòng kiểm tra lại dữ liệu nhập", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "NORSAVAN warning")
        End Try
    End Sub

    '18/12/2012:BEGIN
    Public Function sysCalc_SubOf2Value(ByVal pobjSoBiTru_01 As Object, _
                                        ByVal pobjSoTru_02 As Object) As Double
        ' Nothing and DBNull both become 0 so database cells can be subtracted directly; the
        ' late-bound result is converted to Double on return.
        If pobjSoBiTru_01 Is Nothing Then pobjSoBiTru_01 = 0
        If IsDBNull(pobjSoBiTru_01) Then pobjSoBiTru_01 = 0

        If pobjSoTru_02 Is Nothing Then pobjSoTru_02 = 0
        If IsDBNull(pobjSoTru_02) Then pobjSoTru_02 = 0

        Return pobjSoBiTru_01 - pobjSoTru_02
    End Function

    Public Function sysChck_ItemQttyDeviations(ByVal pdbldeviation_Top As Double, _
                                                ByVal pdbldeviation_Bottom As Double) As Boolean
        Dim blnHasSuspectValue As Boolean = True
        ' Returns False only when the two deviations sum to zero; for example 2 and -2 also give
        ' False.
        If pdbldeviation_Top + pdbldeviation_Bottom = 0 Then
            blnHasSuspectValue = False
        End If
        Return blnHasSuspectValue
    End Function

    Public Function sysCalc_AddOf2Value(ByVal pobjSoHang_01 As Object, _
                                        ByVal pobjSoHang_02 As Object) As Double
        If pobjSoHang_01 Is Nothing Then pobjSoHang_01 = 0
        If IsDBNull(pobjSoHang_01) Then pobjSoHang_01 = 0

        If pobjSoHang_02 Is Nothing Then pobjSoHang_02 = 0
        If IsDBNull(pobjSoHang_02) Then pobjSoHang_02 = 0

        Return pobjSoHang_01 + pobjSoHang_02
    End Function

    ''' <summary>
    ''' Returns the trimmed piece at zero-based index pintSubsNumber after splitting, or an empty
    ''' string when there are not that many pieces. Example: "a; b; c" with ";" and 1 gives "b".
    ''' </summary>
    Public Function sysSubs(ByVal pstrSource As Object, ByVal pstrSplitChar As String, ByVal pintSubsNumber As Integer) As Object
        Dim pstrString As Object = ""
        Dim parrSubsString() As Object
        Dim pblnHasValue As Boolean = True

        ' A Nothing source becomes "", which splits into one empty piece, so only index 0 can hit
        ' and it yields "".
        If pstrSource Is Nothing Then pstrSource = ""
        parrSubsString = pstrSource.ToString().Split(pstrSplitChar)
        pblnHasValue = (parrSubsString.Length > pintSubsNumber)

        If pblnHasValue Then pstrString = parrSubsString(pintSubsNumber).Trim()
        Return pstrString
    End Function

    ''' <summary>
    ''' True only when exactly one row of the first table matches the DataTable filter expression.
    ''' No tables, no match or several matches all give False.
    ''' </summary>
    Private Function dbChkValue_ExistDataRow(ByVal pDtsSource As DataSet, ByVal pstrSQLFilterExpr As String) As Boolean
        Dim parrDtrResultList() As DataRow

        If pDtsSource.Tables.Count > 0 Then
            parrDtrResultList = pDtsSource.Tables(0).Select(pstrSQLFilterExpr)
            If parrDtrResultList.Length = 1 Then
                Return True
            End If
        End If

        Return False
    End Function

    Public Function retLeftString(ByVal pstrSrce As String, ByVal pintLen As Integer) As String
        Return Left(pstrSrce, pintLen)
    End Function

    Public Function retRightString(ByVal pstrSrce As String, ByVal pintLen As Integer) As String
        retRightString = Right(pstrSrce, pintLen)
    End Function

    Public Function retReplaceString(ByVal pstrSrce As Object, _
                                                  ByVal pstrCurr As String, _
                                                  ByVal pstrRplc As String) As String

        ' Null or DBNull input gives "". Otherwise every occurrence is replaced in one
        ' case-sensitive pass.
        If Not IsDBNull(pstrSrce) AndAlso pstrSrce IsNot Nothing Then
            pstrSrce = Replace(pstrSrce, pstrCurr, pstrRplc, 1, -1, CompareMethod.Binary)
        Else
            pstrSrce = ""
        End If

        ' Makes sure the caller never receives Nothing.
        If pstrSrce Is Nothing Then pstrSrce = ""
        Return pstrSrce
    End Function

    Public Function retReplaceAllString(ByVal pstrSrce As Object, _
                                                  ByVal pstrCurr As String, _
                                                  ByVal pstrRplc As String) As String

        If IsDBNull(pstrSrce) Then Return String.Empty
        If pstrSrce Is Nothing Then Return String.Empty
        ' An empty search text returns an empty string, not the source.
        If pstrCurr.Length = 0 Then Return String.Empty

        ' If the replacement contains the search text, repeating would never end, so only one pass
        ' is made.
        If InStr(pstrRplc, pstrCurr) > 0 Then
            pstrSrce = Replace(pstrSrce, pstrCurr, pstrRplc, 1, -1, CompareMethod.Binary)
        Else
            ' Otherwise replacement repeats until no occurrence remains, so matches formed by a
            ' replacement are removed too. Example: "a   b" with "  " → " " becomes "a  b" and
            ' then "a b".
            While InStr(pstrSrce, pstrCurr) > 0
                pstrSrce = Replace(pstrSrce, pstrCurr, pstrRplc, 1, -1, CompareMethod.Binary)
            End While
        End If

        Return pstrSrce
    End Function

    ' So sanh 2 gia tri va cho biet cai nao thay doi
    ' (gia tri truoc phai la khac null)
    Public Function chkValueByValue(ByVal pobjcDestination As Object, ByVal pobjcSource As Object) As Boolean
        Dim pblnHasValueChanged As Boolean = True

        Try
            ' Two numeric values are both turned into Decimal, so an Integer 1 and a Double 1.0
            ' share a type and compare equal.
            If IsNumeric(pobjcDestination) AndAlso IsNumeric(pobjcSource) Then
                pobjcDestination = CDec(pobjcDestination)
                pobjcSource = CDec(pobjcSource)
            End If

            ' A DBNull destination counts as changed unless the source is also DBNull; a Nothing
            ' source here also counts as changed.
            If IsDBNull(pobjcDestination) Then
                If IsDBNull(pobjcSource) Then
                    Return False
                Else
                    Return True
                End If
            End If

            If IsDBNull(pobjcSource) Or pobjcSource Is Nothing Then
                Return True
            End If

            ' Only values of the same type are compared by value; differing non-numeric types
            ' always count as changed.
            If pobjcDestination.GetType Is pobjcSource.GetType Then
                If pobjcDestination <> pobjcSource Then
                    Return True
                Else
                    Return False
                End If
            End If

            Return True
        Catch ex As Exception
        End Try

        ' Reached only through the Catch, for example when the destination is Nothing and GetType
        ' throws, so a failed comparison reports a change.
        Return pblnHasValueChanged
    End Function

    '22/06/2013: BEGIN
    Public Function FileExists(ByVal OrigFile As String) As Boolean
        Dim fso As Object
        ' Late-bound COM call, so it depends on the Scripting.FileSystemObject component being
        ' registered on the machine.
        fso = CreateObject("Scripting.FileSystemObject")
        FileExists = fso.fileexists(OrigFile)
    End Function

    Public Sub copyfile(ByVal sourceFile As String, ByVal targetFile As String)
        Try
            ' A missing source does nothing, an existing target is overwritten, and any exception
            ' is swallowed, so the caller gets no signal either way.
            If File.Exists(sourceFile) Then
                File.Copy(sourceFile, targetFile, True)
            End If
        Catch e As Exception
        End Try
    End Sub

    Public Sub makeArray(ByRef Array As Integer(), ByVal pintArrlen As Integer)
        ' ReDim takes an upper bound, so the array holds pintArrlen + 1 elements. Slots 0 to n−1
        ' get a random permutation of 1..n and the last slot stays 0; for n = 3 a result could be
        ' {2, 3, 1, 0}.
        ReDim Array(0)
        ReDim Array(pintArrlen)

        Dim tempItemX As Integer
        For Idx = 0 To pintArrlen - 1
            ' Rnd returns a value in [0, 1), so the pick is from 1 to pintArrlen.
            tempItemX = Int(Rnd() * pintArrlen) + 1
            ' The scan also covers unfilled slots, but they hold 0, which never matches a pick of
            ' 1 or more.
            If Not alreadyExists(tempItemX, Array) Then
                Array(Idx) = tempItemX
            Else
                ' Stepping the loop variable back makes the loop retry the same slot until an
                ' unused value is drawn.
                Idx = Idx - 1
            End If
        Next
    End Sub

    Public Function alreadyExists(ByVal pintItemValue As Integer, ByRef Array As Integer()) As Boolean
        Dim blnCheck As Boolean = False
        For Idx = 0 To Array.Length - 1
            If pintItemValue = Array(Idx) Then
                blnCheck = True
                Exit For
            End If
        Next
        Return blnCheck
    End Function
    '22/06/2014: END

    Public Sub setLableRange(ByVal pintTotlLable As Integer, ByVal pintLablePerPage As Integer, ByVal pintPageIndex As Integer, _
                        ByVal pintInitLableIndex As Integer, ByRef pintLableIndex_Frm As Integer, ByRef pintLableIndex_End As Integer)
        '11/12/2014: set PAGE LABEL RANGE

        If pintPageIndex >= 0 Then
            ' Indices are offset by pintInitLableIndex + 1. Example: 25 labels, 10 per page, start
            ' 0: page 1 gives 11..20 and page 2 gives 21..25, because the end is clamped to the
            ' total. A page starting past the total sets the start to offset + 1, and a negative
            ' page index leaves both outputs unchanged.
            pintLableIndex_Frm = (pintInitLableIndex + 1) + IIf(pintPageIndex * pintLablePerPage > pintTotlLable, 1, pintPageIndex * pintLablePerPage)
            pintLableIndex_End = (pintInitLableIndex + 1) + IIf(pintPageIndex * pintLablePerPage + pintLablePerPage - 1 >= pintTotlLable, pintTotlLable - 1, pintPageIndex * pintLablePerPage + pintLablePerPage - 1)
        End If
    End Sub


    Public Function chkPatternString(ByVal pstrInput As String, ByVal pstrFormat As String) As Boolean
        Dim blnCheck As Boolean = True
        If pstrFormat.Trim() <> "" Then
            ' The format is "regex@length"; the input length must equal the number after "@"
            ' before the regex is tried. A format without "@" throws on index 1.
            blnCheck = (pstrInput.Length = retNumeric(pstrFormat.Split("@")(1)))
            If Not blnCheck Then
                ' Exit Function returns the function's default value, False.
                Exit Function
            End If

            Dim oRegex As New Regex(pstrFormat.Split("@")(0))
            blnCheck = oRegex.IsMatch(pstrInput)
            If Not blnCheck Then
                Exit Function
            End If
        End If
        Return blnCheck
    End Function

    Public Function SpeakVND(ByVal Baonhieu As Int64, Optional ByVal LoaiTien As String = "đồng") As String
        'Ham doc tien Viet dung de bao nhieu tinh bang long lay 3 chu so noi 1 lan
        'chu hang nghin noi doc 3 chu so. neu hang nghin duoc co chu muon du xai xai nhu the nay,
        'chi can tao mang ten hang nghin co de duoc nhu the nay la Ok.
        'Dat ten = ("", "ngàn", "triệu", "tỉ", "ngàn", "triệu")...xai nhu the nay

        Dim signPrefix As String = ""
        ' A negative amount gets a sign prefix and is spelled from its absolute value.
        If Baonhieu < 0 Then
            signPrefix = "Âm "
            Baonhieu = Math.Abs(Baonhieu)
        End If
        Dim iSoTien As String = retNumericToString(Baonhieu)
        ' Seven scale entries cover every Int64 amount (up to 19 digits).
        Dim ArSoHang As String() = {"", "nghìn ", "triệu ", "tỷ ", "nghìn ", "triệu ", "tỷ "}
        Dim iTM As String
        Dim iSoDoc As String = ""
        Dim Tien As String
        Dim ViTri As Byte
        ' Each pass takes the last three or fewer digits, spells them with setNum, and appends the
        ' scale word chosen by the group's position. Example 1005000: "000" adds nothing, "005"
        ' gives "không trăm lẻ năm nghìn ", and "1" gives "một triệu ".
        Do Until iSoTien.Equals("")
            If iSoTien.Length <> 0 Then
                iTM = getNum(iSoTien)
                iSoTien = Left(iSoTien, iSoTien.Length - iTM.Length)
                Tien = setNum(iTM)
                iTM = Tien
                ' A group spelled as empty adds no words, and its scale word is dropped as well.
                If Not iTM.Equals("") Then
                    Tien += ArSoHang(ViTri)
                    iSoDoc = Tien + iSoDoc
                ElseIf ViTri = 3 AndAlso Not iSoTien.Equals("") Then
                    ' An all-zero billions group still carries "tỷ" when higher digits follow.
                    iSoDoc = ArSoHang(ViTri) + iSoDoc
                End If
                ' Position advances for every group, including empty ones, so later groups keep
                ' their correct scale.
                ViTri += 1
            End If
        Loop
        ' Only the first letter is upper-cased; the rest of the text is kept as built.
        Tien = UCase(Left(iSoDoc, 1))
        If Not iSoDoc.Trim() = "" Then
            Return signPrefix + Tien + Right(iSoDoc, Len(iSoDoc) - 1) + LoaiTien + "."
        Else
            ' An amount with no spelled groups, such as 0, gives the fixed zero wording.
            Return "Không " + LoaiTien + "."
        End If
    End Function

    Private Function getNum(ByVal sSoTien As String) As String
        ' Takes the rightmost three digits, or the whole string when it is shorter.
        If sSoTien.Length >= 3 Then
            getNum = Right(sSoTien, 3)
        Else
            getNum = Right(sSoTien, sSoTien.Length)
        End If
    End Function

    Public Function RoundUp(ByVal dblNumber As Double, ByVal dblDivisor As Double) As Integer
        ' Ceiling of the quotient; for example 25 items at 10 per page gives 3.
        Return CInt(Math.Ceiling(dblNumber / dblDivisor))
    End Function

    Private Function setNum(ByVal sSoTien As String) As String
        'Hàm chuyển đổi số tiền có 1 hoặc 2 hoặc 3 chữ số ra chữ
        Dim iChu As String = ""
        Dim isTensZero As Boolean
        Dim iDoiChuc As Boolean

        Dim iTM As String = sSoTien
        Dim DocSo() As String = {"không ", "một ", "hai ", "ba ", "bốn ", "năm ", "sáu ", "bảy ", "tám ", "chín "}
        If sSoTien.Length = 3 Then  'Xét hết hàng trăm
            ' The hundreds word is emitted unless all three digits are zero, so an inner group
            ' such as "005" still reads its zero hundreds.
            If Not (Left(sSoTien, 1) = 0 And Left(Right(sSoTien, 2), 1) = 0 And Right(sSoTien, 1) = 0) Then
                iChu = DocSo(Left(sSoTien, 1)) + "trăm "
            End If
            sSoTien = Right(sSoTien, 2)
        End If
        If sSoTien.Length = 2 Then 'Xét hết hàng chục
            ' A zero tens digit adds "lẻ " only when the units digit is nonzero, and marks the
            ' tens as zero for the units rules.
            If Left(sSoTien, 1) = 0 Then
                If Not Right(sSoTien, 1) = 0 Then
                    iChu += "lẻ "
                End If
                isTensZero = True
            Else
                ' A tens digit of 1 reads "mười " with no digit word; higher tens read the digit
                ' plus "mươi " and enable the "mốt" rule.
                If Left(sSoTien, 1) = 1 Then
                    iChu += "mười "
                Else
                    iChu += DocSo(Left(sSoTien, 1)) + "mươi "
                    iDoiChuc = True
                End If
            End If
            sSoTien = Right(sSoTien, 1)
        End If
        If Not Right(sSoTien, 1) = 0 Then  'Xét hàng đơn vị
            ' A units 5 after a nonzero tens reads "lăm " (15 → "mười lăm "); a lone digit 5 reads
            ' "năm ".
            If Left(sSoTien, 1) = 5 And isTensZero = False Then 'xet truong hop dac biet
                If iTM.Length = 1 Then
                    iChu += "năm "
                Else
                    iChu += "lăm "
                End If
            Else
                ' A units 1 reads "mốt " only after a tens digit of 2 or more (21 → "hai mươi mốt
                ' "); 11 and 01 read "một ".
                If Left(sSoTien, 1) = 1 And Not (iDoiChuc = False Or isTensZero = True) And Not iChu = "" Then
                    iChu += "mốt "
                Else
                    iChu += DocSo(Left(sSoTien, 1)) & ""
                End If
            End If
        Else
        End If
        Return iChu
    End Function

    Public Sub releaseObject(ByVal obj As Object)
        Try
            ' Non-COM objects make ReleaseComObject throw, which is caught; a full garbage
            ' collection runs on every call either way.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub

    Function UnicodeToAscii(ByVal unicodeString As String) As String
        Dim asciiEncoding As System.Text.Encoding = System.Text.Encoding.ASCII
        Dim unicodeEncoding As System.Text.Encoding = System.Text.Encoding.Unicode
        Dim unicodeBytes As Byte() = unicodeEncoding.GetBytes(unicodeString)
        ' Characters that ASCII cannot represent are replaced by the encoder's "?" fallback, so
        ' accented letters come out as "?".
        Dim asciiBytes As Byte() = System.Text.Encoding.Convert(unicodeEncoding, asciiEncoding, unicodeBytes)
        Dim chars(asciiEncoding.GetCharCount(asciiBytes, 0, asciiBytes.Length) - 1) As Char
        asciiEncoding.GetChars(asciiBytes, 0, asciiBytes.Length, chars, 0)
        Return New String(chars)
    End Function


    Public Function UseLvbPrint(ByVal sPrinterName As String, ByVal fileName As String, ByVal portrait As Boolean, ByVal sTray As String) As String
        Try
            ' Embedded quotes are removed because each value is wrapped in quotes in the argument
            ' string.
            sPrinterName = Replace(sPrinterName, """", "")
            fileName = Replace(fileName, """", "")
            sTray = Replace(sTray, """", "")
            Dim argument As String = ""
            If portrait Then
                argument = String.Format(" -P ""{0}"" -O Port -N A4 -F ""{1}"" -I ""{2}"" ", sPrinterName, fileName, sTray)
            Else
                argument = String.Format(" -P ""{0}"" -O Land -N A4 -F ""{1}"" -I ""{2}"" ", sPrinterName, fileName, sTray)
            End If
            Dim proc As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo
            proc.WindowStyle = ProcessWindowStyle.Hidden
            ' The 64- or 32-bit executable is chosen by the operating system and looked up in the
            ' running assembly's folder.
            If Environment.Is64BitOperatingSystem Then
                proc.FileName = System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & "\gsbatchprint64"
            Else
                proc.FileName = System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & "\gsbatchprint32"
            End If
            proc.Arguments = argument
            proc.UseShellExecute = False
            proc.RedirectStandardOutput = True
            proc.RedirectStandardError = True
            proc.CreateNoWindow = False
            Dim p As System.Diagnostics.Process = System.Diagnostics.Process.Start(proc)
            ' Waits at most three seconds and does not stop a process still running; Close only
            ' releases the handle.
            If Not p.HasExited Then
                p.WaitForExit(3000)
            End If
            p.Close()
            Return ""
        Catch ex As Exception
            ' Returns an empty string on success and the exception message on failure.
            Return ex.Message
        End Try
    End Function

    Public Enum SignType
        SIGN = 0
        CONVERT = 1
        CANCEL = 2
    End Enum

    Public Class PostDataStruct
        Public xmlContent As String = ""
        Public xmlContentByte As Byte()
        Public MLTDiep As String = ""
        Public OID As String = ""
        Public TNNT As String = ""
        Public MTDiepVAN As String = ""
        Public MTCGPhap As String = ""
        Public CTTCGPhap As String = ""
        Public ConfirmStep As String = ""
        Public DGiai As String = ""
        Public MSo As String = ""
        Public SVRSite As String = ""
    End Class

    Public Function GetTT78RegisToken(ByVal merchantID As String, ByVal taxCode As String) As List(Of String)
        Dim cSginToken As SignTokenEx = New SignTokenEx()
        ' When the SignTokenEx check fails, an empty list is returned without touching the
        ' database.
        If Not cSginToken.isCheckTK01 Then
            Return New List(Of String)
        End If
        Dim lstToken As List(Of String) = New List(Of String)
        Dim dbBaseName As String = ""
        Try
            Dim dr As DataRow
            ' Single quotes are doubled because the value is placed inside a SQL string literal.
            Dim dstParam As DataSet = ConnectSQL_SR.getDataDs("EXEC norsavanConfigure.dbo.norsavanGetCompanyInfo '" & merchantID.Replace("'", "''") & "'", strCn_NORVARIA, True)
            If dstParam IsNot Nothing AndAlso dstParam.Tables.Count <> 0 Then
                ' Uses the first row; an empty table throws and ends in the Catch below.
                dr = dstParam.Tables(0).Rows(0)
                dbBaseName = (DecryptNORSAVAN(retString(dr("BaseDbCn"))))
            Else
                WriteLogs(False, "GetTT78RegisToken", "TVAN CONFIG Not FOUND> '" & merchantID & "'", CreateLogFile(Util.LogType.ERROR), False)
                ' This path returns Nothing rather than an empty list, so callers must handle
                ' both.
                Return Nothing
            End If

            Dim dbHelp As DBHelpEx
            dbHelp = New DBHelpEx(dbBaseName, 36000, True)
            Dim dtst As DataTable = dbHelp.SelectQuery("Exec Get_UsingCKS '" & taxCode.Replace("'", "''") & "'", Nothing, CommandType.Text).Tables(0)
            Dim row As DataRow
            For Each row In dtst.Rows
                ' Each row's Seri value is added in the order the procedure returns the rows.
                lstToken.Add(row("Seri"))
            Next
            Return lstToken
        Catch ex As Exception
            WriteLogs(False, "GetTT78RegisToken", "Get_UsingCKS Exception> '" & ex.Message & "'", CreateLogFile(Util.LogType.ERROR), False)
        End Try
        ' After an exception, returns whatever serials were collected before the failure.
        Return lstToken
    End Function
End Module
