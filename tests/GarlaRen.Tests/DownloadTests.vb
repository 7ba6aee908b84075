' Invoice file downloads, SQL edition (T7): the signed invoices of a sample, read from the invoice
' database, are written out as XML, XSLT, HTML and PDF, and the PDFs merged into one file.
Imports System.Data
Imports System.Xml
Imports PdfSharp.Pdf.IO

''' <summary>
''' Shares the "jobs" collection with the declaration tests, so the two never run at the same time
''' over the request folder and the databases.
''' </summary>
<Collection("jobs")>
Public Class DownloadTests
    Private ReadOnly env As StandIns

    Public Const Merchant As String = "DL01", Sample As String = "DLS01", InvSign As String = "C25TDL"
    ''' <summary>
    ''' Every query in this class goes to the invoice database.
    ''' </summary>
    Const Db As String = "NorsavanNORVARIA"

    ''' <summary>The sample's stylesheet: heading, number, seller, one line per item, and a mark on a deleted invoice.</summary>
    Const Xslt As String = "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:output method=""html"" encoding=""utf-8""/>" &
        "<xsl:template match=""/""><html><body><h1>HÓA ĐƠN GIÁ TRỊ GIA TĂNG</h1><p>Ký hiệu: <xsl:value-of select=""//TTChung/KHMSHDon""/><xsl:value-of select=""//TTChung/KHHDon""/></p>" &
        "<p>Số: <xsl:value-of select=""//TTChung/SHDon""/></p><p>Người bán: <xsl:value-of select=""//NBan/Ten""/> - MST <xsl:value-of select=""//NBan/MST""/></p>" &
        "<table><xsl:for-each select=""//HHDVu""><tr><td><xsl:value-of select=""STT""/></td><td><xsl:value-of select=""THHDVu""/></td><td><xsl:value-of select=""ThTien""/></td></tr></xsl:for-each></table>" &
        "<xsl:if test=""//TTin[@Id='tChat']/DLieu='7'""><p>HÓA ĐƠN ĐÃ XÓA</p></xsl:if></body></html></xsl:template></xsl:stylesheet>"

    Public Sub New(env As StandIns)
        Me.env = env
    End Sub

    ''' <summary>
    ''' Seeds the company, the sample (with its stylesheet) and invoices no. 1..count dated invDate, signed with the seller's
    ''' certificate; invoice k has (k-1)*80+5 items, so it takes k PDF pages. Each is stored as the program stores it: the zip of
    ''' SIGN_NOsigned.xml (Make_Invoices_Content); tdiepNo as the tax authority's Base64 message (Insert_InvContent_MCCQT_v22);
    ''' deletedNo flagged deleted.
    ''' </summary>
    Public Shared Sub SeedInvoices(count As Integer, invDate As Date, tdiepNo As Integer, deletedNo As Integer)
        ' Clears the company, sample and invoices, and every download progress row regardless of
        ' section, so Progress counts only what the next run writes.
        StandIns.Query(Db, "delete from NorvaRia_CompanyInfo where MerchantID = @m; delete from NorvaRia_Samples_ByCompanyinfo where SampleID = @s; " &
                       "delete from Norvaria_Invoices where SampleID = @s; delete from Norvaria_SignedInvc where SampleID = @s; delete from Norvaria_DownloadProgress",
                       "@m", Merchant, "@s", Sample)
        StandIns.Query(Db, "insert into NorvaRia_CompanyInfo (MerchantID, TaxNumber, MerchantName) values (@m, @t, N'CÔNG TY BÁN HÀNG THỬ NGHIỆM')", "@m", Merchant, "@t", StandIns.SellerTaxCode)
        StandIns.Query(Db, "insert into NorvaRia_Samples_ByCompanyinfo (SampleID, CmpnID, govSampleSign, govInvcSign, IsTT78, InvcXslt) values (@s, @m, '1', @g, 1, @x)",
                       "@s", Sample, "@m", Merchant, "@g", InvSign, "@x", Xslt)
        ' The seller's certificate is chosen by tax code; token.message explains a failure.
        Dim token As New SignTokenEx()
        Assert.True(token.SelectToken_ByTaxcode(StandIns.SellerTaxCode), token.message)
        Dim work = Path.Combine(Path.GetTempPath(), "dl-seed-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
        For k = 1 To count
            ' The number is padded to seven digits, e.g. k=3 gives "0000003" and oid "DL-OID-3".
            Dim no = k.ToString("0000000"), oid = "DL-OID-" & k
            ' (k-1)*80+5 items, e.g. k=1 gives 5, k=2 gives 85 and k=3 gives 165, which takes the
            ' invoice to k PDF pages.
            Dim items = String.Concat(Enumerable.Range(1, (k - 1) * 80 + 5).Select(Function(i) "<HHDVu><STT>" & i & "</STT><THHDVu>Hàng hóa số " & i & "</THHDVu><ThTien>1000</ThTien></HHDVu>"))
            ' The empty DSCKS/NBan element is the holder that the seller's signature goes into.
            Dim xml = "<HDon><DLHDon Id=""data""><TTChung><PBan>2.0.0</PBan><KHMSHDon>1</KHMSHDon><KHHDon>" & InvSign & "</KHHDon><SHDon>" & no & "</SHDon></TTChung>" &
                "<NDHDon><NBan><Ten>CÔNG TY BÁN HÀNG THỬ NGHIỆM</Ten><MST>" & StandIns.SellerTaxCode & "</MST></NBan><NMua><MST>" & StandIns.BuyerTaxCode & "</MST></NMua>" &
                "<DSHHDVu>" & items & "</DSHHDVu></NDHDon><TTKhac><TTin Id=""tChat""><TTruong>Tính chất</TTruong><KDLieu>numeric</KDLieu><DLieu>1</DLieu></TTin></TTKhac></DLHDon><DSCKS><NBan /></DSCKS></HDon>"
            ' The signed file is named from the upper-cased sign and number plus "signed.xml",
            ' e.g. "C25TDL_0000003signed.xml". The zip has the same name with ".zip".
            Dim raw = Path.Combine(work, no & ".xml"), signed = Path.Combine(work, (InvSign & "_" & no).ToUpper() & "signed.xml"), zip = signed.Replace(".xml", ".zip")
            File.WriteAllText(raw, xml)
            Assert.True(token.SignXmlFile_Tax(raw, SignTokenEx.SignParty.SELLER, signed, invDate, ""), token.message)
            Funtion.CompressFile(signed, zip)
            ' The Boolean k = deletedNo flags at most one invoice as deleted. Passing 0 flags
            ' none, since k starts at 1.
            StandIns.Query(Db, "insert into Norvaria_Invoices (OID, CmpnID, SampleID, InvcCode, InvcSign, InvcDate, Invc_signed, Invc_IsDelete) values (@o, @m, @s, @n, @g, @d, 1, @del)",
                           "@o", oid, "@m", Merchant, "@s", Sample, "@n", no, "@g", InvSign, "@d", invDate, "@del", k = deletedNo)
            ' The stored procedure is given the zip's bytes as the invoice content.
            StandIns.Query(Db, "exec Make_Invoices_Content @CmpnID=@m, @OID=@o, @InvcCode=@n, @InvcSign=@g, @InvcDate=@d, @ReferenceID='', @CustomerID='', @SampleID=@s, @InvcContent=@c",
                           "@m", Merchant, "@o", oid, "@n", no, "@g", InvSign, "@d", invDate, "@s", Sample, "@c", File.ReadAllBytes(zip))
            ' Passing tdiepNo 0 stores no invoice in this form.
            If k = tdiepNo Then
                Dim tdiep = "<TDiep><TTChung><MTDiep>TD" & no & "</MTDiep></TTChung><DLieu>" & File.ReadAllText(signed) & "</DLieu></TDiep>"
                ' The whole TDiep wrapper, with the signed invoice inside DLieu, is stored
                ' Base64-encoded.
                StandIns.Query(Db, "exec Insert_InvContent_MCCQT_v22 @MTDiep='TD1', @NNT=@t, @SHDon=@n, @KHMSHDon='1', @KHHDon=@g, @MCCQT='M1', @XMLContentBase64=@b, @SampleID=@s, @OID=@o, @csEmail='', @CmpnID=@m",
                               "@t", StandIns.SellerTaxCode, "@n", no, "@g", InvSign, "@b", Util.EncodeBase64(tdiep), "@s", Sample, "@o", oid, "@m", Merchant)
            End If
        Next
        Directory.Delete(work, True)
    End Sub

    ''' <summary>The content of each page of a PDF, to compare pages across files.</summary>
    Shared Function PageContents(pdf As String) As List(Of String)
        ' Import mode opens the file for reading pages out of it.
        Using doc = PdfReader.Open(pdf, PdfDocumentOpenMode.Import)
            ' Each page's content streams are merged and decoded, then Base64-encoded, so pages
            ' from different files compare by value.
            Return doc.Pages.Cast(Of PdfSharp.Pdf.PdfPage).Select(Function(p) Convert.ToBase64String(p.Contents.CreateSingleContent().Stream.UnfilteredValue)).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Counts the progress rows the download wrote for one section.
    ''' </summary>
    Shared Function Progress(section As String) As Integer
        Return CInt(StandIns.Query(Db, "select count(*) as n from Norvaria_DownloadProgress where SectionID = @s", "@s", section).Rows(0)("n"))
    End Function

    Function NewStore() As String
        ' A new, uniquely named folder under the fixture's work folder, so each run starts with an
        ' empty output store.
        Dim store = Path.Combine(env.Work, "dl-store-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(store)
        Return store
    End Function

    <Fact>
    Public Sub T7_download_writes_each_invoice_and_merges_their_pdfs()
        ' Invoice 3 is stored as the tax authority's message and invoice 2 is flagged deleted.
        SeedInvoices(3, New Date(2025, 3, 10), tdiepNo:=3, deletedNo:=2)
        ' The pending request row for SEC7. The test expects the download to remove it.
        StandIns.Query(Db, "insert into Norvaria_Request (OID, ValuExc, CmpnID, SectionID) values ('', '10', @m, 'SEC7')", "@m", Merchant)
        ' Fields: command, merchant, sample, section, filter ("X|date|from|to|sample|flag"), then
        ' server, user and password.
        Dim request = StandIns.PutRequest("download_invfiles_t7.log", "", "download_inv", Merchant, Sample, "SEC7", "X|date|2025/03/01|2025/03/31|" & Sample & "|1", "127.0.0.1", "sa", "sa")
        Dim store = NewStore()

        Dim job As New DownloadInvFiles()
        ' The output folder is set on the job directly, so all files land in this test's store.
        job._storeDownloadPath = store
        job.DownloadInvFile()

        Assert.False(File.Exists(request))
        Dim pdfs As New List(Of String)
        For k = 1 To 3
            ' Folder and file names are the sign plus the padded number, e.g. "C25TDL_0000001".
            ' The "_000000" prefix fits only k below 10.
            Dim name = InvSign & "_000000" & k, dir = Path.Combine(store, name)
            ' Invoice 3's signature must still verify after being taken out of the tax authority's
            ' wrapper.
            Dim info = New SignTokenEx().VerifyXMLSignFile_NewXml(File.ReadAllText(Path.Combine(dir, name & "signed.xml")), SignTokenEx.SignParty.SELLER, True)
            Assert.True(info.isValidSign, name & ": " & info.message)
            Assert.Equal(StandIns.SellerTaxCode, info.signTaxNumber)
            Dim html = File.ReadAllText(Path.Combine(dir, name & "signed.html"))
            Assert.Contains("Số: 000000" & k, html)
            ' The deleted mark appears on invoice 2 alone.
            Assert.Equal(k = 2, html.Contains("HÓA ĐƠN ĐÃ XÓA"))
            ' Invoice k has k pages, as seeded.
            Assert.Equal(k, PageContents(Path.Combine(dir, name & "signed.pdf")).Count)
            pdfs.Add(Path.Combine(dir, name & "signed.pdf"))
        Next
        ' The merged file, named from the first and last numbers, holds every invoice's pages in
        ' invoice order.
        Assert.Equal(pdfs.SelectMany(AddressOf PageContents).ToList(), PageContents(Path.Combine(store, "1-3.pdf")))
        ' One progress row per written invoice.
        Assert.Equal(3, Progress("SEC7"))
        Assert.Equal(0, StandIns.Query(Db, "select * from Norvaria_Request where SectionID = 'SEC7'").Rows.Count)
    End Sub

    <Fact>
    Public Sub T7_an_invoice_with_broken_content_skips_only_itself()
        ' Invoices 1 and 5 fall to the same task (ID mod 4); the stored message of invoice 1 is cut short.
        SeedInvoices(5, New Date(2025, 3, 10), tdiepNo:=1, deletedNo:=0)
        ' Invoice 1's stored content becomes a cut-off message that cannot be parsed.
        StandIns.Query(Db, "update Norvaria_SignedInvc set InvcContent = @b where OID = 'DL-OID-1'", "@b", Util.EncodeBase64("<TDiep><DLieu><HDon>"))
        StandIns.PutRequest("download_invfiles_t7.log", "", "download_inv", Merchant, Sample, "SEC9", "X|date|2025/03/01|2025/03/31|" & Sample & "|0", "127.0.0.1", "sa", "sa")
        Dim store = NewStore()

        ' Call lets a New expression with an initializer be invoked as a statement.
        Call New DownloadInvFiles With {._storeDownloadPath = store}.DownloadInvFile()

        ' Invoice 5 shares invoice 1's task but is still written.
        For k = 2 To 5
            Dim name = InvSign & "_000000" & k
            Assert.Contains("Số: 000000" & k, File.ReadAllText(Path.Combine(store, name, name & "signed.html")))
        Next
        ' Four rows: the broken invoice is not counted.
        Assert.Equal(4, Progress("SEC9"))
    End Sub

    <Fact>
    Public Sub Requests_it_cannot_use_are_dropped_without_output()
        ' A fresh install has no DATA folder until a request comes: the job must not fail on it.
        Dim dataDir = Path.Combine(StandIns.AppDir, "DATA")
        If Directory.Exists(dataDir) Then Directory.Delete(dataDir, True)
        Dim store = NewStore()
        Dim job As New DownloadInvFiles With {._storeDownloadPath = store}
        ' This first run sees no DATA folder and must return without throwing.
        job.DownloadInvFile()

        ' One plain invoice: none is stored as a tax message and none is deleted.
        SeedInvoices(1, New Date(2025, 3, 10), 0, 0)
        ' This request row must still exist at the end, showing that no request was acted on.
        StandIns.Query(Db, "insert into Norvaria_Request (OID, ValuExc, CmpnID, SectionID) values ('', '10', @m, 'SEC8')", "@m", Merchant)
        ' Number range 1 to 1, which matches the seeded invoice.
        Dim filter = "X|number|1|1|" & Sample & "|1"
        ' Too few fields, too few filter parts, another command, no invoice in the number range, none in the dates.
        For Each fields In New String()() {
                New String() {"download_inv", Merchant, Sample, "SEC8", filter, "127.0.0.1", "sa"},
                New String() {"download_inv", Merchant, Sample, "SEC8", "X|number|1|1", "127.0.0.1", "sa", "sa"},
                New String() {"post_inv", Merchant, Sample, "SEC8", filter, "127.0.0.1", "sa", "sa"},
                New String() {"download_inv", Merchant, Sample, "SEC8", "X|number|900|999|" & Sample & "|1", "127.0.0.1", "sa", "sa"},
                New String() {"download_inv", Merchant, "", "SEC8", "X|date|2025/04/01|2025/04/30|" & Sample & "|1", "127.0.0.1", "sa", "sa"}}
            ' Each case is written with the empty key and must be removed after one run. The
            ' assertion message shows which case failed.
            Dim request = StandIns.PutRequest("download_invfiles_t7.log", "", fields)
            job.DownloadInvFile()
            Assert.False(File.Exists(request), String.Join(";", fields))
        Next
        ' A file that is not this program's cipher text is dropped too.
        File.WriteAllText(Path.Combine(dataDir, "download_invfiles_t7.log"), Util.EncryptNORSAVAN("download_inv;" & Merchant & ";;SEC8;" & filter & ";127.0.0.1;sa;sa", "other key"))
        job.DownloadInvFile()
        ' No request file of this job is left.
        Assert.Empty(Directory.GetFiles(dataDir, "download_invfiles*"))

        ' Nothing was written to the store, no progress was recorded, and the request row is
        ' untouched.
        Assert.Empty(Directory.GetFileSystemEntries(store))
        Assert.Equal(0, Progress("SEC8"))
        Assert.Equal(1, StandIns.Query(Db, "select * from Norvaria_Request where SectionID = 'SEC8'").Rows.Count)
    End Sub

    <Fact>
    Public Sub T7_timer_comes_round_again_after_a_request_whose_database_is_down()
        ' The job throws when the request's SQL server does not answer; timer 7 must still be rearmed.
        Dim form As New Global.GarlaRen.GarlaRen()
        Dim runs = 0
        ' Due time Infinite and period -1 mean the timer never fires until something calls Change
        ' on it. Each firing adds one to runs.
        Using t As New Threading.Timer(Sub(s) Threading.Interlocked.Increment(runs), Nothing, Threading.Timeout.Infinite, -1)
            ' The counting timer replaces the form's private _thTimer7, so rearming can be
            ' observed.
            GetType(Global.GarlaRen.GarlaRen).GetField("_thTimer7", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, t)
            Dim request = StandIns.PutRequest("download_invfiles_t7.log", "", "download_inv", Merchant, Sample, "SEC9", "X|number|1|1|" & Sample & "|1", "127.0.0.1,1", "sa", "sa")
            ' Calls the timer handler directly, with Nothing as its state.
            GetType(Global.GarlaRen.GarlaRen).GetMethod("DownloadInvProcess_ThTimer7", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {Nothing})
            ' Allows two seconds for a rearmed timer to fire. runs being 1 shows the handler
            ' rearmed it despite the failure.
            Threading.Thread.Sleep(2000)
            Assert.False(File.Exists(request))
            Assert.Equal(1, runs)
        End Using
        form.Dispose()
    End Sub
End Class
