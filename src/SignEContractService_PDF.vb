Imports System.IO

''' <summary>
''' Handles only the first post_econtract*.log in DATA per call. The file is decrypted and checked
''' for at least 8 fields and type ECONTRACT, then its party and tax code fields are parsed. The
''' file is deleted, and the PdfSigner dialog opens modally when the shared OKpdf flag is False.
''' Every rejection path deletes the file and sets OKpdf to False.
''' </summary>
Public Class SignEContractService_PDF
    Public Sub SignEContractService()
        Dim actkey = ""
        Dim appDirectory As String = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
        Dim savePath = appDirectory & "\DATA"
        DirExistsFolder(savePath)
        Dim files As String() = Directory.GetFiles(savePath, "post_econtract*.log")
        If files.Length = 0 Then Exit Sub
        ' Only files(0) is processed. Any other queued files wait for later calls.
        Dim fFullname As String = files(0)

        Util.WriteLogs(True, "LoadDataFile START", fFullname, Util.CreateLogFile(Util.LogType.INFO), True)
        Dim dataEncrypted As String = ""
        Dim dataDecrypted As String = ""
        Dim arrLine As String()
        Try
            dataEncrypted = IO.File.ReadAllText(fFullname)
            'Xu ly data dac thu
            dataDecrypted = Util.DecryptNORSAVAN(dataEncrypted, actkey)
        Catch ex As Exception
            Util.WriteLogs(False, "LoadDataFile", ex.Message, Util.CreateLogFile(Util.LogType.ERROR), True)
            IO.File.Delete(fFullname)
            OKpdf = False
            Exit Sub
        End Try

        arrLine = dataDecrypted.Split(";")

        'OID
        Try
            ' Fewer than 8 ";"-separated fields rejects the job. Fields beyond that are passed on
            ' to PdfSigner unchanged.
            If arrLine.Length < 8 Then
                Util.WriteLogs(False, "LoadDataFile", "Missing partition data (only " & arrLine.Length & " / 8 fields", Util.CreateLogFile(Util.LogType.ERROR), True)
                IO.File.Delete(fFullname)
                OKpdf = False
                Exit Sub
            End If
            'Loại CMS: ECONTRACT ,SOIKY,IN,CHUKY,DELAY
            Dim typeCMS As String = arrLine(0)
            ' The type check ignores case, so "econtract" is accepted as well.
            If typeCMS.ToUpper <> "ECONTRACT" Then
                IO.File.Delete(fFullname)
                OKpdf = False
                Exit Sub
            End If

        Catch ex As Exception
            ' Any exception in this block, such as a failed Delete, is logged and ends the call
            ' without changing OKpdf.
            Util.WriteLogs(False, "File.Delete", "Lỗi xóa file: " & fFullname, Util.CreateLogFile(Util.LogType.ERROR), True)
            Exit Sub
        End Try

        Dim l_partyly As String = arrLine(1)
        Dim l_taxcodeInfo As String() = arrLine(2).Split(":")
        Dim l_role As String = arrLine(3)

        ' The first character of the party field is the current party, and a second character of
        ' "1" sets l_changeRole. For example, "B1" gives "B" and True, while "A" gives "A" and
        ' False. An empty field makes Substring throw, and nothing in this method catches that.
        Dim l_curPartyly As String = l_partyly.Substring(0, 1)
        Dim l_changeRole As Boolean = False
        If l_partyly.Length > 1 Then
            If l_partyly.Substring(1, 1) = "1" Then
                l_changeRole = True
            End If
        End If

        Dim l_uselocal As Boolean = True
        Dim l_taxcode As String
        ' The field is prefix:taxcode. For example, "DN:0101" gives taxcode "0101" with a local
        ' certificate, while "XX:0101" gives a non-local one. A value without a colon rejects the
        ' job.
        If l_taxcodeInfo.Length > 1 Then
            l_taxcode = l_taxcodeInfo(1)
            l_uselocal = IIf(l_taxcodeInfo(0) = "DN" Or l_taxcodeInfo(0) = "CN", True, False)
        Else
            Util.WriteLogs(False, "File.Delete", "objTaxcodeInfo invalid format: " & arrLine(2), Util.CreateLogFile(Util.LogType.ERROR), True)
            IO.File.Delete(fFullname)
            OKpdf = False
            Exit Sub
        End If


        Dim contractOID As String = arrLine(4)
        ' The job file is removed before the dialog opens, so it is not picked up again even if
        ' signing fails.
        IO.File.Delete(fFullname)

        ' The dialog receives the whole field array as dataPart and runs modally. Dispose runs
        ' once it closes.
        If OKpdf = False Then
            Dim pdfSigner As New PdfSigner
            pdfSigner.contractOID = contractOID
            pdfSigner.isLocalCert = l_uselocal
            pdfSigner.objTaxcode = l_taxcode
            pdfSigner.dataPart = arrLine
            pdfSigner.appDirectory = appDirectory
            pdfSigner.ShowDialog()

            pdfSigner.Dispose()

        Else
            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Opens the PDF with iText only to read its page count, then closes both the document and the
    ''' reader.
    ''' </summary>
    Private Function GetPDFTotalPage(pdfPath As String) As Integer
        Dim totalPage As Integer = 1
        Dim pdfReader As New iText.Kernel.Pdf.PdfReader(pdfPath)
        Dim pdfDoc As New iText.Kernel.Pdf.PdfDocument(pdfReader)
        totalPage = pdfDoc.GetNumberOfPages
        pdfDoc.Close()
        pdfReader.Close()

        Return totalPage
    End Function

End Class
