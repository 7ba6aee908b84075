' Contracts (T3, Sign_HopDong_HoaDon) and invoice minutes (T5, SignBienBanHoaDon): the documents the
' web service hands out are signed in the legacy format, confirmed against the control database's
' request table and posted back.
Imports System.Reflection
Imports System.Xml
Imports Newtonsoft.Json.Linq

<Collection("jobs")>
Public Class ContractTests
    Private Const Control As String = "NorsavanControlNORVARIA"
    Private ReadOnly env As StandIns

    Public Sub New(env As StandIns)
        Me.env = env
        SyncLock env.Web.SyncRoot
            For Each k In {"contract", "bienban"}
                env.Web.Queues(k).Clear() : env.Web.Signed(k).Clear()
            Next
        End SyncLock
        ' The minutes job keeps each request as .log.done and drops a later request of the same name.
        Dim dataDir = Path.Combine(StandIns.AppDir, "DATA")
        ' Only leftovers from the minutes job are removed, so a rerun of the T5 test can reuse the
        ' same request name.
        If Directory.Exists(dataDir) Then Array.ForEach(Directory.GetFiles(dataDir, "post_bienban_*.log.done"), AddressOf File.Delete)
    End Sub

    ''' <summary>Runs the job as GarlaRen's timer 3 or 5 does, with the address and eUser/eKey of app.ini (read with GarlaRen._key).</summary>
    Private Shared Sub RunJob(kind As String)
        Dim ini As New MyINI.IniFile()
        ini.Load(Path.Combine(StandIns.AppDir, "app.ini"))
        Dim url = ini.GetKeyValue("api", "baseURL")
        ' The credentials are stored encrypted in app.ini and are decrypted before they are set on
        ' the job, as the timers do.
        Dim user = Util.DecryptNORSAVAN(ini.GetKeyValue("api", "eUser"), "<DECRYPT_KEY>")
        Dim pass = Util.DecryptNORSAVAN(ini.GetKeyValue("api", "eKey"), "<DECRYPT_KEY>")
        If kind = "contract" Then
            ' Call is needed because a statement in VB cannot begin with New. The object is built
            ' and its method runs at once, with an empty company ID.
            Call New Sign_HopDong_HoaDon With {.CmpnID = "", ._baseURL = url, ._authenUserEctr = user, ._authenPasswordEctr = pass}.SignClientContract_v20()
        Else
            Call New SignBienBanHoaDon With {._cmpnID = "", ._baseURL = url, ._authenUserEctr = user, ._authenPasswordEctr = pass}.SignClientBienBan_v20()
        End If
    End Sub

    ''' <summary>The request fields: 8 for a contract, 11 (API user, password, company) for minutes.</summary>
    Private Shared Function Fields(kind As String, taxCode As String, session As String, code As String) As String()
        Dim f = {kind, "a", taxCode, session, code, "127.0.0.1", "sa", "sa"}
        Return If(kind = "contract", f, f.Concat({"api-user", "api-pass", "CMP-T5"}).ToArray())
    End Function

    Private Sub Enqueue(kind As String, taxCode As String, session As String, code As String, Optional invDate As String = "")
        ' The code key differs by kind (invcode for contracts, privateCode for minutes).
        ' invContent is a small XML document whose root receives the appended signature.
        env.Web.Enqueue(kind, New JObject From {{"taxcode", taxCode}, {"sectionid", session}, {If(kind = "contract", "invcode", "privateCode"), code},
                                                {"party", "a"}, {"invDate", invDate}, {"invContent", "<Doc><So>" & code & "</So><NoiDung>Noi dung</NoiDung></Doc>"}})
    End Sub

    Private Shared Sub AddRequestRow(kind As String, code As String, session As String)
        ' The job signs only documents whose code and session match a row here. The other tests
        ' leave this table out to show that a document is then not posted.
        StandIns.Query(Control, If(kind = "contract", "INSERT INTO ECtr_Request_Sign (InvCode, SectionID) VALUES (@c, @s)",
                                   "INSERT INTO EMin_Request_Sign (PrivateCode, SectionID) VALUES (@c, @s)"), "@c", code, "@s", session)
    End Sub

    Private Function Signed(kind As String) As List(Of JObject)
        SyncLock env.Web.SyncRoot
            ' A copy is taken under the lock, so assertions do not run over a list the service may
            ' still change.
            Return env.Web.Signed(kind).ToList()
        End SyncLock
    End Function

    ''' <summary>Checks the legacy signature appended to the root with Norvaria_Check's own verifier (CheckSignInfo, the form not shown).</summary>
    Private Shared Sub AssertLegacySigned(xml As String, signatureId As String, signDate As String, taxCode As String)
        ' Whitespace is preserved so the XML keeps its exact text for verification. It also keeps
        ' LastChild meaning the node actually appended to the root.
        Dim doc As New XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(xml)
        Dim sig = CType(doc.DocumentElement.LastChild, XmlElement)
        Assert.Equal("Signature", sig.LocalName)
        Assert.Equal(signatureId, sig.GetAttribute("Id"))
        Assert.Equal(signDate, sig.GetAttribute("signDate"))
        Dim file = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".xml")
        IO.File.WriteAllText(file, xml)
        Using form As New Norvaria_Check()
            ' CheckSignInfo is not public, so it is reached by reflection and invoked on a form
            ' instance. It receives the temporary file path, the party, the expected tax code and
            ' True.
            Dim check = GetType(Norvaria_Check).GetMethod("CheckSignInfo", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim party = If(signatureId = "buyer", Norvaria_Check.SignOf.BUYER, Norvaria_Check.SignOf.SELLER)
            Dim info = CType(check.Invoke(form, New Object() {file, party, taxCode, True}), SignTokenEx.MySignInfo)
            Assert.True(info.isValidSign, info.message)
            Assert.Equal(taxCode, info.signTaxNumber)
        End Using
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub T3_signs_each_contract_that_has_a_request_row_and_posts_it_back()
        For Each code In {"HD-T3-1", "HD-T3-2"}
            AddRequestRow("contract", code, "S-T3")
            Enqueue("contract", StandIns.BuyerTaxCode, "S-T3", code, "2025/03/15")
        Next
        ' The request has an empty code field, and both enqueued contracts are signed. Each one is
        ' matched by its own request row rather than by the request's code.
        Dim request = StandIns.PutRequest("post_contract_t3.log", "", Fields("contract", StandIns.BuyerTaxCode, "S-T3", ""))

        RunJob("contract")

        Assert.False(File.Exists(request))
        Dim docs = Signed("contract")
        Assert.Equal(2, docs.Count)
        For Each d In docs
            Assert.Equal("garlaren", d("user").ToString())
            Assert.Equal("127.0.0.1|-|sa|-|sa", Util.DecryptNORSAVAN(d("store").ToString()))
            ' The expected signDate is the queued invDate rewritten from year/month/day into the
            ' day/month/year form.
            AssertLegacySigned(d("invContent").ToString(), "buyer", "15/03/2025", StandIns.BuyerTaxCode)
        Next
    End Sub

    <Fact>
    Public Sub T5_signs_the_invoice_minutes_for_party_a_as_seller_and_posts_them_back()
        AddRequestRow("bienban", "BB-T5-1", "S-T5")
        Enqueue("bienban", StandIns.SellerTaxCode, "S-T5", "BB-T5-1")
        Dim request = StandIns.PutRequest("post_bienban_t5.log", "", Fields("bienban", StandIns.SellerTaxCode, "S-T5", "BB-T5-1"))

        RunJob("bienban")

        Assert.False(File.Exists(request))
        ' Unlike the contract job, the minutes job keeps the request under the .done suffix rather
        ' than only deleting it.
        Assert.True(File.Exists(request & ".done"))
        Dim d = Assert.Single(Signed("bienban"))
        Assert.Equal("a", d("party").ToString())
        Assert.Equal("api-user|-|api-pass|-|CMP-T5", Util.DecryptNORSAVAN(d("store").ToString()))
        ' No invDate was queued for the minutes, so the expected signDate is today's date in
        ' day/month/year form.
        AssertLegacySigned(d("invContent").ToString(), "seller", Now.ToString("dd/MM/yyyy"), StandIns.SellerTaxCode)
    End Sub

    ''' <summary>Wrong key, a field short, another type, no certificate for the tax code (and, for minutes, a name already done):
    ''' each request file goes and the web service is never asked.</summary>
    <Theory, InlineData("contract"), InlineData("bienban")>
    Public Sub Bad_requests_are_dropped_before_the_web_service_is_asked(kind As String)
        Enqueue(kind, "", "S-BAD", "")
        Dim ok = Fields(kind, StandIns.SellerTaxCode, "S-BAD", "")
        Dim prefix = "post_" & kind & "_bad_"
        ' Each file breaks one rule. key.log has a different second argument, short.log lacks the
        ' last field, type.log starts with "invoice", and cert.log names a tax code with no
        ' certificate.
        Dim files As New List(Of String) From {
            StandIns.PutRequest(prefix & "key.log", "another key", ok),
            StandIns.PutRequest(prefix & "short.log", "", ok.Take(ok.Length - 1).ToArray()),
            StandIns.PutRequest(prefix & "type.log", "", {"invoice"}.Concat(ok.Skip(1)).ToArray()),
            StandIns.PutRequest(prefix & "cert.log", "", Fields(kind, "0100000009", "S-BAD", ""))}
        If kind = "bienban" Then
            files.Add(StandIns.PutRequest(prefix & "done.log", "", ok))
            ' A matching .done file marks this minutes request as already handled.
            File.WriteAllText(files.Last() & ".done", "")
        End If

        RunJob(kind)

        Assert.All(files, Sub(f) Assert.False(File.Exists(f)))
        ' The one document queued at the start is still there, which shows that no bad request
        ' reached the web service.
        Assert.Single(env.Web.Queues(kind))
        Assert.Empty(Signed(kind))
        ' Both jobs log the unknown-certificate error with the tax code, but only the contract job
        ' wraps it in angle brackets.
        Assert.Contains("Không xác định CKS: " & If(kind = "contract", "<0100000009>", "0100000009"), File.ReadAllText(Util.CreateLogFile(Util.LogType.ERROR)))
    End Sub

    ''' <summary>The first document with no row in the request table ends the batch: neither it nor the rest is posted.</summary>
    <Theory, InlineData("contract"), InlineData("bienban")>
    Public Sub A_document_without_a_request_row_ends_the_batch_unposted(kind As String)
        AddRequestRow(kind, "KNOWN-" & kind, "S-NOROW")
        ' The unknown document is queued first so that it ends the batch before the known one is
        ' reached.
        Enqueue(kind, StandIns.SellerTaxCode, "S-NOROW", "UNKNOWN-" & kind)
        Enqueue(kind, StandIns.SellerTaxCode, "S-NOROW", "KNOWN-" & kind)
        Dim request = StandIns.PutRequest("post_" & kind & "_norow.log", "", Fields(kind, StandIns.SellerTaxCode, "S-NOROW", ""))

        RunJob(kind)

        Assert.False(File.Exists(request))
        Assert.Empty(Signed(kind))
        ' Both queued documents are taken from the service even though neither is signed or
        ' posted.
        Assert.Empty(env.Web.Queues(kind))
    End Sub
End Class
