' Invoice signing: T1 (the buyer signs the invoices the web service hands out) and T2 (the seller
' signs, SQL and API modes).
Imports System.Data
Imports Newtonsoft.Json.Linq

''' <summary>
''' Runs the buyer job (Sign_Invoice_ByBuyer) and the seller job (Sign_Invoice_BySeller) through one
''' pass each against the fixture held in env. The buyer job takes invoices queued on env.Web and
''' posts them back signed. The seller job reads invoices from the NV database, or in API mode from
''' env.Web, and reports progress there. Each test seeds its state (web queues, database rows,
''' certificate registration), drops a request file with StandIns.PutRequest, runs a pass, then
''' checks that the file was consumed and inspects signatures, rows, T-VAN messages or reports.
''' Tests clear and read env.Web's collections while holding env.Web.SyncRoot.
''' </summary>
<Collection("jobs")>
Public Class InvoiceSigningTests
    ''' <summary>
    ''' The fixture passed to the constructor; its Web member holds the queues, signed results,
    ''' T-VAN messages, tokens and reports that the assertions read.
    ''' </summary>
    Private ReadOnly env As StandIns

    Public Sub New(env As StandIns)
        Me.env = env
    End Sub

    ''' <summary>A tax-format (TT78) invoice with empty seller and buyer signature holders.</summary>
    Friend Shared Function TT78Invoice(number As String, amount As String) As String
        ' The number goes into SHDon and the amount into TgTTTBSo unescaped, so both must be plain
        ' text. The seller MST is StandIns.SellerTaxCode and the buyer MST is
        ' StandIns.BuyerTaxCode; the API-mode test swaps the seller MST to change which
        ' certificate signs. The method is Friend Shared because RestJobsTests builds its export
        ' invoices with it too.
        Return "<HDon><DLHDon Id=""data""><TTChung><PBan>2.0.0</PBan><KHMSHDon>1</KHMSHDon><KHHDon>C25TAA</KHHDon><SHDon>" & number &
            "</SHDon></TTChung><NDHDon><NBan><Ten>CONG TY BAN HANG</Ten><MST>" & StandIns.SellerTaxCode & "</MST></NBan><NMua><MST>" & StandIns.BuyerTaxCode &
            "</MST></NMua><TToan><TgTTTBSo>" & amount & "</TgTTTBSo></TToan></NDHDon></DLHDon><DSCKS><NBan /><NMua /></DSCKS></HDon>"
    End Function

    ''' <summary>
    ''' Two TT78 invoices for the buyer are queued and one request file is dropped; a single pass
    ''' must sign both, post them back and delete the request.
    ''' </summary>
    <Fact>
    Public Sub T1_buyer_signs_each_queued_invoice_and_posts_it_back()
        ' Both the incoming queue and the signed list are emptied first, because other T1 tests
        ' use the same "invoice" queue and the exact count of two below depends on starting from
        ' nothing.
        SyncLock env.Web.SyncRoot
            env.Web.Queues("invoice").Clear()
            env.Web.Signed("invoice").Clear()
        End SyncLock
        ' Invoice numbers 11 and 12 give two distinct documents, each with amount 1000.
        For Each n In {"11", "12"}
            env.Web.Enqueue("invoice", New JObject From {{"taxcode", StandIns.BuyerTaxCode}, {"sectionid", "S1"}, {"invcode", "INV" & n},
                                                        {"invName", "INV" & n}, {"invContent", TT78Invoice(n, "1000")}})
        Next
        ' The second argument chooses the key the file is written with; tests that pass
        ' "another-key" expect the file to be unreadable. The remaining eight fields are the full
        ' buyer request: kind, "A", buyer tax code, section, an empty field, host, user and
        ' password.
        Dim request = StandIns.PutRequest("post_invoice_a_t1.log", "", "invoice", "A", StandIns.BuyerTaxCode, "S1", "", "127.0.0.1", "sa", "sa")

        ' _baseURL points the job at the fixture's web service, and the user and password are the
        ' credentials it sends there.
        Dim job As New Sign_Invoice_ByBuyer With {._baseURL = StandIns.BaseURL, ._authenUser = "garlaren", ._authenPassword = "garlaren-pass"}
        job.SignInvoice_ByBuyer_v20()

        ' The job deletes each request file it handles, so its absence shows this request was
        ' processed.
        Assert.False(File.Exists(request))
        Dim signed As List(Of JObject)
        SyncLock env.Web.SyncRoot
            signed = env.Web.Signed("invoice").ToList()
        End SyncLock
        Assert.Equal(2, signed.Count)
        For Each doc In signed
            ' Each posted-back document is verified as a BUYER signature and must carry the
            ' buyer's tax number, so signing with a seller certificate would fail here.
            Dim info = New SignTokenEx().VerifyXMLSignFile_NewXml(doc("invContent").ToString(), SignTokenEx.SignParty.BUYER, True)
            Assert.True(info.isValidSign, info.message)
            Assert.Equal(StandIns.BuyerTaxCode, info.signTaxNumber)
        Next
    End Sub

    ''' <summary>
    ''' Same reset as at the start of the first test, shared by the later T1 tests so an invoice
    ''' left over from an earlier test cannot change their counts.
    ''' </summary>
    Private Sub ClearBuyerQueue()
        SyncLock env.Web.SyncRoot
            env.Web.Queues("invoice").Clear()
            env.Web.Signed("invoice").Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Non-TT78 invoices are checked against Norvaria_Request: ENT-1 gets a row in section S-ENT
    ''' and ENT-2 gets none, so exactly one invoice may come back signed.
    ''' </summary>
    <Fact>
    Public Sub T1_buyer_signs_an_enterprise_invoice_only_when_its_request_is_in_Norvaria_Request()
        ClearBuyerQueue()
        ' Removing the section's rows first makes the test repeatable; the inserted row's OID and
        ' InvcCode are both ENT-1, the invName of the first queued invoice.
        Exec(NV, "delete from Norvaria_Request where SectionID = 'S-ENT'")
        Exec(NV, "insert into Norvaria_Request (OID, ValuExc, InvcCode, SectionID) values ('ENT-1', '0', 'ENT-1', 'S-ENT')")
        ' The first has its request row and is signed; the second has none, which ends the round unsigned.
        For Each n In {"ENT-1", "ENT-2"}
            env.Web.Enqueue("invoice", New JObject From {{"taxcode", StandIns.BuyerTaxCode}, {"invName", n},
                                                        {"invContent", "<Invoice><Content><InvoiceNo>" & n & "</InvoiceNo><Total>1000</Total></Content></Invoice>"}})
        Next
        ' The request names section S-ENT, the same SectionID as the row inserted above.
        StandIns.PutRequest("post_invoice_a_ent.log", "", "invoice", "A", StandIns.BuyerTaxCode, "S-ENT", "", "127.0.0.1", "sa", "sa")
        Call New Sign_Invoice_ByBuyer With {._baseURL = StandIns.BaseURL, ._authenUser = "garlaren", ._authenPassword = "garlaren-pass"}.SignInvoice_ByBuyer_v20()

        Dim signed As List(Of JObject)
        SyncLock env.Web.SyncRoot
            signed = env.Web.Signed("invoice").ToList()
        End SyncLock
        Assert.Equal(1, signed.Count)
        ' PreserveWhitespace keeps whitespace nodes as they were signed, so reloading does not
        ' change what the digest covers.
        Dim doc As New Xml.XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(signed(0)("invContent").ToString())
        Assert.Equal("ENT-1", doc.SelectSingleNode("//InvoiceNo").InnerText)
        ' The signature is looked up by the XML-DSig namespace; the buyer job marks its signature
        ' with Id "buyer".
        Dim sigEl = CType(doc.GetElementsByTagName("Signature", Security.Cryptography.Xml.SignedXml.XmlDsigNamespaceUrl)(0), Xml.XmlElement)
        Assert.Equal("buyer", sigEl.GetAttribute("Id"))
        ' The XML-DSig Signature element defines only an Id attribute, so signDate is dropped
        ' before SignedXml.LoadXml reads the element.
        sigEl.RemoveAttribute("signDate")
        Dim sx As New Security.Cryptography.Xml.SignedXml(doc)
        sx.LoadXml(sigEl)
        ' CheckSignature with no argument uses the key carried in KeyInfo, so this proves the
        ' content was not altered; the KeyName check below ties that key to the buyer tax code.
        Assert.True(sx.CheckSignature())
        Assert.Contains("MST:" & StandIns.BuyerTaxCode, sigEl.GetElementsByTagName("KeyName")(0).InnerText)
    End Sub

    ''' <summary>
    ''' Three bad requests must each be deleted without anything being signed: one written with
    ''' another key, one with seven fields, and one for a tax code with no certificate in the store.
    ''' </summary>
    <Fact>
    Public Sub T1_buyer_request_files_with_a_wrong_key_too_few_fields_or_no_certificate_are_consumed_unsigned()
        ClearBuyerQueue()
        ' One invoice for the certificate-less tax code is queued so that, had the job asked the
        ' web service, it would have been taken; Assert.Single below shows it was left in the
        ' queue.
        env.Web.Enqueue("invoice", New JObject From {{"taxcode", "0109999999"}, {"invName", "NOCERT"}, {"invContent", TT78Invoice("31", "1000")}})
        Dim job As New Sign_Invoice_ByBuyer With {._baseURL = StandIns.BaseURL, ._authenUser = "garlaren", ._authenPassword = "garlaren-pass"}
        Dim dataDir = Path.Combine(StandIns.AppDir, "DATA")
        ' An error copy left from an earlier run would make the existence check below pass on its
        ' own, so it is removed first.
        File.Delete(Path.Combine(dataDir, "error_post_invoice_a_key.log"))

        ' Made with another key: it cannot be read, so an error_ copy is kept and the request removed.
        Dim wrongKey = StandIns.PutRequest("post_invoice_a_key.log", "another-key", "invoice", "A", StandIns.BuyerTaxCode, "S1", "", "127.0.0.1", "sa", "sa")
        ' The unreadable file is deleted, and its content is kept under the same name with an
        ' error_ prefix.
        job.SignInvoice_ByBuyer_v20()
        Assert.False(File.Exists(wrongKey))
        Assert.True(File.Exists(Path.Combine(dataDir, "error_post_invoice_a_key.log")))

        ' Seven fields, and a tax code with no certificate in the store: both removed, the web service is not asked.
        Dim short7 = StandIns.PutRequest("post_invoice_a_short.log", "", "invoice", "A", "0109999999", "S1", "", "127.0.0.1", "sa")
        ' Same fields as a full request but for tax code 0109999999, which has no certificate; the
        ' file above has seven fields because it lacks the password.
        Dim noCert = StandIns.PutRequest("post_invoice_a_nocert.log", "", "invoice", "A", "0109999999", "S1", "", "127.0.0.1", "sa", "sa")
        ' One pass handles both files.
        job.SignInvoice_ByBuyer_v20()
        Assert.False(File.Exists(short7))
        Assert.False(File.Exists(noCert))
        SyncLock env.Web.SyncRoot
            ' The queued NOCERT invoice is still there and nothing was signed, so neither request
            ' reached the web service.
            Assert.Single(env.Web.Queues("invoice"))
            Assert.Empty(env.Web.Signed("invoice"))
        End SyncLock
        ' Emptied again at the end so the unsigned NOCERT invoice is not left for later T1 tests.
        ClearBuyerQueue()
    End Sub

    ''' <summary>
    ''' An unreadable request must still be deleted when its error_ copy already exists, and the
    ''' copy must be replaced rather than the job stopping on the existing file.
    ''' </summary>
    <Fact>
    Public Sub T1_buyer_consumes_an_unreadable_request_whose_error_copy_already_exists()
        Dim wrongKey = StandIns.PutRequest("post_invoice_a_again.log", "another-key", "invoice", "A", StandIns.BuyerTaxCode, "S1", "", "127.0.0.1", "sa", "sa")
        Dim errorCopy = Path.Combine(StandIns.AppDir, "DATA", "error_post_invoice_a_again.log")
        ' The old content is a marker: if the job left the existing copy alone, this text would
        ' still be there.
        File.WriteAllText(errorCopy, "an earlier unreadable request")
        Call New Sign_Invoice_ByBuyer With {._baseURL = StandIns.BaseURL, ._authenUser = "garlaren", ._authenPassword = "garlaren-pass"}.SignInvoice_ByBuyer_v20()
        Assert.False(File.Exists(wrongKey))
        Assert.NotEqual("an earlier unreadable request", File.ReadAllText(errorCopy))
    End Sub

#Region "T2 seller: helpers"
    ''' <summary>
    ''' Cmpn is the MerchantID/CmpnID of the seeded seller company, and NV names the database that
    ''' holds the invoice, request and listening tables.
    ''' </summary>
    Private Const Cmpn As String = "CSELLER"
    Private Const NV As String = "NorsavanNORVARIA"

    Private Shared Sub Exec(db As String, sql As String, ParamArray nameValues As Object())
        StandIns.Query(db, sql, nameValues)
    End Sub

    Private Shared Function SellerSerial() As String
        ' The first certificate listed for the seller tax code. The same serial is registered with
        ' the T-VAN and saved as the token setting, so the job signs with the certificate the
        ' assertions expect.
        Return New SignTokenEx().GetAllTokenOfMerchant(StandIns.SellerTaxCode, False)(0).SerialNumber
    End Function

    ''' <summary>The seller company, its samples (ST: TT78 "1/C25TAA", SM: cash register "1/C25MAA", SK: non-TT78
    ''' "01GTKT0" in the new XML layout), its W.VAN settings, its T-VAN registration of the seller certificate and its saved token setting.</summary>
    Private Sub SeedSeller()
        ' As at the program's start: no registered certificates read yet.
        Funtion.merchantRegisToken = New RegisTokenByMerchant()
        ' Each seed deletes its rows before inserting, so SeedSeller can run at the start of every
        ' T2 test without piling up rows.
        Exec(NV, "delete from NorvaRia_CompanyInfo where MerchantID = @c", "@c", Cmpn)
        Exec(NV, "insert into NorvaRia_CompanyInfo (MerchantID, TaxNumber, MerchantName, FullAddress, CmpnKey) values (@c, @t, N'CONG TY BAN HANG THU NGHIEM', N'1 Duong A, Ha Noi', 'KEYSELLER')",
             "@c", Cmpn, "@t", StandIns.SellerTaxCode)
        Exec(NV, "delete from NorvaRia_Samples_ByCompanyinfo where CmpnID = @c", "@c", Cmpn)
        ' Each entry is "SampleID|SampleName". SK is the only sample seeded with IsTT78 = 0, and
        ' all three get the new-XML-template, code-after and custom-mail flags set to 1.
        For Each s In {"ST|1", "SM|1", "SK|01GTKT0"}
            Exec(NV, "insert into NorvaRia_Samples_ByCompanyinfo (SampleID, CmpnID, SampleName, IsTT78, IsUsingNewXmlTemplate, IsGetCodeAfter, IsCustomSendMail) values (@s, @c, @n, @tt, 1, 1, 1)",
                 "@s", s.Split("|"c)(0), "@c", Cmpn, "@n", s.Split("|"c)(1), "@tt", If(s.StartsWith("SK"), 0, 1))
        Next
        Exec(NV, "delete from norsavanConfigure.dbo.norsavanCompanyInfo where CmpnID = @c", "@c", Cmpn)
        Exec(NV, "insert into norsavanConfigure.dbo.norsavanCompanyInfo (CmpnID, TaxCode, TvanCode, GvanSiteID, GvanTaxCode, TvanTaxCode, BaseDbCn, BaseLink, BaseLinkPortList, MTT_BaseLink, MTT_PortList) " &
             "values (@c, @t, 'W.VAN', 'DA', '0100000009', '0100000008', @db, 'http://127.0.0.1', '8196', 'http://127.0.0.1', '8196')",
             "@c", Cmpn, "@t", StandIns.SellerTaxCode, "@db", Util.EncryptNORSAVAN(StandIns.ConnStr("TVAN_SELLER"), ""))
        ' The token row for REG1 is deleted before its declaration. Together the two rows register
        ' the seller serial under the seller MST; the error test deletes the token row to get
        ' NO_REGIS_CQT.
        Exec("TVAN_SELLER", "delete from TVAN_Declaration_TokenInfo where OID = 'REG1'")
        Exec("TVAN_SELLER", "delete from TVAN_Declaration where OID = 'REG1'")
        Exec("TVAN_SELLER", "insert into TVAN_Declaration (OID, MST) values ('REG1', @t)", "@t", StandIns.SellerTaxCode)
        ' SellerSerial is read from the store on each call, so the registered serial always
        ' matches the certificate the store currently lists first.
        Exec("TVAN_SELLER", "insert into TVAN_Declaration_TokenInfo (OID, Seri) values ('REG1', @s)", "@s", SellerSerial())
        Exec(NV, "delete from Norvaria_TokenSetting where MerchantID = @c", "@c", Cmpn)
        ' The saved token setting of kind 'default' names the same serial as the registration
        ' above.
        Exec(NV, "insert into Norvaria_TokenSetting (MerchantID, Kind, SerialNumber, Source) values (@c, 'default', @s, 'test')", "@c", Cmpn, "@s", SellerSerial())
    End Sub

    ''' <summary>An unsigned invoice (one line of 1000 + 10% VAT) and its queued request.</summary>
    Private Sub SeedInvoice(oid As String, sampleID As String, sign As String, valuExc As String, session As String, Optional invcCode As String = "0000000", Optional signed As Integer = 0)
        ' Each entry is either a table name or "table|key column", and OID is used when no column
        ' is given. For example, "W_Listening|Data2" becomes "delete from W_Listening where Data2
        ' = @o".
        For Each t In {"Norvaria_Invoices", "Norvaria_InvoiceDetails", "Norvaria_Request", "Norvaria_Response", "W_Listening|Data2", "Norvaria_SignedInvc"}
            Exec(NV, "delete from " & t.Split("|"c)(0) & " where " & If(t.Contains("|"), t.Split("|"c)(1), "OID") & " = @o", "@o", oid)
        Next
        ' Amounts: PrdcAmnt 1000, VAT 100 at rate '10', Sum_Amnt 1100, and PrivateCode reuses the
        ' OID. The defaults invcCode "0000000" and signed 0 describe an unnumbered, unsigned
        ' invoice; the cancel and convert tests pass a number and 1.
        Exec(NV, "insert into Norvaria_Invoices (OID, CmpnID, SampleID, InvcCode, InvcSign, InvcDate, Invc_signed, PaymObjcName, PaymTaxInfo, PaymObjcEmail, PrdcAmnt, VAT_Rate, VAT_Amnt, Sum_Amnt, PrivateCode) " &
             "values (@o, @c, @s, @code, @sign, getdate(), @signed, N'NGUOI MUA THU NGHIEM', @b, 'mua@example.com', 1000, '10', 100, 1100, @o)",
             "@o", oid, "@c", Cmpn, "@s", sampleID, "@code", invcCode, "@sign", sign, "@signed", signed, "@b", StandIns.BuyerTaxCode)
        Exec(NV, "insert into Norvaria_InvoiceDetails (OID, SortID, IName, UName, StoreQtty, ItemPrice, PrdcAmnt, vPrdcAmnt, Vat_Rate, Vat_Amnt) values (@o, 1, N'Hang hoa A', N'cai', 1, 1000, 1000, 1000, '10', 100)", "@o", oid)
        ' In these tests ValuExc "0" leads to signing, "5" to conversion and "4" or "6" to
        ' cancellation. SectionID is set to the session that the request file names.
        Exec(NV, "insert into Norvaria_Request (OID, ValuExc, CmpnID, SampleID, SectionID) values (@o, @v, @c, @s, @sess)", "@o", oid, "@v", valuExc, "@c", Cmpn, "@s", sampleID, "@sess", session)
    End Sub

    Private Shared Function Listening(oid As String) As DataRow
        ' Data2 holds the OID field of the request as written, for example "OIDMTT3,OIDMTT4";
        ' ordering by ID descending returns the newest report.
        Dim dt = StandIns.Query(NV, "select Status, Data3 from W_Listening where Data2 = @o order by ID desc", "@o", oid)
        ' Returning Nothing lets tests assert that no report was written.
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0))
    End Function

    Private Shared Function Unzip(content As Byte()) As String
        ' Only the first entry of the archive is read.
        Using zip = Ionic.Zip.ZipFile.Read(New MemoryStream(content)), ms As New MemoryStream()
            zip(0).Extract(ms)
            ' Extract leaves the stream at its end, so it is rewound before reading.
            ms.Position = 0
            Return New StreamReader(ms).ReadToEnd()
        End Using
    End Function

    ''' <summary>Drops the request file and runs the seller job as timer 2 does.</summary>
    Private Shared Function RunSeller(ParamArray fields As String()) As String
        ' Every seller run writes the same file name, so each run must consume its file before the
        ' next call.
        Dim request = StandIns.PutRequest("post_invoice_b_t2.log", "", fields)
        Call New Sign_Invoice_BySeller().Sign_Invoice()
        Return request
    End Function
#End Region

    ''' <summary>
    ''' The happy path: one queued TT78 invoice is numbered, signed, published and sent to the
    ''' T-VAN, and its request is resolved.
    ''' </summary>
    <Fact>
    Public Sub T2_seller_signs_a_queued_TT78_invoice_and_sends_it_to_the_TVAN()
        SeedSeller()
        SeedInvoice("OIDSIGN1", "ST", "C25TAA", "0", "SESS-SIGN")
        ' The eight fields are kind, a key, signer tax code, session, OID list, host, user and
        ' password; the error test drops the password to make a seven-field file.
        Dim request = RunSeller("invoice", "KEY1", StandIns.SellerTaxCode, "SESS-SIGN", "OIDSIGN1", "127.0.0.1", "sa", "sa")

        Assert.False(File.Exists(request))
        Assert.Equal("DONE", Listening("OIDSIGN1")("Status"))
        ' The request row is gone and a response row with IsAgain = 1 has been written.
        Assert.Equal(0, StandIns.Query(NV, "select ID from Norvaria_Request where OID = 'OIDSIGN1'").Rows.Count)
        Assert.Equal(1, StandIns.Query(NV, "select ID from Norvaria_Response where OID = 'OIDSIGN1' and IsAgain = 1").Rows.Count)
        Dim inv = StandIns.Query(NV, "select InvcCode, Invc_signed, MTDiep, MCCQT from Norvaria_Invoices where OID = 'OIDSIGN1'").Rows(0)
        ' InvcCode was seeded as "0000000", so something is left after removing the zeros only if
        ' the job assigned a number.
        Assert.NotEqual("", inv("InvcCode").ToString().Replace("0", ""))
        Assert.True(CBool(inv("Invc_signed")))
        ' The published copy keeps the zip of the signed XML; the seller's signature verifies.
        Dim pub = StandIns.Query("NorsavanControlNORVARIA", "select InvcContent from Norvaria_PublicInvoice where CmpnID = @c and SampleID = 'ST' and InvcCode = @n", "@c", Cmpn, "@n", inv("InvcCode")).Rows(0)
        Dim info = New SignTokenEx().VerifyXMLSignFile_NewXml(Unzip(CType(pub("InvcContent"), Byte())), SignTokenEx.SignParty.SELLER, True)
        Assert.True(info.isValidSign, info.message)
        Assert.Equal(StandIns.SellerTaxCode, info.signTaxNumber)
        ' The T-VAN got a code request (200) for it, and its tax-authority code came back into the invoice.
        Dim msg As Newtonsoft.Json.Linq.JObject
        SyncLock env.Web.SyncRoot
            ' The last message for this OID is taken, since earlier tests can add to the same
            ' list.
            msg = env.Web.Tvan.Last(Function(t) t("OID").ToString() = "OIDSIGN1")
        End SyncLock
        Assert.Equal("200", msg("MLTDiep").ToString())
        Assert.Equal(StandIns.SellerTaxCode, msg("MST").ToString())
        info = New SignTokenEx().VerifyXMLSignFile_NewXml(msg("hdon").ToString(), SignTokenEx.SignParty.SELLER, True)
        Assert.True(info.isValidSign, info.message)
        Assert.Equal(msg("maCQT").ToString(), inv("MCCQT").ToString())
        ' Leading V characters are trimmed on both sides, so only the rest of the message id has
        ' to match.
        Assert.Equal(msg("MTDiep").ToString().TrimStart("V"c), inv("MTDiep").ToString().TrimStart("V"c))
    End Sub

    ''' <summary>
    ''' Two invoices in one request: one with a total of 10^12 to test the amount in words, and one
    ''' with a service charge whose only detail row is a note.
    ''' </summary>
    <Fact>
    Public Sub T2_seller_writes_large_amounts_in_words_and_no_placeholder_rate_on_the_service_charge()
        SeedSeller()
        SeedInvoice("OIDWORDS1", "ST", "C25TAA", "0", "SESS-WORDS")
        SeedInvoice("OIDSVC1", "ST", "C25TAA", "0", "SESS-WORDS")
        ' 1000000000000 is one thousand billion.
        Exec(NV, "update Norvaria_Invoices set Sum_Amnt = 1000000000000 where OID = 'OIDWORDS1'")
        Exec(NV, "update Norvaria_Invoices set Service_Amnt = 50 where OID = 'OIDSVC1'")
        Exec(NV, "update Norvaria_InvoiceDetails set UName = 'NOTE' where OID = 'OIDSVC1'")
        RunSeller("invoice", "KEY9", StandIns.SellerTaxCode, "SESS-WORDS", "OIDWORDS1,OIDSVC1", "127.0.0.1", "sa", "sa")

        ' Looks up the number assigned to an OID, then unzips that invoice's published copy.
        Dim xmlOf = Function(o As String) Unzip(CType(StandIns.Query("NorsavanControlNORVARIA", "select InvcContent from Norvaria_PublicInvoice where CmpnID = @c and SampleID = 'ST' and InvcCode = @n",
                                                                     "@c", Cmpn, "@n", StandIns.Query(NV, "select InvcCode from Norvaria_Invoices where OID = @o", "@o", o).Rows(0)(0)).Rows(0)(0), Byte()))
        ' One thousand billion: the all-zero billions group keeps its "tỷ".
        Assert.Contains("<TgTTTBChu>Một nghìn tỷ đồng.</TgTTTBChu>", xmlOf("OIDWORDS1"))
        ' Only note rows: no row gives a tax rate, so the service charge row has none.
        Dim svc = xmlOf("OIDSVC1")
        Assert.Contains("Phí phục vụ", svc)
        Assert.DoesNotContain("phatht", svc)
    End Sub

    <Fact>
    Public Sub T2_seller_reads_invoice_totals_in_words()
        ' LoadInvoice reads Sum_Amnt in words with these two.
        Dim inv As New EInvoiceEx()
        ' 1100 splits into one thousand and one hundred, joined by "and", with the currency word
        ' first and the suffix argument at the end.
        Assert.Equal("dong One thousand and one hundred and decimals", inv.DOI_SO_CHU_ENG(1100, " decimals", True))
        ' 1.0E+18 is a billion billions, so "tỷ" appears twice.
        Assert.Equal("Một tỷ tỷ đồng.", inv.DocSoTien_Ex(1.0E+18, "VND", "đồng", "", 0))
    End Sub

    ''' <summary>
    ''' A seller tax code listed in excludeMST.txt is signed and reported DONE, but nothing is sent
    ''' to the T-VAN; the invoice's message id is instead recorded in TVAN_Request_Integrate.
    ''' </summary>
    <Fact>
    Public Sub T2_seller_does_not_post_an_excluded_tax_code_and_queues_the_invoice_for_the_TVAN_integration()
        SeedSeller()
        SeedInvoice("OIDEXCL1", "ST", "C25TAA", "0", "SESS-EXCL")
        ' The file is written beside the program, where Windows.Forms.Application.StartupPath
        ' points; a comment line comes first, so the tax code must still be found on the line
        ' after it.
        Dim exclude = Path.Combine(Windows.Forms.Application.StartupPath, "excludeMST.txt")
        File.WriteAllText(exclude, "# not sent to the tax authority" & vbCrLf & StandIns.SellerTaxCode & vbCrLf)
        ' Finally deletes the file even if the run throws, since a leftover file would stop later
        ' tests from posting to the T-VAN.
        Try
            RunSeller("invoice", "KEY8", StandIns.SellerTaxCode, "SESS-EXCL", "OIDEXCL1", "127.0.0.1", "sa", "sa")
        Finally
            File.Delete(exclude)
        End Try
        Assert.Equal("DONE", Listening("OIDEXCL1")("Status"))
        SyncLock env.Web.SyncRoot
            Assert.DoesNotContain(env.Web.Tvan, Function(t) t("OID").ToString() = "OIDEXCL1")
        End SyncLock
        Dim inv = StandIns.Query(NV, "select MTDiep, MCCQT from Norvaria_Invoices where OID = 'OIDEXCL1'").Rows(0)
        ' No tax-authority code comes back when nothing was sent.
        Assert.Equal("", inv("MCCQT").ToString())
        ' The MTDiep stored on the invoice equals the one queued for integration, which links the
        ' two rows.
        Assert.Equal(inv("MTDiep").ToString(), StandIns.Query(NV, "select MTDiep from TVAN_Request_Integrate where OID = 'OIDEXCL1'").Rows(0)(0).ToString())
    End Sub

    ''' <summary>
    ''' One request carries three invoices: ValuExc 6 cancels a TT78 invoice, 5 converts one, and 4
    ''' cancels the non-TT78 SK invoice.
    ''' </summary>
    <Fact>
    Public Sub T2_seller_cancels_and_converts_invoices()
        ' Without its template the re-signing of the non-TT78 invoice fails in a message box: fail here instead.
        Assert.True(File.Exists(Path.Combine(StandIns.AppDir, "NORVARIA", "Template", "einvoice_template_tax.xml")), "NORVARIA/Template is not beside the program")
        SeedSeller()
        SeedInvoice("OIDCANCEL1", "ST", "C25TAA", "6", "SESS-CC", "0000501", 1)
        SeedInvoice("OIDCONVERT1", "ST", "C25TAA", "5", "SESS-CC", "0000502", 1)
        SeedInvoice("OIDCANCEL2", "SK", "AA/25E", "4", "SESS-CC", "0000601", 1)
        ' The range rows for the three numbers are recreated so the job has rows to mark as
        ' cancelled or converted.
        Exec(NV, "delete from Norvaria_Sample_Range where SampleNo in ('0000501', '0000502', '0000601')")
        Exec(NV, "insert into Norvaria_Sample_Range (SampleID, SampleNo) values ('ST', '0000501'), ('ST', '0000502'), ('SK', '0000601')")
        RunSeller("invoice", "KEY3", StandIns.SellerTaxCode, "SESS-CC", "OIDCANCEL1,OIDCONVERT1,OIDCANCEL2", "127.0.0.1", "sa", "sa")

        Dim inv = StandIns.Query(NV, "select OID, Invc_IsDelete, Invc_Convert from Norvaria_Invoices where OID in ('OIDCANCEL1', 'OIDCONVERT1', 'OIDCANCEL2') order by OID")
        ' Rows are ordered by OID: both cancelled invoices are deleted and not converted, and the
        ' converted one is the reverse.
        Assert.Equal({"OIDCANCEL1|True|False", "OIDCANCEL2|True|False", "OIDCONVERT1|False|True"}, inv.Rows.Cast(Of DataRow).Select(Function(r) r("OID") & "|" & CBool(r("Invc_IsDelete")) & "|" & CBool(r("Invc_Convert"))).ToArray())
        Dim rng = StandIns.Query(NV, "select SampleNo, Invc_IsDelete, Invc_DescripDelete, Invc_IsConvert from Norvaria_Sample_Range where SampleNo in ('0000501', '0000502', '0000601') order by SampleNo")
        ' Cancelled numbers get the description "Auto on server", and the converted number gets
        ' only Invc_IsConvert.
        Assert.Equal({"0000501|True|Auto on server|False", "0000502|False||True", "0000601|True|Auto on server|False"}, rng.Rows.Cast(Of DataRow).Select(Function(r) r("SampleNo") & "|" & CBool(r("Invc_IsDelete")) & "|" & r("Invc_DescripDelete") & "|" & CBool(r("Invc_IsConvert"))).ToArray())
        ' The only request row that may remain is the ValuExc '2' one queued for OIDCANCEL2's
        ' mail, which is checked below.
        Assert.Equal(0, StandIns.Query(NV, "select ID from Norvaria_Request where OID in ('OIDCANCEL1', 'OIDCONVERT1', 'OIDCANCEL2') and ValuExc <> '2'").Rows.Count)
        ' Each of the three invoices gets a response row with IsAgain = 1.
        Assert.Equal(3, StandIns.Query(NV, "select ID from Norvaria_Response where OID in ('OIDCANCEL1', 'OIDCONVERT1', 'OIDCANCEL2') and IsAgain = 1").Rows.Count)
        ' The non-TT78 invoice is signed again as cancelled (status 7), and its buyer's mail is queued.
        Dim content = StandIns.Query(NV, "select SignType, InvcContent from Norvaria_SignedInvc where OID = 'OIDCANCEL2'").Rows(0)
        Assert.Equal("cancel", content("SignType"))
        Dim xml = Unzip(CType(content("InvcContent"), Byte()))
        Dim info = New SignTokenEx().VerifyXMLSignFile_NewXml(xml, SignTokenEx.SignParty.SELLER, True)
        Assert.True(info.isValidSign, info.message)
        Assert.Contains("<DLieu>7</DLieu>", xml)
        Assert.Equal(1, StandIns.Query(NV, "select ID from Norvaria_Request where OID = 'OIDCANCEL2' and ValuExc = '2'").Rows.Count)
    End Sub

    ''' <summary>
    ''' Two cash-register invoices with the same MaMTT are sent together in one signed message of
    ''' type 206, and each gets back a code starting "M1-".
    ''' </summary>
    <Fact>
    Public Sub T2_seller_sends_cash_register_invoices_in_one_signed_206_message()
        SeedSeller()
        For Each o In {"OIDMTT1", "OIDMTT2"}
            SeedInvoice(o, "SM", "C25MAA", "0", "SESS-MTT")
            Exec(NV, "update Norvaria_Invoices set MaMTT = 'MTT01' where OID = @o", "@o", o)
        Next
        RunSeller("invoice", "KEY4", StandIns.SellerTaxCode, "SESS-MTT", "OIDMTT1,OIDMTT2", "127.0.0.1", "sa", "sa")

        Dim inv = StandIns.Query(NV, "select MCCQT from Norvaria_Invoices where OID in ('OIDMTT1', 'OIDMTT2') order by OID")
        Assert.All(inv.Rows.Cast(Of DataRow), Sub(r) Assert.StartsWith("M1-", r("MCCQT").ToString()))
        Dim msg As JObject
        SyncLock env.Web.SyncRoot
            msg = env.Web.Tvan.Last(Function(t) t("MLTDiep").ToString() = "206")
        End SyncLock
        Dim doc As New Xml.XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(msg("xmlContent").ToString())
        ' The codes in the message come in the same order as the invoice rows sorted by OID.
        Assert.Equal(inv.Rows.Cast(Of DataRow).Select(Function(r) r("MCCQT").ToString()), doc.SelectNodes("//TDiep/DLieu/HDon/MCCQT").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText))
        Dim sx As New Security.Cryptography.Xml.SignedXml(doc)
        ' The signature is found by local name under CKSNNT, so any namespace prefix matches.
        sx.LoadXml(CType(doc.SelectSingleNode("//TDiep/CKSNNT/*[local-name()='Signature']"), Xml.XmlElement))
        Assert.True(sx.CheckSignature())
        ' The message id from TTChung/MTDiep joins the saved message header to its detail rows,
        ' one for each OID.
        Dim details = StandIns.Query(NV, "select d.OID from TVAN_TDiepHD_MTT m join TVAN_TDiepHD_MTT_Details d on d.MaTDiep = m.MaTDiep where m.MaTDiep = @m order by d.OID", "@m", doc.SelectSingleNode("//TDiep/TTChung/MTDiep").InnerText)
        Assert.Equal({"OIDMTT1", "OIDMTT2"}, details.Rows.Cast(Of DataRow).Select(Function(r) r("OID").ToString()).ToArray())
    End Sub

    ''' <summary>
    ''' When the cash-register link cannot be reached, no codes are stored and the run is reported
    ''' ERROR.
    ''' </summary>
    <Fact>
    Public Sub T2_seller_reports_cash_register_invoices_when_the_TVAN_cannot_be_reached()
        SeedSeller()
        ' The port list is changed from the seeded '8196' to '1' for this company only.
        Exec(NV, "update norsavanConfigure.dbo.norsavanCompanyInfo set MTT_PortList = '1' where CmpnID = @c", "@c", Cmpn)
        For Each o In {"OIDMTT3", "OIDMTT4"}
            SeedInvoice(o, "SM", "C25MAA", "0", "SESS-MTT2")
            Exec(NV, "update Norvaria_Invoices set MaMTT = 'MTT01' where OID = @o", "@o", o)
        Next
        RunSeller("invoice", "KEY9", StandIns.SellerTaxCode, "SESS-MTT2", "OIDMTT3,OIDMTT4", "127.0.0.1", "sa", "sa")

        Dim inv = StandIns.Query(NV, "select MCCQT from Norvaria_Invoices where OID in ('OIDMTT3', 'OIDMTT4')")
        Assert.All(inv.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("", r("MCCQT").ToString()))
        ' The report is keyed by the whole OID field of the request.
        Assert.Equal("ERROR", Listening("OIDMTT3,OIDMTT4")("Status"))
    End Sub

    <Fact>
    Public Sub T2_seller_reports_requests_it_cannot_sign_and_consumes_them()
        SeedSeller()
        SeedInvoice("OIDERR1", "ST", "C25TAA", "0", "SESS-ERR")
        ' Too few fields, and an expired file (written 300 s ago) beside a younger one: removed without a report.
        Dim short7 = RunSeller("invoice", "KEY5", StandIns.SellerTaxCode, "SESS-ERR", "OIDERR1", "127.0.0.1", "sa")
        ' Seven fields (no password): the file is deleted and no W_Listening row is written.
        Assert.False(File.Exists(short7))
        Assert.Null(Listening("OIDERR1"))
        Dim old = StandIns.PutRequest("post_invoice_b_old.log", "", "invoice", "KEY5", StandIns.SellerTaxCode, "SESS-ERR", "OIDERR1", "127.0.0.1", "sa", "sa")
        ' The file is dated 300 seconds back, so it counts as expired beside the younger file
        ' RunSeller writes next.
        File.SetLastWriteTime(old, Now.AddSeconds(-300))
        ' This run deletes the old file without reporting OIDERR1, and reports INVALID for the
        ' unknown OID it names.
        RunSeller("invoice", "KEY5", StandIns.SellerTaxCode, "SESS-ERR", "NOSUCHOID", "127.0.0.1", "sa", "sa")
        Assert.False(File.Exists(old))
        Assert.Equal("INVALID", Listening("NOSUCHOID")("Status"))
        Assert.Null(Listening("OIDERR1"))

        ' No certificate of that tax code in the store.
        Assert.False(File.Exists(RunSeller("invoice", "KEY5", "0109999999", "SESS-ERR", "OIDERR1", "127.0.0.1", "sa", "sa")))
        ' Tax code 0109999999 has no certificate in the store.
        Assert.Equal("NO_TOKEN_FOUND", Listening("OIDERR1")("Status"))
        ' The certificate is not registered with the tax authority (Get_UsingCKS of the T-VAN database).
        Exec("TVAN_SELLER", "delete from TVAN_Declaration_TokenInfo where OID = 'REG1'")
        RunSeller("invoice", "KEY5", StandIns.SellerTaxCode, "SESS-ERR", "OIDERR1", "127.0.0.1", "sa", "sa")
        Assert.Equal("NO_REGIS_CQT", Listening("OIDERR1")("Status"))
        ' No signer tax code.
        Assert.False(File.Exists(RunSeller("invoice", "KEY5", "", "SESS-ERR", "OIDERR1", "127.0.0.1", "sa", "sa")))
        Assert.Equal("MISSING_SIGNER_TAXCODE", Listening("OIDERR1")("Status"))
        ' After every failed run the invoice is still unsigned and its request row is still in
        ' place.
        Assert.False(CBool(StandIns.Query(NV, "select Invc_signed from Norvaria_Invoices where OID = 'OIDERR1'").Rows(0)(0)))
        Assert.Equal(1, StandIns.Query(NV, "select ID from Norvaria_Request where OID = 'OIDERR1'").Rows.Count)
    End Sub

#Region "T2 seller, API mode"
    Private Function SeedApiInvoice(oid As String, session As String, number As String, Optional signed As Boolean = False) As JObject
        ' A TT78 invoice with today's date added as NLap, placed right after SHDon.
        Dim xml = TT78Invoice(number, "1000").Replace("</SHDon>", "</SHDon><NLap>" & Today.ToString("yyyy-MM-dd") & "</NLap>")
        SyncLock env.Web.SyncRoot
            ' Earlier copies of the same OID are removed, and the token list is reset to the
            ' seller certificate alone, so each API test starts from one known token.
            env.Web.Queues("seller").RemoveAll(Function(i) i("oid").ToString() = oid)
            env.Web.Tokens.Clear()
            env.Web.Tokens.Add(New JObject From {{"Seri", SellerSerial()}, {"MST", StandIns.SellerTaxCode}, {"TTChuc", "CA"}, {"TNgay", ""}, {"DNgay", ""}})
        End SyncLock
        ' Enqueue's result is returned so a caller can change the queued item, as the
        ' unreadable-invoice test does.
        Return env.Web.Enqueue("seller", New JObject From {{"oid", oid}, {"keyID", session}, {"invContent", xml}, {"signed", signed}})
    End Function

    Private Function ReportsFor(session As String) As List(Of String)
        SyncLock env.Web.SyncRoot
            ' Returns "status|data" for each report of the session in the order received; ?. skips
            ' reports that have no processName.
            Return env.Web.Reports.Where(Function(r) r("processName")?.ToString() = session).Select(Function(r) r("status").ToString() & "|" & r("data").ToString()).ToList()
        End SyncLock
    End Function

    <Fact>
    Public Sub T2_seller_API_mode_signs_the_session_invoices_through_the_web_service()
        SeedApiInvoice("API-OID1", "SESS-API", "41")
        SeedApiInvoice("API-OID2", "SESS-API", "42")
        ' In API mode the fields after the OID list are "API", user, password, base URL and report
        ' path; "%" as the OID list takes every invoice queued for the session.
        Dim request = RunSeller("invoice", "KEY6", StandIns.SellerTaxCode, "SESS-API", "%", "API", "merchant", "merchant-pass", StandIns.BaseURL, "api/invoice/report_sign")

        Assert.False(File.Exists(request))
        ' Each invoice is reported PENDING and then DONE, in queue order.
        Assert.Equal({"PENDING|API-OID1", "DONE|API-OID1", "PENDING|API-OID2", "DONE|API-OID2"}, ReportsFor("SESS-API"))
        Dim signed As List(Of JObject)
        SyncLock env.Web.SyncRoot
            signed = env.Web.Signed("seller").Where(Function(i) i("oid").ToString().StartsWith("API-OID")).ToList()
        End SyncLock
        Assert.Equal({"API-OID1", "API-OID2"}, signed.Select(Function(i) i("oid").ToString()))
        For Each item In signed
            ' Each signed result names the serial of the certificate used.
            Assert.Equal(SellerSerial(), item("tokenSerial").ToString())
            Dim info = New SignTokenEx().VerifyXMLSignFile_NewXml(item("xml").ToString(), SignTokenEx.SignParty.SELLER, True)
            Assert.True(info.isValidSign, info.message)
            Assert.Equal(StandIns.SellerTaxCode, info.signTaxNumber)
        Next
    End Sub

    <Fact>
    Public Sub T2_seller_API_mode_reports_missing_requests_certificates_and_signed_invoices()
        SeedApiInvoice("API-OID3", "SESS-API2", "43", signed:=True)
        ' A session with nothing queued yields one NOTFOUND report with empty data.
        RunSeller("invoice", "KEY7", StandIns.SellerTaxCode, "SESS-API-EMPTY", "%", "API", "merchant", "merchant-pass", StandIns.BaseURL, "api/invoice/report_sign")
        Assert.Equal({"NOTFOUND|"}, ReportsFor("SESS-API-EMPTY"))
        ' A tax code with no certificate is reported before any invoice is touched.
        RunSeller("invoice", "KEY7", "0109999999", "SESS-API2", "API-OID3", "API", "merchant", "merchant-pass", StandIns.BaseURL, "api/invoice/report_sign")
        Assert.Equal({"TOKEN_NOT_FOUND|"}, ReportsFor("SESS-API2"))
        ' An invoice queued as already signed is reported ERROR with the message INV_SIGNED.
        RunSeller("invoice", "KEY7", StandIns.SellerTaxCode, "SESS-API2", "API-OID3", "API", "merchant", "merchant-pass", StandIns.BaseURL, "api/invoice/report_sign")
        Assert.Equal({"TOKEN_NOT_FOUND|", "PENDING|API-OID3", "ERROR|API-OID3"}, ReportsFor("SESS-API2"))
        SyncLock env.Web.SyncRoot
            Assert.Contains(env.Web.Reports, Function(r) r("status").ToString() = "ERROR" AndAlso r("message").ToString() = "INV_SIGNED")
        End SyncLock
    End Sub

    <Fact>
    Public Sub T2_seller_API_mode_reports_an_unknown_or_unreadable_invoice_and_signs_the_rest()
        ' The queued content is replaced with truncated XML.
        SeedApiInvoice("API-BAD4", "SESS-API3", "44")("invContent") = "<HDon><DLHDon>"
        SeedApiInvoice("API-REST5", "SESS-API3", "45")
        ' Errors on the unknown and the unreadable invoices do not stop the pass: each is reported
        ' in turn, and the last one is signed.
        RunSeller("invoice", "KEY10", StandIns.SellerTaxCode, "SESS-API3", "API-NOSUCH,API-BAD4,API-REST5", "API", "merchant", "merchant-pass", StandIns.BaseURL, "api/invoice/report_sign")
        Assert.Equal({"PENDING|API-NOSUCH", "ERROR|API-NOSUCH", "PENDING|API-BAD4", "ERROR|API-BAD4", "PENDING|API-REST5", "DONE|API-REST5"}, ReportsFor("SESS-API3"))
        SyncLock env.Web.SyncRoot
            Assert.Contains(env.Web.Reports, Function(r) r("processName")?.ToString() = "SESS-API3" AndAlso r("data").ToString() = "API-NOSUCH" AndAlso r("message").ToString() = "GET_XML_FAIL")
        End SyncLock
    End Sub

    <Fact>
    Public Sub T2_seller_API_mode_signs_each_invoice_with_the_certificate_of_its_seller()
        SeedApiInvoice("API-TWO6", "SESS-API4", "46")
        Dim buyerSerial = New SignTokenEx().GetAllTokenOfMerchant(StandIns.BuyerTaxCode, False)(0).SerialNumber
        ' The second invoice names the buyer tax code as its seller, so it must be signed with the
        ' buyer's certificate.
        Dim otherSeller = TT78Invoice("47", "1000").Replace("</SHDon>", "</SHDon><NLap>" & Today.ToString("yyyy-MM-dd") & "</NLap>").Replace(StandIns.SellerTaxCode & "</MST></NBan>", StandIns.BuyerTaxCode & "</MST></NBan>")
        env.Web.Enqueue("seller", New JObject From {{"oid", "API-TWO7"}, {"keyID", "SESS-API4"}, {"invContent", otherSeller}, {"signed", False}})
        SyncLock env.Web.SyncRoot
            ' The buyer certificate is added after SeedApiInvoice reset the list, so both
            ' certificates are offered.
            env.Web.Tokens.Add(New JObject From {{"Seri", buyerSerial}, {"MST", StandIns.BuyerTaxCode}, {"TTChuc", "CA"}, {"TNgay", ""}, {"DNgay", ""}})
        End SyncLock
        RunSeller("invoice", "KEY11", StandIns.SellerTaxCode, "SESS-API4", "API-TWO6,API-TWO7", "API", "merchant", "merchant-pass", StandIns.BaseURL, "api/invoice/report_sign")

        Dim signed As List(Of JObject)
        SyncLock env.Web.SyncRoot
            signed = env.Web.Signed("seller").Where(Function(i) {"API-TWO6", "API-TWO7"}.Contains(i("oid").ToString())).ToList()
        End SyncLock
        ' Both the signer tax numbers and the serials must match each invoice's own seller, in
        ' queue order.
        Assert.Equal({StandIns.SellerTaxCode, StandIns.BuyerTaxCode}, signed.Select(Function(i) New SignTokenEx().VerifyXMLSignFile_NewXml(i("xml").ToString(), SignTokenEx.SignParty.SELLER, True).signTaxNumber))
        Assert.Equal({SellerSerial(), buyerSerial}, signed.Select(Function(i) i("tokenSerial").ToString()))
    End Sub
#End Region
End Class
