Imports System.Data.SqlClient
Imports System.Xml
Imports GarlaRen.Funtion
Imports Microsoft.Win32
Imports System.Reflection
Imports UrlCombineLib
Imports System.IO
Imports GarlaRen.Util
Imports System.Data.OleDb
Imports System.ServiceModel
Imports System.Net
Imports System.Web
Imports SelectPdf
Partial Module norsavanApplicationFunction
#Region "Khai bao bien"
    ''' <summary>
    ''' Relative request paths for the remote invoice service. All of them except the WSDL entry sit
    ''' under the invoices/ segment.
    ''' </summary>
    Public _actTVAN_postToKhai As String = "invoices/postToKhai"
    Public _actTVAN_WSDL As String = "WSDL"
    Public _actTVAN_postKBHoaDon_SaiSot As String = "invoices/postKBHoaDon_SaiSot"
    Public _actTVAN_postDLHoaDon_KhongMa As String = "invoices/postDLHoaDon_KhongMa"
    Public _actTVAN_postDLHoaDon_MTT As String = "invoices/postHD_MTT"
    Public _actTVAN_postDLTongHop_HDDT As String = "invoices/postDLTongHop_HDDT"
    Public _actTVAN_postYCCapMa_HDDT As String = "invoices/postYCCapMa_HDDT"
    Public _actTVAN_TracuuMTDiep As String = "invoices/TracuuMTDiep"
    Public _actTVAN_TracuuTDiepHoaDon As String = "invoices/TracuuTDiepHoaDon"
    Private vpspb As String = ""
    Private dbpb As String = ""
    Private usrdb As String = ""
    Private psdb As String = ""
    Public _frmXmlTDiep As String = "<?xml version=" & Chr(34) & "1.0" & Chr(34) & " encoding=" & Chr(34) & "UTF-8" & Chr(34) & "?>" & _
                                "<TDiep><TTChung><PBan>1</PBan><MNGui>1</MNGui><MNNhan>1</MNNhan><MLTDiep>1</MLTDiep><MTDiep>1</MTDiep><MTDTChieu>1</MTDTChieu><MST>1</MST><SLuong>1</SLuong></TTChung><DLieu>@TKhai</DLieu></TDiep>"


#End Region

#Region "Cac ham dung chung cho ung dung"


    ''' <summary>
    ''' Sends an SQL text to a remote endpoint and returns the data as a DataSet. exeType "GET"
    ''' reads through /wgetdb, and any other value writes through /wsetdb. Errors are reported
    ''' through the ByRef exMessage rather than thrown; any exception in the body sets exMessage and
    ''' returns Nothing.
    ''' </summary>
    Public Function wsdlDbAccess(ByVal URL As String, ByVal Sql As String, Optional ByRef exMessage As String = "", Optional ByVal exeType As String = "GET") As DataSet
        Try
            ' The encrypted query is placed directly in a URL. Each '/' and '+' in it is swapped
            ' for '_' and '@', because those characters carry meaning inside a query string.
            Sql = EncryptNORSAVAN(Sql, "").ToString.Replace("/", "_").Replace("+", "@")
            ' A second value is built from the local time, formatted to the second and encrypted
            ' the same way. It travels as the key parameter next to the query, so two calls in
            ' different seconds send different keys.
            Dim nowkey As String = EncryptNORSAVAN(Format(Now, "yyyy-MM-dd HH:mm:ss"), "").ToString.Replace("/", "_").Replace("+", "@")
            Dim result As DataSet
            Dim dtSet As New DataSet("WSDLGetDataSet")
            Dim resp As String = ""
            ' The test is case-sensitive, so "get" or "Get" takes the write branch.
            If exeType = "GET" Then
                ' WSDLjsonResponse returns "" on a transport failure. Deserializing an empty
                ' string gives Nothing, so the Else branch runs and replaces the transport message
                ' in exMessage with the generic query-error text.
                resp = norsavanApplicationFunction.WSDLjsonResponse(URL & "/wgetdb?query=" & Sql & "&key=" & nowkey, exMessage)
                result = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataSet)(resp)
                If result IsNot Nothing AndAlso result.Tables.Count > 0 Then
                    ' VB array bounds are inclusive, so this array has Tables.Count + 1 slots. The
                    ' loop fills only the first Tables.Count of them, in the same order as the
                    ' tables.
                    Dim tblName(result.Tables.Count) As String
                    Dim cnt As Integer = 0
                    For Each tbl As DataTable In result.Tables
                        tblName(cnt) = tbl.TableName
                        cnt += 1
                    Next
                    ' When the server answers with a quoted "nodata" marker, the first table keeps
                    ' its columns but loses its rows, so the caller gets an empty table instead of
                    ' a placeholder row.
                    If resp.Contains("""nodata""") Then result.Tables(0).Rows.Clear()
                    ' The result is copied into a fresh DataSet named WSDLGetDataSet through a
                    ' data reader. Each result set is loaded under the name stored at the same
                    ' position in tblName, so table names survive the copy.
                    dtSet.Load(result.CreateDataReader(), LoadOption.OverwriteChanges, tblName)
                    wsdlDbAccess = dtSet
                Else
                    exMessage = "Lỗi truy vấn dữ liệu !"
                    wsdlDbAccess = Nothing
                End If
            Else
                ' On the write path the response is not deserialized. Success is judged only by
                ' whether the text contains "OK".
                resp = norsavanApplicationFunction.WSDLjsonResponse(URL & "/wsetdb?query=" & Sql & "&key=" & nowkey, exMessage)
                ' A non-empty answer without "OK" becomes the error message. An empty answer
                ' leaves whatever message WSDLjsonResponse already put into exMessage.
                If Not resp.Contains("OK") And resp <> "" Then exMessage = resp
            End If
            ' On the write path the function value is never assigned, so this returns Nothing.
            ' Write callers have to look at exMessage to learn the outcome.
            Return wsdlDbAccess
        Catch ex As Exception
            exMessage = ex.Message
            wsdlDbAccess = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Performs a plain HTTP GET and reads the whole body as one string. exMsg is written only when
    ''' an exception occurs; it is not cleared on success.
    ''' </summary>
    Public Function WSDLjsonResponse(ByVal URL As String, Optional ByRef exMsg As String = "") As String
        Dim theResponse As String = ""
        Try
            Dim request As System.Net.HttpWebRequest = HttpWebRequest.Create(URL)
            request.Method = WebRequestMethods.Http.Get

            ' get the response from the remote web server
            Dim myResponse As System.Net.WebResponse = request.GetResponse

            ' set a stream reader based on the response
            Dim myStreamReader As New StreamReader(myResponse.GetResponseStream)

            ' read the response data into a string
            theResponse = myStreamReader.ReadToEnd()

            ' cleanup and close reader
            myStreamReader.Close()
        Catch ex As Exception
            ' An empty string is the failure signal that wsdlDbAccess relies on.
            theResponse = ""
            exMsg = ex.Message
        End Try
        Return theResponse
    End Function

    ''' <summary>
    ''' Returns True when invcCode matches the highest InvcCode stored for the sample. Both values
    ''' pass through retNumericOfString before the comparison, so the string code is compared
    ''' against the integer maximum rather than as text. A MAX query always yields exactly one row,
    ''' so the Else branch is reached only if the row set comes back empty some other way. For a
    ''' sample with no invoices, the row holds DBNull.
    ''' </summary>
    Public Function NORVARIA_IsLastInvoice(ByVal invcCode As String, ByVal sampleID As String) As Boolean
        Dim dt As DataTable = ConnectSQL_SR.getDataDs("Select Max(convert(int, Invccode)) MaxInvccode From norvaria_invoices with(nolock) where  sampleID= '" & Replace(sampleID, "'", "''") & "'", strCn_NORVARIA, True).Tables(0)
        If dt.Rows.Count > 0 Then
            Return retNumericOfString(invcCode, "", "") = retNumericOfString(dt.Rows(0)("MaxInvccode"), "", "")
        Else
            Return False
        End If
    End Function

    '//html show pdf
    Public Function NORVARIA_PdfFileOfInnerHtml(ByRef pdfFile As String, ByRef pdfBytes As Object, Optional ByVal InvoiceHtml As String = "", Optional isOpenFile As Boolean = False) As Boolean
        ' Renders an HTML string to an A4 portrait PDF. The bytes are returned through pdfBytes,
        ' and the PDF is written to pdfFile when a path is given. The Boolean result is True only
        ' after conversion and the optional write both succeed. Errors are logged rather than
        ' thrown.
        NORVARIA_PdfFileOfInnerHtml = False
        Dim converter As SelectPdf.HtmlToPdf = New SelectPdf.HtmlToPdf
        Dim pdfDoc As PdfDocument = Nothing
        ' GlobalProperties is process-wide, so this assignment applies to every SelectPdf
        ' converter in the process, including the ones built in the two methods below.
        GlobalProperties.LicenseKey = "YOUR_SELECTPDF_LICENSE_KEY"
        Try
            ' Any existing file is removed first, so a failed conversion does not leave an older
            ' PDF at the same path.
            If System.IO.File.Exists(pdfFile) Then System.IO.File.Delete(pdfFile)
            Dim strHtml As String = InvoiceHtml
            Dim PageSize As PdfPageSize = PdfPageSize.A4
            Dim PageOrientation As PdfPageOrientation = PdfPageOrientation.Portrait
            ' The HTML is laid out as if in a browser window 900 pixels wide and then scaled onto
            ' the page. Keep this value in step with the two methods below so all three produce
            ' the same layout.
            Dim WebPageWidth = 900
            converter.Options.PdfPageSize = PageSize
            converter.Options.PdfPageOrientation = PageOrientation
            converter.Options.WebPageWidth = WebPageWidth
            converter.Options.MarginTop = 20
            converter.Options.MarginLeft = 20
            converter.Options.MarginRight = 20
            converter.Options.MarginBottom = 20
            ' Only this method turns off the header and footer. The other two keep the converter
            ' defaults.
            converter.Options.DisplayHeader = False
            converter.Options.DisplayFooter = False

            pdfDoc = converter.ConvertHtmlString(strHtml)
            ' Save() with no arguments returns the document as a byte array. pdfBytes is declared
            ' as Object, so the Length read below is late-bound.
            pdfBytes = pdfDoc.Save()
            pdfDoc.Close()

            ' A blank path means the caller wants only the bytes.
            If pdfFile.Trim <> "" Then
                Dim sav As New System.IO.FileStream(pdfFile, IO.FileMode.Create, System.IO.FileAccess.Write)
                sav.Write(pdfBytes, 0, pdfBytes.Length)
                sav.Close()
            End If
            NORVARIA_PdfFileOfInnerHtml = True
            ' The result is set to True before this call, but an exception while starting the
            ' viewer goes to the Catch and turns the result back to False. This happens, for
            ' example, with isOpenFile True and an empty pdfFile, even though pdfBytes already
            ' holds the PDF.
            If isOpenFile Then System.Diagnostics.Process.Start(pdfFile)
        Catch ex As Exception
            NORVARIA_PdfFileOfInnerHtml = False
            WriteLogs(False, "NORVARIA_PdfFileOfInnerHtml | Gen PDF error", ex.Message, CreateLogFile(LogType.ERROR), True)
        End Try

        converter = Nothing
    End Function

    ''' <summary>
    ''' Uses the same page, width and margin settings but returns the open PdfDocument. The caller
    ''' has to close it. With no Try block, conversion errors reach the caller directly.
    ''' </summary>
    Public Function NORVARIA_PdfDocOfInnerHtml(ByRef pdfFile As String, ByRef pdfBytes As Object, Optional ByVal InvoiceHtml As String = "") As PdfDocument
        Dim converter As SelectPdf.HtmlToPdf = New SelectPdf.HtmlToPdf
        Dim pdfDoc As PdfDocument = Nothing
        Dim strHtml As String = InvoiceHtml
        Dim PageSize As PdfPageSize = PdfPageSize.A4
        Dim PageOrientation As PdfPageOrientation = PdfPageOrientation.Portrait
        Dim WebPageWidth = 900

        converter.Options.PdfPageSize = PageSize
        converter.Options.PdfPageOrientation = PageOrientation
        converter.Options.WebPageWidth = WebPageWidth
        converter.Options.MarginTop = 20
        converter.Options.MarginLeft = 20
        converter.Options.MarginRight = 20
        converter.Options.MarginBottom = 20

        pdfDoc = converter.ConvertHtmlString(strHtml)
        NORVARIA_PdfDocOfInnerHtml = pdfDoc
    End Function

    ''' <summary>
    ''' Converts an HTML file on disk by passing its path to ConvertUrl and saves the PDF beside it.
    ''' A missing file does nothing, and any error is swallowed. Replace changes every ".html" in
    ''' the path, not only the extension, so a folder named "a.html" would also be renamed in the
    ''' output path.
    ''' </summary>
    Public Sub NORVARIA_PdfFileOfHtmlFile(PathHtml As String)
        Try
            If System.IO.File.Exists(PathHtml) Then
                Dim converter As SelectPdf.HtmlToPdf = New SelectPdf.HtmlToPdf
                Dim pdfDoc As PdfDocument = Nothing
                Dim PageSize As PdfPageSize = PdfPageSize.A4
                Dim PageOrientation As PdfPageOrientation = PdfPageOrientation.Portrait
                Dim WebPageWidth = 900
                converter.Options.PdfPageSize = PageSize
                converter.Options.PdfPageOrientation = PageOrientation
                converter.Options.WebPageWidth = WebPageWidth
                converter.Options.MarginTop = 20
                converter.Options.MarginLeft = 20
                converter.Options.MarginRight = 20
                converter.Options.MarginBottom = 20
                pdfDoc = converter.ConvertUrl(PathHtml)
                pdfDoc.Save(PathHtml.Replace(".html", ".pdf"))
                pdfDoc.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uploads a local file over FTP into _UploadPath/Folder1/Folder2/Folder3. It first tries to
    ''' create each non-blank level, then stores the file under its bare name in the deepest level
    ''' reached. The result is True only when the byte copy finishes.
    ''' </summary>
    Function UploadFiletoServer_ByCheckFolder(ByVal _FileName As String, ByVal _UploadPath As String, ByVal _FTPUser As String, ByVal _FTPPass As String, ByVal Folder1 As String, ByVal Folder2 As String, ByVal Folder3 As String, Optional ByRef isSuccess As Boolean = True) As Boolean
        Try
            ' Each level is built on the full text of the levels above it, whether or not those
            ' levels are blank.
            Dim __strFolder1 As String = _UploadPath & "/" & Folder1, __strFolder2 As String = _UploadPath & "/" & Folder1 & "/" & Folder2, __strFolder3 As String = _UploadPath & "/" & Folder1 & "/" & Folder2 & "/" & Folder3
            Dim _tmpFolder As String = _UploadPath
            ' The remote file name is the part after the last backslash. For example,
            ' "C:\out\inv.xml" is stored as "inv.xml".
            Dim ulfFile() As String = _FileName.Split("\")
            Dim _tmpFTPFileName As String = ulfFile(ulfFile.Length - 1)
            Dim infoReader As System.IO.FileInfo = New System.IO.FileInfo(_FileName)

            ' MakeDirectory fails when the folder already exists, so its errors are ignored and an
            ' existing folder passes. _tmpFolder is updated before the request is sent, so the
            ' upload target moves down a level even if creation fails.
            If Folder1.Trim <> "" Then
                '//check folder1, neu chua ton tai -> tao
                Try
                    Dim createDir As System.Net.FtpWebRequest = DirectCast(FtpWebRequest.Create(New Uri(__strFolder1)), FtpWebRequest)
                    createDir.Credentials = New System.Net.NetworkCredential(_FTPUser, _FTPPass)
                    _tmpFolder = __strFolder1
                    createDir.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory
                    createDir.GetResponse()
                Catch ex As Exception
                End Try
            End If

            ' With Folder1 blank and Folder2 "b", this creates "_UploadPath//b", because
            ' __strFolder2 still includes the empty first level.
            If Folder2.Trim <> "" Then
                '//check folder2, neu chua ton tai -> tao
                Try
                    Dim createDir As System.Net.FtpWebRequest = DirectCast(FtpWebRequest.Create(New Uri(__strFolder2)), FtpWebRequest)
                    createDir.Credentials = New System.Net.NetworkCredential(_FTPUser, _FTPPass)
                    _tmpFolder = __strFolder2
                    createDir.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory
                    createDir.GetResponse()
                Catch ex As Exception
                End Try
            End If

            If Folder3.Trim <> "" Then
                '//check folder3, neu chua ton tai -> tao
                Try
                    Dim createDir As System.Net.FtpWebRequest = DirectCast(FtpWebRequest.Create(New Uri(__strFolder3)), FtpWebRequest)
                    createDir.Credentials = New System.Net.NetworkCredential(_FTPUser, _FTPPass)
                    _tmpFolder = __strFolder3
                    createDir.Method = System.Net.WebRequestMethods.Ftp.MakeDirectory
                    createDir.GetResponse()
                Catch ex As Exception
                End Try
            End If

            ' The file goes into the last level whose name was non-blank. When all three are
            ' blank, it goes straight into _UploadPath.
            Dim uploadRequest As System.Net.FtpWebRequest = DirectCast(FtpWebRequest.Create(New Uri(_tmpFolder & "/" & _tmpFTPFileName)), FtpWebRequest)
            uploadRequest.Credentials = New System.Net.NetworkCredential(_FTPUser, _FTPPass)
            uploadRequest.KeepAlive = False
            ' The request gives up after 20000 milliseconds, which is 20 seconds.
            uploadRequest.Timeout = 20000
            uploadRequest.Method = System.Net.WebRequestMethods.Ftp.UploadFile
            uploadRequest.UseBinary = True
            ' Reading Length throws for a missing local file. The outer Catch turns that into
            ' False before any connection is opened.
            uploadRequest.ContentLength = infoReader.Length
            Dim buffLength As Integer = 2048
            Dim buffer As Byte() = New Byte(buffLength - 1) {}
            Dim fileStream As System.IO.FileStream = infoReader.OpenRead()

            Try
                Dim stream As System.IO.Stream = uploadRequest.GetRequestStream()
                ' The file is copied in 2048-byte chunks until Read returns 0 at end of file.
                Dim contentLen As Integer = fileStream.Read(buffer, 0, buffLength)
                While contentLen <> 0
                    stream.Write(buffer, 0, contentLen)
                    contentLen = fileStream.Read(buffer, 0, buffLength)
                End While
                stream.Close()
                stream.Dispose()
                fileStream.Close()
                fileStream.Dispose()
                UploadFiletoServer_ByCheckFolder = True
            Catch ex As Exception
                UploadFiletoServer_ByCheckFolder = False
            End Try
            Return UploadFiletoServer_ByCheckFolder

        Catch ex As Exception
            UploadFiletoServer_ByCheckFolder = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the NORVARIA_CheckInfoSample procedure for a merchant and returns its first table, or
    ''' Nothing on any failure. NORVARIA_ReSign then filters this table by SampleID to read the
    ''' per-sample signing and mail options.
    ''' </summary>
    Public Function NORVARIA_CheckInfoSample(ByVal MerchantID As String) As DataTable
        Dim dt As New DataTable
        Dim Sql As String = "Exec   NORVARIA_CheckInfoSample '" & Replace(MerchantID, "'", "''") & "'"
        Try
            dt = ConnectSQL_SR.getDataDs(Sql, strCn_NORVARIA, True).Tables(0)
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Converts an issued invoice. It reads the sample and invoice code, re-signs the invoice with
    ''' service type 5 through NORVARIA_ReSign, and then sets or clears the convert flags depending
    ''' on that result. The empty locals passed to NORVARIA_ReSign fill its ByRef old-content
    ''' parameters.
    ''' </summary>
    Public Function NORVARIA_Convert(ByVal _OID As String, descripChange As String, Optional signerToken As SignTokenEx = Nothing, Optional ByRef htmlFileSigned As String = "") As Boolean
        Dim Sql As String = "", _SampleID As String = "", _SampleNo As String = "", _Invc_Mau As String = "", _Invc_Serial As String = ""
        Dim _Invc_Code As String = "", _Invc_Date As DateTime = DateTime.Now, _descripSign As String = ""
        Dim _Custom_id As String = ""
        Dim _contentPublic As Object = Nothing
        Dim _businessID As String = "", _Merchant_AppID As String = "", _CusMST As String = "", _CompanyID As String = "", _Invc_Status As Integer = 2, _CusNum As String = "", _CusNum2 As String = ""
        Dim _Invc_SignImg As String = "", _Invc_SignInfor As String = "", _ImgInfoSignature As String = "", _MessageSignature As String = "", _SignType As String = ""

        '#4749
        Dim dsInfo As DataSet = ConnectSQL_SR.getDataDs("exec GetInforVAT_Basic '" & Replace(_OID, "'", "''") & "'", strCn_NORVARIA, True)
        ' An unknown OID returns False before any signing or database write takes place.
        If dsInfo Is Nothing OrElse dsInfo.Tables.Count = 0 OrElse dsInfo.Tables(0).Rows.Count = 0 Then Return False

        _SampleID = Funtion.retString(dsInfo.Tables(0).Rows(0)("SampleID"))
        _Invc_Code = Funtion.retString(dsInfo.Tables(0).Rows(0)("InvcCode"))
        _Invc_Date = dsInfo.Tables(0).Rows(0)("InvcDate")
        _CompanyID = Funtion.retString(dsInfo.Tables(0).Rows(0)("CmpnID"))
        ' On the TT78 path, NORVARIA_ReSign itself already writes the same convert flags, so on
        ' success the update below writes them a second time.
        If NORVARIA_ReSign(_OID, _businessID, _Merchant_AppID, _CusMST, 5, descripChange, signerToken:=signerToken, htmlFileSigned:=htmlFileSigned) Then
            ' Both UPDATE statements go to the server as one batch, separated by a carriage
            ' return.
            Sql = "  Update  Norvaria_Sample_Range set SampleActive = 1, Invc_IsConvert = 1, Invc_DescripConvert = N'" & Replace(descripChange, "'", "''") & "' where SampleID = '" & Replace(_SampleID, "'", "''") & "' and SampleNo = '" & Replace(_Invc_Code, "'", "''") & "'" & vbCr
            Sql &= " Update  Norvaria_Invoices set Invc_Convert = 1, Invc_ConvertDate=getdate() where OID = '" & Replace(_OID, "'", "''") & "'"
            ConnectSQL_SR.setData(Sql, strCn_NORVARIA, True, 0)
            Return True
        Else
            ' When re-signing fails, the convert flags are reset to 0 and the description is
            ' emptied. SampleActive is still set to 1 on this branch.
            Sql = " Update Norvaria_Sample_Range set SampleActive = 1, Invc_IsConvert = 0, Invc_DescripConvert = N'' where SampleID = '" & Replace(_SampleID, "'", "''") & "' and SampleNo = '" & Replace(_Invc_Code, "'", "''") & "'" & vbCr
            Sql &= "Update Norvaria_Invoices set Invc_Convert = 0 where OID = '" & Replace(_OID, "'", "''") & "'"
            ConnectSQL_SR.setData(Sql, strCn_NORVARIA, True, 0)
            Return False
        End If
    End Function

    Public Sub NORVARIA_WriteSQLLogs(ByVal LogType As Short, ByVal ThID As String, ByVal MerChantID As String, ByVal LogInfo As String, ByVal LogOID As String)
    End Sub

    ''' <summary>
    ''' Re-signs an invoice for a service type: 4 and 6 cancel, 5 converts, and any other value,
    ''' including the default 0, produces a raw signature. TT78 samples only get database flags.
    ''' Every other invoice goes through XML creation, signing, zipping into the invoice content,
    ''' publishing and cleanup. When signing fails, no Return is reached, so the function yields the
    ''' Boolean default, False.
    ''' </summary>
    Public Function NORVARIA_ReSign(ByVal oid As String,
                                ByRef oldinvoiceHtml As String,
                                ByRef oldinvoiceXslt As String,
                                ByRef oldinvoiceXml As String,
                                Optional RequestServType As Short = Nothing,
                                Optional descripChange As String = "",
                                Optional IsTypeToken As Boolean = False,
                                Optional ByRef warningMsg As String = "",
                                Optional ByVal signerToken As SignTokenEx = Nothing,
                                Optional ByRef htmlFileSigned As String = "") As Boolean
        '#4749
        Dim dtAppBasic As DataTable = ConnectSQL_SR.getData("EXEC IsTT78Sample_ByOID '" & Replace(oid, "'", "''") & "'", strCn_NORVARIA, True)
        ' With no matching sample row, the OID is logged as a failure and nothing is written.
        If dtAppBasic Is Nothing OrElse dtAppBasic.Rows.Count = 0 Then
            WriteLogs(False, "NORVARIA_ReSign", oid & "-> FAIL: NO SAMPLE FOUND", CreateLogFile(LogType.ERROR), False)
            Return False
        End If

        ' sampleID and invcCode are read here for the TT78 branch. The other branch overwrites
        ' them from getInforVAT.
        Dim isTT78 As Boolean = Funtion.retBoolean(dtAppBasic.Rows(0)("IsTT78")), sampleID As String = dtAppBasic.Rows(0)("SampleID"), invcCode As String = dtAppBasic.Rows(0)("InvcCode")

        Dim Sql As String = ""
        If isTT78 Then
            '#4227
            If RequestServType = 4 Or RequestServType = 6 Then
                Sql = " Update Norvaria_Sample_Range set SampleActive = 1, Invc_IsDelete = 1, Invc_DescripDelete = N'" & Replace(descripChange, "'", "''") & "' where SampleID = '" & Replace(sampleID, "'", "''") & "' and SampleNo = '" & Replace(invcCode, "'", "''") & "'; " & vbCrLf
                Sql &= " Update Norvaria_Invoices set Invc_signed=1, Invc_IsDelete = 1, Invc_CancelDate=getdate() where OID = '" & Replace(oid, "'", "''") & "'"
            ElseIf RequestServType = 5 Then
                Sql = "  Update  Norvaria_Sample_Range set SampleActive = 1, Invc_IsConvert = 1, Invc_DescripConvert = N'" & Replace(descripChange, "'", "''") & "' where SampleID = '" & Replace(sampleID, "'", "''") & "' and SampleNo = '" & Replace(invcCode, "'", "''") & "'; " & vbCrLf
                Sql &= " Update  Norvaria_Invoices set Invc_Convert = 1, Invc_ConvertDate=getdate() where OID = '" & Replace(oid, "'", "''") & "'"
            End If
            ' Any other service type leaves Sql empty, so nothing is written, yet the method still
            ' returns True.
            If Sql <> "" Then ConnectSQL_SR.setData(Sql, strCn_NORVARIA, False, 0)
            Return True
        Else
            Dim eInvoice As New EInvoiceEx, Sign_EncryptValue As String = "", ReferenceID As String = "", ReferenceDate As DateTime, InvcDate As DateTime, CancelDate As DateTime = DateTime.Now,
                CourseType As String = "", CmpnID As String = "", CusNum As String = "", CusNum2 As String = "", RefInvcNo As String = "",
                IsSignCloud As Boolean = False, IsSendMail As Boolean = False, IsPriceBeforVAT As Boolean = False, IsGetCodeAfter As Boolean = False,
                dsInvoice As DataSet, dtInfo As DataTable, IsTestCA As Boolean = False
            dsInvoice = ConnectSQL_SR.getDataDs("EXEC getInforVAT '" & Replace(oid, "'", "''") & "'", strCn_NORVARIA, True)
            If dsInvoice Is Nothing OrElse dsInvoice.Tables.Count = 0 OrElse dsInvoice.Tables(0).Rows.Count = 0 Then Return False
            '#4749
            eInvoice.LoadInvoice(dsInvoice)
            ' Working files live under a NORVARIA folder next to the running assembly.
            eInvoice.rootStoreFolder = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "NORVARIA")
            sampleID = dsInvoice.Tables(0).Rows(0)("sampleID")
            invcCode = retString(dsInvoice.Tables(0).Rows(0)("invcCode"))
            Sign_EncryptValue = retString(dsInvoice.Tables(0).Rows(0)("InvcSign"))
            InvcDate = dsInvoice.Tables(0).Rows(0)("InvcDate")
            CourseType = retString(dsInvoice.Tables(0).Rows(0)("CourseType"))
            CmpnID = retString(dsInvoice.Tables(0).Rows(0)("CmpnID"))
            ReferenceID = retString(dsInvoice.Tables(0).Rows(0)("ReferenceID"))
            ReferenceDate = dsInvoice.Tables(0).Rows(0)("ReferenceDate")
            CusNum = retString(dsInvoice.Tables(0).Rows(0)("CustomerID"))
            RefInvcNo = retString(dsInvoice.Tables(0).Rows(0)("RefInvcNo"))
            dtInfo = NORVARIA_CheckInfoSample(CmpnID)
            IsTestCA = False
            If dtInfo Is Nothing Then Return False
            ' Keeps only the configuration row for this invoice's sample. When no row matches, the
            ' method returns False further down.
            dtInfo.DefaultView.RowFilter = "SampleID = '" & sampleID & "'"
            If dtInfo.DefaultView.Count > 0 Then
                IsSignCloud = Funtion.retBoolean(dtInfo.DefaultView.Item(0)("IsSignServer"))
                IsSendMail = Funtion.retBoolean(dtInfo.DefaultView.Item(0)("IsMailServer"))
                IsPriceBeforVAT = Funtion.retBoolean((dtInfo.DefaultView.Item(0)("IsPriceBeforVAT")))
                IsGetCodeAfter = Funtion.retBoolean((dtInfo.DefaultView.Item(0)("IsGetCodeAfter")))
                ' Test mode is on only while the current time lies within SystemTest_Frm and
                ' SystemTest_End, both ends included.
                IsTestCA = IIf(dtInfo.DefaultView.Item(0)("SystemTest_Frm") <= Now And Now <= dtInfo.DefaultView.Item(0)("SystemTest_End"), True, False)
            Else : Return False
            End If
            ' A token supplied by the caller is used as it is. Otherwise one is selected from the
            ' merchant's tax number, the company and the test flag. Because this parameter is
            ' ByVal, a token created here is not passed back to the caller.
            If signerToken Is Nothing Then
                signerToken = New SignTokenEx
                If Not signerToken.SelectTokenForMerchant(eInvoice.MerchantInfo.Norvaria_TaxNumber, CmpnID, IsTestCA, "") Then Return False
            End If
            ' When the invoice carries no FTP address, the module-wide upload address and
            ' credentials are used instead.
            If String.IsNullOrEmpty(eInvoice.ftpConfig.Norvaria_UploadAddress.Trim) Then eInvoice.ftpConfig = New EInvoiceFtpConfig(Norvaria_UploadAddress, Norvaria_UserUpload, Norvaria_PassUpload)

            Dim folderTemplate As String = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), "NORVARIA", "Template")
            DirExistsFolder(folderTemplate)
            Dim invStoreFoldName As String = eInvoice.CreateStoreName
            ' Files for one invoice are placed in <assembly
            ' folder>\NORVARIA\<MerchantID>\<SampleCode>\<store name>.
            Dim invoiceRootFolder = IO.Path.Combine(IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location), _
                                                      "NORVARIA", eInvoice.MerchantInfo.Norvaria_MerchantID, eInvoice.Norvaria_SampleCode, invStoreFoldName)
            DirExistsFolder(invoiceRootFolder)
            ' For a store name X, the files are X.xml, Xsigned.xml, Xsigned.xslt, Xsigned.html and
            ' Xsigned.pdf. Only the html path is passed back to the caller.
            Dim invcXmlFile As String = System.IO.Path.Combine(invoiceRootFolder, invStoreFoldName & ".xml")
            Dim invcSignedXmlFile As String = System.IO.Path.Combine(invoiceRootFolder, invStoreFoldName & "signed.xml")
            Dim invcSignedXsltFile As String = System.IO.Path.Combine(invoiceRootFolder, invStoreFoldName & "signed.xslt")
            htmlFileSigned = System.IO.Path.Combine(invoiceRootFolder, invStoreFoldName & "signed.html")
            Dim invcSignedPdfFile As String = System.IO.Path.Combine(invoiceRootFolder, invStoreFoldName & "signed.pdf")

            Dim ContentPublic As String = "", invSignType As SignType = SignType.SIGN

            '#4227
            Select Case RequestServType
                ' The service type picks both the status written into the XML and the signature
                ' type that is later handed to NORVARIA_ContentPublic.
                Case 4, 6
                    eInvoice.CreateXMLData(invcXmlFile, folderTemplate, EInvoiceEx.InvStatus.CANCELED, "")
                    invSignType = SignType.CANCEL
                Case 5
                    eInvoice.CreateXMLData(invcXmlFile, folderTemplate, EInvoiceEx.InvStatus.CONVERTED, "")
                    invSignType = SignType.CONVERT
                Case Else
                    eInvoice.CreateXMLData(invcXmlFile, folderTemplate, EInvoiceEx.InvStatus.RAW, "")
            End Select
            ' The signing time is the invoice's calendar day combined with the current hour,
            ' minute and second, so the signature never carries a different day from the invoice.
            Dim _SignDateNow As DateTime = New DateTime(eInvoice.Norvaria_InvcDate.Year, eInvoice.Norvaria_InvcDate.Month, eInvoice.Norvaria_InvcDate.Day, Now.Hour, Now.Minute, Now.Second)

            If NORVARIA_SignXMLFile(eInvoice.MerchantInfo.Norvaria_TaxNumber, invcXmlFile, invcSignedXmlFile, CmpnID, IsTestCA, IsTypeToken, warningMsg, ContentPublic, eInvoice.isNewTaxTemplate, signerToken, _SignDateNow) Then
                ' The signed XML is zipped to a file with the same name and a .zip extension. The
                ' zip bytes become the invoice content, and the zip file is then deleted.
                CompressFile(invcSignedXmlFile, invcSignedXmlFile.Replace(".xml", ".zip"), "")
                eInvoice.Norvaria_InvcContent = System.IO.File.ReadAllBytes(invcSignedXmlFile.Replace(".xml", ".zip"))
                My.Computer.FileSystem.DeleteFile(invcSignedXmlFile.Replace(".xml", ".zip"))
                Try
                    '#4227
                    If RequestServType = 4 Or RequestServType = 6 Then
                        ' Sql is still empty on this path, so these are the only pending
                        ' statements. For type 5 it stays empty; NORVARIA_Convert writes the
                        ' convert flags afterwards.
                        Sql &= " Update Norvaria_Sample_Range set SampleActive = 1, Invc_IsDelete = 1, Invc_DescripDelete = N'" & Replace(descripChange, "'", "''") & "' where SampleID = '" & Replace(sampleID, "'", "''") & "' and SampleNo = '" & Replace(invcCode, "'", "''") & "'" & vbCr
                        ' CancelDate was captured as DateTime.Now when the variables were
                        ' declared, and only its date part is written.
                        Sql &= " Update Norvaria_Invoices set Invc_signed=1, Invc_IsDelete = 1, Invc_CancelDate='" & CancelDate.ToString("yyyy-MM-dd") & "' where OID = '" & Replace(oid, "'", "''") & "'"
                    End If
                Catch ex As Exception
                End Try

                ' Receives the invoice, the pending SQL batch and the public content produced by
                ' signing. Nothing in Sql is executed by this method itself on this path.
                NORVARIA_ContentPublic(eInvoice, Sql, ContentPublic, invSignType)
                ' A mail request is queued only when the buyer's address passes
                ' IsValidEmailAddress.
                If IsValidEmailAddress(eInvoice.Norvaria_buyerEmail) Then Call New SignInvoice With {.norvariaConnectionStr = strCn_NORVARIA}.RequestToServer(oid, 2, True, CmpnID, sampleID, "")
                Try
                    ' Each unsigned intermediate file is found by mapping the signed name back;
                    ' for example, "Xsigned.html" becomes "X.html". A missing file does not stop
                    ' the method from returning True.
                    IO.File.Delete(htmlFileSigned.Replace("signed.html", ".html"))
                    IO.File.Delete(invcSignedXsltFile.Replace("signed.xslt", ".xslt"))
                    IO.File.Delete(invcSignedXmlFile.Replace("signed.xml", ".xml"))
                    IO.File.Delete(invcSignedPdfFile.Replace("signed.pdf", ".pdf"))
                Catch
                    'for safe only
                End Try
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Cancels an invoice by re-signing it with service type 4 and returns the result of
    ''' NORVARIA_ReSign unchanged. The ByRef signerToken is passed into a ByVal parameter, so a
    ''' token selected during the call is not returned here.
    ''' </summary>
    Public Function NORVARIA_Cancel(ByVal oid As String, descripChange As String, Optional ByRef signerToken As SignTokenEx = Nothing, Optional ByRef htmlFileSigned As String = "") As Boolean
        Dim Sql As String = "", rtnValue As Boolean = False, _SampleID As String = "", _SampleNo As String = "", _Invc_Mau As String = "", _Invc_Serial As String = ""
        Dim _Invc_Code As String = "", _Invc_Date As DateTime = DateTime.Now, _descripSign As String = "", _Custom_id As String = ""
        Dim _Merchant_AppID As String = "", _businessID As String = ""

        ' The three empty locals fill the ByRef old-content slots, and the two skipped arguments
        ' keep their defaults: IsTypeToken False and warningMsg empty.
        If NORVARIA_ReSign(oid, _businessID, _Merchant_AppID, _descripSign, 4, descripChange, , , signerToken, htmlFileSigned) Then
            rtnValue = True
        Else
            rtnValue = False
        End If
        Return rtnValue
    End Function
    ''' <summary>
    ''' Writes the XSLT text to the given file and overwrites any existing content.
    ''' File.WriteAllText uses UTF-8 without a byte order mark by default.
    ''' </summary>
    Public Sub NORVARIA_Template(pstrInvcXslt As String, pXslfile As String)
        System.IO.File.WriteAllText(pXslfile, pstrInvcXslt)
    End Sub
#End Region
End Module
