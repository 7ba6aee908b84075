' Choosing the merchant's certificate: T6 (a select_token request opens the picker, saves the pick
' and answers W_Listening_DoneSelectToken), the signing call that reuses the saved pick, and the
' tray menu's Config token. The picker is modal on the job's thread: the tests answer it through
' its own buttons from the test thread, and every wait is bounded.
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Tests in the same xUnit collection run one after another, so these jobs, pickers and the shared
''' Funtion.selectedTokenSerialNumber are never touched by two tests at once.
''' </summary>
<Collection("jobs")>
Public Class TokenSelectTests
    ''' <summary>
    ''' Every StandIns.Query and ConnStr call in this class uses this database.
    ''' </summary>
    Private Const DB As String = "NorsavanNORVARIA"
    Private ReadOnly env As StandIns

    Public Sub New(env As StandIns)
        Me.env = env
    End Sub

    ''' <summary>
    ''' Takes the first certificate that GetAllTokenOfMerchant finds for the tax code, and fails the
    ''' test with the token's own message when it finds none.
    ''' </summary>
    Private Shared Function CertOf(taxCode As String) As X509Certificate2
        Dim token As New SignTokenEx()
        Dim certs = token.GetAllTokenOfMerchant(taxCode, False)
        Assert.True(certs.Count > 0, "no certificate of " & taxCode & " in the store " & token.message)
        Return certs(0)
    End Function

    ''' <summary>
    ''' Deleting both rows first lets a test be rerun: the merchant starts with one company row and
    ''' no saved certificate setting.
    ''' </summary>
    Private Shared Sub SeedMerchant(merchantID As String, taxCode As String)
        StandIns.Query(DB, "delete from NorvaRia_CompanyInfo where MerchantID = @m; delete from Norvaria_TokenSetting where MerchantID = @m; " &
                       "insert into NorvaRia_CompanyInfo (MerchantID, TaxNumber, MerchantName) values (@m, @t, N'CONG TY THU NGHIEM')", "@m", merchantID, "@t", taxCode)
    End Sub

    ''' <summary>
    ''' Rows(0) throws when the job wrote no SELECTTOKEN answer for the merchant, so a missing
    ''' answer fails the test.
    ''' </summary>
    Private Shared Function Listening(merchantID As String) As DataRow
        Return StandIns.Query(DB, "select SessionID, Status, Data3 from W_Listening where CmpnID = @m and Type = 'SELECTTOKEN'", "@m", merchantID).Rows(0)
    End Function

    ''' <summary>
    ''' Returns Nothing rather than failing when the merchant has no default setting, so tests can
    ''' assert that nothing was saved.
    ''' </summary>
    Private Shared Function SavedSerial(merchantID As String) As String
        Dim dt = StandIns.Query(DB, "select SerialNumber from Norvaria_TokenSetting where MerchantID = @m and Kind = 'default'", "@m", merchantID)
        Return If(dt.Rows.Count = 0, Nothing, CStr(dt.Rows(0)(0)))
    End Function

    ''' <summary>Runs work on a thread of its own (as a timer callback runs) and, when it opens the
    ''' picker, hands the picker to answer on the picker's thread; returns the serials it listed, or
    ''' Nothing when no picker opened. A picker that opens unasked is cancelled and fails the test.</summary>
    Private Shared Function RunWithPicker(work As Action, answer As Action(Of Form)) As List(Of String)
        ' An exception on the worker thread would never reach the test, so it is kept here and
        ' rethrown after the join.
        Dim err As Exception = Nothing
        ' A background thread cannot keep the test process alive if the job hangs.
        Dim t As New Thread(Sub()
                                Try
                                    work()
                                Catch ex As Exception
                                    err = ex
                                End Try
                            End Sub) With {.IsBackground = True}
        t.Start()
        Dim picker As Form = Nothing, listed As List(Of String) = Nothing
        Dim sw = Stopwatch.StartNew()
        ' Polls every 100 ms until a picker shows, the job ends without one, or 30 seconds pass.
        ' The same stopwatch also bounds the wait for the first selected row, so both waits share
        ' one 30-second budget.
        Do While picker Is Nothing AndAlso t.IsAlive AndAlso sw.Elapsed.TotalSeconds < 30
            Thread.Sleep(100)
            ' OpenForms can change on the job's thread while it is being enumerated, which throws
            ' InvalidOperationException; the next pass simply tries again.
            Try
                ' Only a visible picker with a handle can take Invoke calls.
                picker = Application.OpenForms.OfType(Of Norvaria_TokenSelect)().FirstOrDefault(Function(f) f.IsHandleCreated AndAlso f.Visible)
            Catch ex As InvalidOperationException
            End Try
        Loop
        If picker IsNot Nothing Then
            ' The picker has loaded once it has selected its first row.
            Dim list = CType(picker.Controls.Find("lvToken", True)(0), ListView)
            ' The list may only be read on the picker's thread, so each check goes through Invoke.
            Do Until CBool(picker.Invoke(Function() list.SelectedItems.Count > 0)) OrElse sw.Elapsed.TotalSeconds > 30
                Thread.Sleep(100)
            Loop
            picker.Invoke(Sub()
                              ' The sixth column holds the serial number. It is read before the
                              ' answer runs, because the answer may close the form.
                              listed = list.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(5).Text).ToList()
                              ' With no answer given, the picker is cancelled, and the assert
                              ' after the join then fails the test.
                              If answer Is Nothing Then Click(picker, "btnCancel") Else answer(picker)
                          End Sub)
        End If
        ' If the job is still blocked after 30 seconds, BeginInvoke asks the picker's own thread
        ' to close it, so the modal loop can end.
        If Not t.Join(30000) Then
            If picker IsNot Nothing Then picker.BeginInvoke(Sub() picker.Close())
            Assert.True(False, "the job did not finish")
        End If
        ' Wraps the job's exception so the test reports it with its original stack.
        If err IsNot Nothing Then Throw New Exception("the job failed", err)
        Assert.False(picker IsNot Nothing AndAlso answer Is Nothing, "the certificate picker opened")
        Return listed
    End Function

    ''' <summary>
    ''' Find(...)(0) throws when the button is missing. PerformClick behaves like a user click, so
    ''' the form's own handlers run.
    ''' </summary>
    Private Shared Sub Click(picker As Form, button As String)
        CType(picker.Controls.Find(button, True)(0), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Runs one pass of the select-token job, as its timer would, and answers whatever picker it
    ''' opens.
    ''' </summary>
    Private Shared Function RunJob(answer As Action(Of Form)) As List(Of String)
        Return RunWithPicker(Sub()
                                 Dim job As New Sign_SelectTokenSetting With {.CmpnID = ""}
                                 job.SelectTokenSetting()
                             End Sub, answer)
    End Function

    <Fact>
    Public Sub T6_picked_certificate_is_saved_reported_and_used_by_the_next_signing()
        Dim seller = CertOf(StandIns.SellerTaxCode)
        SeedMerchant("MT6", StandIns.SellerTaxCode)
        ' The request file's path comes back, so the test can check that the job consumed the
        ' file.
        Dim request = StandIns.PutRequest("select_token_t6.log", "", "select_token", "O1", "0", StandIns.SellerTaxCode, "MT6", "127.0.0.1", "sa", "sa")

        Dim listed = RunJob(Sub(p) Click(p, "btnOK"))

        ' Assert.Single checks that the picker offered only the merchant's own certificate.
        Assert.Equal(seller.SerialNumber, Assert.Single(listed))
        Assert.False(File.Exists(request))
        Assert.Equal(seller.SerialNumber, SavedSerial("MT6"))
        Dim answer = Listening("MT6")
        Assert.Equal("DONE", answer("Status"))
        Assert.Equal(StandIns.SellerTaxCode, answer("SessionID"))
        ' Data3 joins the subject name, the serial and both validity dates with "(-_-)!". Dates
        ' use a literal T before an hour that has no leading zero.
        Assert.Equal(String.Join("(-_-)!", seller.GetNameInfo(X509NameType.SimpleName, True), seller.SerialNumber,
                                 seller.NotBefore.ToString("dd/MM/yyyy\TH:mm:ss"), seller.NotAfter.ToString("dd/MM/yyyy\TH:mm:ss")), answer("Data3"))

        ' The merchant's next signing takes the saved certificate.
        Dim signer As New SignTokenEx With {.norvariaDBConnStr = StandIns.ConnStr(DB)}
        ' With no picker involved, the signer must find the setting the job saved and sign with
        ' that certificate.
        Assert.True(signer.SelectTokenForMerchant(StandIns.SellerTaxCode, "MT6", False, ""), signer.message)
        Dim doc As New Xml.XmlDocument With {.PreserveWhitespace = True}
        doc.LoadXml(InvoiceSigningTests.TT78Invoice("61", "1000"))
        signer.SignXmlContent(doc, Now, "//HDon/DSCKS/NBan", "//HDon/DLHDon", "", True)
        Dim info = signer.VerifyXMLSignFile_NewXml(doc.OuterXml, SignTokenEx.SignParty.SELLER, True)
        Assert.True(info.isValidSign, info.message)
        Assert.Equal(seller.SerialNumber, info.cert.SerialNumber)
    End Sub

    <Fact>
    Public Sub T6_cancel_unknown_merchant_and_a_serial_outside_the_merchants_set_fail_and_keep_the_setting()
        Dim seller = CertOf(StandIns.SellerTaxCode), buyer = CertOf(StandIns.BuyerTaxCode)
        SeedMerchant("MT6C", StandIns.SellerTaxCode)
        ' The seller's serial is saved first, so each failure below can be checked for leaving it
        ' untouched.
        Call New SignTokenEx().SaveTokenForMerchant("MT6C", StandIns.ConnStr(DB), seller.SerialNumber, seller.Subject, seller.NotAfter, seller.NotBefore, "mosignture")

        ' Cancelled picker.
        StandIns.PutRequest("select_token_t6c.log", "", "select_token", "O2", "0", StandIns.SellerTaxCode, "MT6C", "127.0.0.1", "sa", "sa")
        ' A non-null list shows that the picker opened before it was cancelled.
        Assert.NotNull(RunJob(Sub(p) Click(p, "btnCancel")))
        Assert.Equal("FAIL", Listening("MT6C")("Status"))
        Assert.Equal(seller.SerialNumber, SavedSerial("MT6C"))

        ' The picker hands back a certificate that is not of the merchant's tax code.
        StandIns.PutRequest("select_token_t6c.log", "", "select_token", "O3", "0", StandIns.SellerTaxCode, "MT6C", "127.0.0.1", "sa", "sa")
        RunJob(Sub(p)
                   ' Puts a certificate of the other tax code into the shared selection and closes
                   ' the form without OK. The job must reject it rather than save it.
                   Funtion.selectedTokenSerialNumber = buyer.SerialNumber
                   p.Close()
               End Sub)
        Assert.Equal("FAIL", Listening("MT6C")("Status"))
        Assert.Equal(seller.SerialNumber, SavedSerial("MT6C"))

        ' Unknown merchant: answered without a picker, the request's tax code as the session.
        StandIns.Query(DB, "delete from NorvaRia_CompanyInfo where MerchantID = 'MT6X'")
        StandIns.PutRequest("select_token_t6x.log", "", "select_token", "O4", "0", "0100000009", "MT6X", "127.0.0.1", "sa", "sa")
        ' Nothing means no picker opened; if one had opened, RunWithPicker would cancel it and
        ' fail the test.
        Assert.Null(RunJob(Nothing))
        Dim answer = Listening("MT6X")
        Assert.Equal("FAIL", answer("Status"))
        Assert.Equal("0100000009", answer("SessionID"))
        Assert.Null(SavedSerial("MT6X"))
    End Sub

    <Fact>
    Public Sub Saved_setting_is_used_only_when_its_certificate_is_of_the_merchants_tax_code()
        Dim seller = CertOf(StandIns.SellerTaxCode), buyer = CertOf(StandIns.BuyerTaxCode)
        Dim connStr = StandIns.ConnStr(DB)
        Dim token As New SignTokenEx With {.norvariaDBConnStr = connStr}
        ' The merchant has no company row here; only the buyer's certificate is saved as its
        ' default.
        token.SaveTokenForMerchant("MT6S", connStr, buyer.SerialNumber, buyer.Subject, buyer.NotAfter, buyer.NotBefore, "mosignture")

        Dim setting = token.getTokenSetting("MT6S", connStr, "default")
        ' The preconfigured setting is accepted only when its serial is among the certificates
        ' passed in.
        Assert.True(token.GetToken_ByPreConfig(setting, token.GetAllTokenOfMerchant(StandIns.BuyerTaxCode, False), False), token.message)
        Assert.Equal(buyer.SerialNumber, token.GetSerialNumber())
        ' The seller path opens the picker when this fails; the signing call falls back to the tax code's certificate.
        Assert.False(token.GetToken_ByPreConfig(setting, token.GetAllTokenOfMerchant(StandIns.SellerTaxCode, False), False))
        ' SelectTokenForMerchant does not fail on the mismatched setting; it ends up holding the
        ' seller's certificate.
        Assert.True(token.SelectTokenForMerchant(StandIns.SellerTaxCode, "MT6S", False, ""), token.message)
        Assert.Equal(seller.SerialNumber, token.GetSerialNumber())

        Assert.Null(token.getTokenSetting("MT6-NONE", connStr, "default"))
        ' Fails when no certificate is found for this tax code, and the message says so.
        Assert.False(token.SelectTokenForMerchant("0100000003", "MT6S", False, ""))
        Assert.StartsWith("NO_TOKEN_FOUND", token.message)
    End Sub

    <Fact>
    Public Sub Config_token_menu_lists_every_certificate_of_the_store()
        Dim listed = RunWithPicker(Sub()
                                       ' The menu item is non-public, so reflection reaches it on
                                       ' a new main form; Using disposes the form once the click
                                       ' returns.
                                       Using main As New Global.GarlaRen.GarlaRen()
                                           CType(GetType(Global.GarlaRen.GarlaRen).GetProperty("mnuConfigToken", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(main), ToolStripItem).PerformClick()
                                       End Using
                                   End Sub, Sub(p) Click(p, "btnCancel"))
        Assert.NotNull(listed)
        ' Unlike the job's picker, this one is not limited to one tax code, so certificates of
        ' both parties appear.
        Assert.Contains(CertOf(StandIns.SellerTaxCode).SerialNumber, listed)
        Assert.Contains(CertOf(StandIns.BuyerTaxCode).SerialNumber, listed)
        ' Cancelling the menu's picker leaves the shared selection empty.
        Assert.Equal("", Funtion.selectedTokenSerialNumber)
    End Sub
End Class
