' The start (the update fetched by DownloadHelper and DownloadOuter) and the tray menu's
' "Kiểm tra hóa đơn" (Norvaria_Check) and "Cấu hình khác" (AppSetting). The forms are made but not
' shown (but for the one whose button opens a dialog): the code behind their buttons is called as the buttons call it.
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml

<Collection("jobs")>
Public Class StartAndMenuTests
    ''' <summary>
    ''' The shared fixture. The update tests add and clear its web server's Users and put files
    ''' under its DataDir.
    ''' </summary>
    Private ReadOnly env As StandIns

    Public Sub New(env As StandIns)
        Me.env = env
    End Sub

    ''' <summary>
    ''' A minimal template that renders two divs, with ids kysoban and kysomua. The Check tests pass
    ''' it as the stylesheet picked beside the XML, so the view depends on no template outside the
    ''' test.
    ''' </summary>
    Private Const ViewXslt As String = "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:template match=""/"">" &
        "<html><body><div id=""kysoban"">seller</div><div id=""kysomua"">buyer</div></body></html></xsl:template></xsl:stylesheet>"

    ''' <summary>
    ''' Each call makes a new folder named with a GUID in "N" form (32 hex digits, no dashes), so
    ''' tests never share or collide with earlier leftovers. Callers delete the folder themselves.
    ''' </summary>
    Private Shared Function NewDir() As String
        Dim d = Path.Combine(Path.GetTempPath(), "garlaren-start-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>Signs file in place with the certificate of taxCode: a TT78 invoice as party, any other document over the node pair.</summary>
    Private Shared Sub Sign(file As String, taxCode As String, party As SignTokenEx.SignParty, Optional signNode As String = "", Optional dataNode As String = "")
        Dim t As New SignTokenEx()
        ' The token's message is the assertion text, so a missing certificate for taxCode shows
        ' why selection failed.
        Assert.True(t.SelectToken_ByTaxcode(taxCode), t.message)
        ' An empty signNode takes the TT78 path, which signs as the given party. Any other value
        ' signs dataNode into the signNode holder. Source and target are the same path, so the
        ' file is overwritten, and a second call adds its signature to the first.
        Assert.True(If(signNode = "", t.SignXmlFile_Tax(file, party, file, Now, ""), t.SignXmlFile_Ex2(file, file, Now, signNode, dataNode, "")), t.message)
    End Sub

    ''' <summary>What Norvaria_Check shows for a file picked in Norvaria_OpenFile (whose OK calls ProcessType).</summary>
    Private Shared Function Check(xmlFile As String, xsltFile As String) As Dictionary(Of String, Object)
        Dim f As New Norvaria_Check()
        Try
            ' Reading Handle creates the form's window handle without showing it, so ProcessType
            ' runs against a form whose controls exist.
            Dim h = f.Handle
            ' ProcessType is private, so it is found with NonPublic|Instance and given the XML and
            ' template paths that the open-file dialog's OK would pass. Any exception it throws
            ' arrives wrapped in TargetInvocationException.
            GetType(Norvaria_Check).GetMethod("ProcessType", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {xmlFile, xsltFile})
            Dim seen As New Dictionary(Of String, Object)
            For Each n In {"lblSignSellerStatus", "lblSellerSignInfo", "lblSignBuyerStatus", "lblBuyerSignInfo"}
                ' Find with searchAllChildren True reaches labels nested in panels. Index 0
                ' assumes each name exists once.
                seen(n) = f.Controls.Find(n, True)(0).Text
            Next
            For Each n In {"_sellSignInfo", "_buyerSignInfo"}
                ' These private fields hold the verification results. They come back as Object,
                ' and callers cast them to MySignInfo.
                seen(n) = GetType(Norvaria_Check).GetField(n, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
            Next
            Return seen
        Finally
            ' The form is disposed even when ProcessType throws, so a failing case leaves no live
            ' form behind.
            f.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub Check_shows_a_signed_invoice_as_valid_a_changed_one_as_invalid_and_an_unsigned_one_as_unsigned()
        Dim dir = NewDir()
        Dim xslt = Path.Combine(dir, "inv.xslt")
        File.WriteAllText(xslt, ViewXslt)
        Dim signed = Path.Combine(dir, "signed.xml"), changed = Path.Combine(dir, "changed.xml"), unsigned = Path.Combine(dir, "unsigned.xml")
        File.WriteAllText(unsigned, InvoiceSigningTests.TT78Invoice("21", "1000000"))
        ' The copy is made before signing, so unsigned.xml stays without any Signature node.
        File.Copy(unsigned, signed)
        Sign(signed, StandIns.SellerTaxCode, SignTokenEx.SignParty.SELLER)
        Sign(signed, StandIns.BuyerTaxCode, SignTokenEx.SignParty.BUYER)
        ' Changing the amount after both signatures only alters signed content. Both seller and
        ' buyer checks must therefore report INVALIDCONTENT, not NOSIGN.
        File.WriteAllText(changed, File.ReadAllText(signed).Replace(">1000000<", ">9000000<"))

        Dim ok = Check(signed, xslt)
        Assert.Equal("CHỮ KÝ HỢP LỆ", ok("lblSignSellerStatus"))
        Assert.Contains("MST: " & StandIns.SellerTaxCode, CStr(ok("lblSellerSignInfo")))
        Assert.Equal("CHỮ KÝ HỢP LỆ", ok("lblSignBuyerStatus"))
        Assert.Contains("MST: " & StandIns.BuyerTaxCode, CStr(ok("lblBuyerSignInfo")))
        Assert.Equal(StandIns.SellerTaxCode, CType(ok("_sellSignInfo"), SignTokenEx.MySignInfo).signTaxNumber)
        Assert.True(File.Exists(Path.Combine(StandIns.AppDir, "html", "invoice.html")))

        Dim bad = Check(changed, xslt)
        Assert.Equal("CHỮ KÝ KHÔNG HỢP LỆ", bad("lblSignSellerStatus"))
        Assert.Equal(SignTokenEx.MySignInfo.ErrType.INVALIDCONTENT, CType(bad("_sellSignInfo"), SignTokenEx.MySignInfo).signErr)
        Assert.Equal(SignTokenEx.MySignInfo.ErrType.INVALIDCONTENT, CType(bad("_buyerSignInfo"), SignTokenEx.MySignInfo).signErr)

        Dim none = Check(unsigned, xslt)
        Assert.Equal("CHỮ KÝ KHÔNG HỢP LỆ", none("lblSignSellerStatus"))
        ' With no signature, the seller info label carries the exact "not found" text instead of
        ' signer details.
        Assert.Equal("Node <Signature> Not Found", none("lblSellerSignInfo"))
        Assert.Equal(SignTokenEx.MySignInfo.ErrType.NOSIGN, CType(none("_sellSignInfo"), SignTokenEx.MySignInfo).signErr)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub Check_reads_a_tax_certificate_a_contract_and_an_old_system_invoice()
        Dim dir = NewDir()
        Dim xslt = Path.Combine(dir, "doc.xslt")
        File.WriteAllText(xslt, ViewXslt)
        ' TNCN certificate: the paying organisation signs under DSCKS/TCTTNhap (as Sign_TNCN does).
        Dim ct = Path.Combine(dir, "ct.xml")
        ' DLCTu, with Id "ktt", is the signed data. DSCKS/TCTTNhap is an empty holder that
        ' receives the paying organisation's signature.
        File.WriteAllText(ct, "<CTu><DLCTu Id=""ktt""><TTChung><KHMSHDon>03/TNCN</KHMSHDon><KHHDon>CT/25E</KHHDon><SHDon>5</SHDon></TTChung><NDCTu><TCTTNhap><MST>" &
                          StandIns.SellerTaxCode & "</MST></TCTTNhap><NNThue><MST>" & StandIns.BuyerTaxCode & "</MST></NNThue></NDCTu></DLCTu><DSCKS><TCTTNhap /></DSCKS></CTu>")
        Sign(ct, StandIns.SellerTaxCode, SignTokenEx.SignParty.SELLER, "//CTu/DSCKS/TCTTNhap", "//CTu/DLCTu")
        Dim seen = Check(ct, xslt)
        Assert.Equal("CHỮ KÝ HỢP LỆ", seen("lblSignSellerStatus"))
        Assert.Contains("MST: " & StandIns.SellerTaxCode, CStr(seen("lblSellerSignInfo")))

        ' Contract (old format): whole-document signatures with Id "seller" and "buyer".
        Dim hd = Path.Combine(dir, "hd.xml")
        Dim doc As New XmlDocument()
        doc.LoadXml("<invoice><content><TaxCode>" & StandIns.SellerTaxCode & "</TaxCode><CusTax>" & StandIns.BuyerTaxCode &
                    "</CusTax><OID>OID-7</OID><ChiCuc>x</ChiCuc></content></invoice>")
        For Each p In {New With {.id = "seller", .tax = StandIns.SellerTaxCode}, New With {.id = "buyer", .tax = StandIns.BuyerTaxCode}}
            Dim t As New SignTokenEx()
            Assert.True(t.SelectToken_ByTaxcode(p.tax), t.message)
            t.SignXmlFile(doc, p.id, True, "")
        Next
        doc.Save(hd)
        seen = Check(hd, xslt)
        Assert.Equal("CHỮ KÝ HỢP LỆ", seen("lblSignSellerStatus"))
        Assert.Equal("CHỮ KÝ HỢP LỆ", seen("lblSignBuyerStatus"))
        Assert.Contains("MST: " & StandIns.BuyerTaxCode, CStr(seen("lblBuyerSignInfo")))

        ' Old system (Invoice/Content) with no template picked: the view shipped beside the program is used.
        Assert.True(File.Exists(Path.Combine(StandIns.AppDir, "NORVARIA", "Template", "dcv_einvoice_template.xslt")), "the template must ship beside GarlaRen.exe")
        Dim dcv = Path.Combine(dir, "dcv.xml")
        File.WriteAllText(dcv, "<Invoice><Content><InvoicePattern>01GTKT0/001</InvoicePattern><SerialNo>AA/17E</SerialNo><InvoiceNo>123</InvoiceNo><Total>777000</Total></Content></Invoice>")
        ' An empty template path stands for "no template picked". The view must then come from the
        ' shipped template, and the result is read from invoice.html.
        Check(dcv, "")
        Dim html = File.ReadAllText(Path.Combine(StandIns.AppDir, "html", "invoice.html"))
        ' The rendered header joins pattern, serial and number with " - ", as in "01GTKT0/001 -
        ' AA/17E - 123".
        Assert.Contains("01GTKT0/001 - AA/17E - 123", html)
        Assert.Contains("777000", html)
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub Check_disposes_the_file_dialog_once_it_is_closed()
        ' A closed dialog left undisposed is disposed later on the finalizer thread, where Mono lays out its owner form and the program ends.
        Dim seen As Form = Nothing
        ' Idle fires once the modal dialog's message loop has nothing to do. The handler records
        ' the open Norvaria_OpenFile and closes it, which ends the modal loop.
        Dim closeDialog As EventHandler = Sub(s, e)
                                              seen = Application.OpenForms.OfType(Of Norvaria_OpenFile)().FirstOrDefault()
                                              seen?.Close()
                                          End Sub
        Using f As New Norvaria_Check()
            f.Show()
            ' DoEvents lets the shown form finish its pending messages before the click.
            Application.DoEvents()
            AddHandler Application.Idle, closeDialog
            Try
                ' The btnView handler opens the dialog modally, so this call returns only after
                ' the Idle handler has closed it.
                CType(f.Controls.Find("btnView", True)(0), Button).PerformClick()
            Finally
                ' Removing the handler in Finally keeps later Application.Idle events in this
                ' process from closing other dialogs.
                RemoveHandler Application.Idle, closeDialog
            End Try
            ' The check comes right after the click returns, so disposal must happen in the
            ' button's code, not later.
            Assert.True(seen.IsDisposed, "the closed dialog is left to the finalizer")
        End Using
    End Sub

    <Fact>
    Public Sub Start_fetches_the_listed_update_files_with_the_update_account_and_only_inside_the_install_folder()
        Dim root = NewDir()
        Directory.CreateDirectory(Path.Combine(root, "bin"))
        ' The served path under DataDir mirrors the relative name in the list,
        ' "bin/start-update.txt".
        Dim served = Path.Combine(env.Web.DataDir, "bin", "start-update.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(served))
        File.WriteAllText(served, "new build 42")
        Dim list = Path.Combine(root, "required_update_out.txt")
        ' The comment line and the empty line must not fail the run: only the one listed file is
        ' fetched, and the call still returns True.
        File.WriteAllLines(list, {"# update", "bin/start-update.txt", ""})
        ' app.ini beside the program holds the update account (U1/P1) that DownloadHelper reads.
        Dim iniPath = Path.Combine(StandIns.AppDir, "app.ini")
        Try
            ' U1/P1 in app.ini decrypt (DES) to the account the update server knows.
            SyncLock env.Web.SyncRoot
                env.Web.Users.Add("garlaren")
            End SyncLock
            Dim dl As New DownloadHelper(iniPath)
            Assert.True(dl.DownloadFileList(list, root), dl.errMessage)
            Assert.Equal("new build 42", File.ReadAllText(Path.Combine(root, "bin", "start-update.txt")))

            Dim escape As New DownloadHelper(iniPath)
            File.WriteAllLines(list, {"../start-escape.txt"})
            ' A path that climbs out of root with "../" must fail the whole list. errMessage must
            ' name the entry, and nothing may be written to root's parent.
            Assert.False(escape.DownloadFileList(list, root))
            Assert.Contains("../start-escape.txt", escape.errMessage)
            Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(root), "start-escape.txt")))

            SyncLock env.Web.SyncRoot
                env.Web.Users.Clear()
                ' With only another name known, the server refuses the account from app.ini, so
                ' the same download that passed above must now fail.
                env.Web.Users.Add("someone-else")
            End SyncLock
            File.WriteAllLines(list, {"bin/start-update.txt"})
            Assert.False(New DownloadHelper(iniPath).DownloadFileList(list, root))
        Finally
            SyncLock env.Web.SyncRoot
                ' Clearing the users in Finally keeps the update account from leaking into other
                ' tests even when an assertion fails.
                env.Web.Users.Clear()
            End SyncLock
            File.Delete(served)
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub Start_fetches_a_listed_update_file_into_a_folder_not_made_yet()
        Dim root = NewDir()
        ' Unlike the test above, root/bin/start-new-folder does not exist yet. The helper must
        ' create the missing folders before writing.
        Dim served = Path.Combine(env.Web.DataDir, "bin", "start-new-folder", "upd.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(served))
        File.WriteAllText(served, "new build 43")
        Dim list = Path.Combine(root, "required_update_out.txt")
        File.WriteAllLines(list, {"bin/start-new-folder/upd.txt"})
        Try
            SyncLock env.Web.SyncRoot
                env.Web.Users.Add("garlaren")
            End SyncLock
            Dim dl As New DownloadHelper(Path.Combine(StandIns.AppDir, "app.ini"))
            Assert.True(dl.DownloadFileList(list, root), dl.errMessage)
            Assert.Equal("new build 43", File.ReadAllText(Path.Combine(root, "bin", "start-new-folder", "upd.txt")))
        Finally
            SyncLock env.Web.SyncRoot
                env.Web.Users.Clear()
            End SyncLock
            File.Delete(served)
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub Start_unpacks_the_update_package_of_the_server_beside_the_program_folder()
        ' DownloadOuter (run by GarlaRen_Load when outer.txt exists) fetches sky/<cmpid>/All.zip into the
        ' folder above the program's and unpacks it there; appName "GarlaRen" is cmpid "selnevik". The server
        ' takes only the update account that app.ini's U1/P1 hold, as DownloadHelper reads it.
        Dim marker = "start-update-" & Guid.NewGuid().ToString("N") & ".txt"
        ' The package sits where the server serves sky/<cmpid>/All.zip, with cmpid "selnevik".
        Dim zipFile = Path.Combine(env.Web.DataDir, "sky", "selnevik", "All.zip")
        Directory.CreateDirectory(Path.GetDirectoryName(zipFile))
        Using z As New Ionic.Zip.ZipFile()
            z.AddEntry(marker, "unpacked")
            z.Save(zipFile)
        End Using
        ' The folder above AppDir is where the package is unpacked. The marker is looked for there
        ' and removed in Finally.
        Dim installRoot = Directory.GetParent(StandIns.AppDir).FullName
        Dim outer = Path.Combine(StandIns.AppDir, "outer.txt")
        ' An empty outer.txt is enough to mark that an outer update is wanted. After a successful
        ' run the file must be gone.
        File.WriteAllText(outer, "")
        Dim form As New Global.GarlaRen.GarlaRen()
        Try
            SyncLock env.Web.SyncRoot
                env.Web.Users.Add("garlaren")
            End SyncLock
            ' The form is only constructed, so GarlaRen_Load never runs. The private DownloadOuter
            ' is called directly through reflection.
            GetType(Global.GarlaRen.GarlaRen).GetMethod("DownloadOuter", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, Nothing)
            Assert.Equal("unpacked", File.ReadAllText(Path.Combine(installRoot, marker)))
            ' After unpacking, the downloaded archive must not remain in the install root.
            Assert.False(File.Exists(Path.Combine(installRoot, "All.zip")))
            Assert.False(File.Exists(outer))
        Finally
            SyncLock env.Web.SyncRoot
                env.Web.Users.Clear()
            End SyncLock
            form.Dispose()
            File.Delete(zipFile)
            File.Delete(outer)
            File.Delete(Path.Combine(installRoot, marker))
        End Try
    End Sub

    <Fact>
    Public Sub Other_setting_saves_the_picked_folder_and_keeps_the_other_keys_of_app_ini()
        Dim iniPath = Path.Combine(StandIns.AppDir, "app.ini")
        ' The exact lines are kept so the line-by-line comparison below can run, and so Finally
        ' can restore app.ini for other tests.
        Dim before = File.ReadAllLines(iniPath)
        Dim picked = NewDir()
        Dim form As New AppSetting()
        Try
            Dim box = form.Controls.Find("txtDownloadStorePath", True)(0)
            Dim ini As New MyINI.IniFile()
            ini.Load(iniPath)
            ' On construction the form fills the box from storePath in the otherCFG section.
            Assert.Equal(ini.GetKeyValue("otherCFG", "storePath"), box.Text)
            box.Text = picked
            ' The save handler is private and is called as the button would call it; it ignores
            ' neither argument in a way this test depends on.
            GetType(AppSetting).GetMethod("btnSave_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {Nothing, EventArgs.Empty})

            Dim after = File.ReadAllLines(iniPath)
            ' Equal line counts and the loop below require that saving rewrites only the storePath
            ' line in place, keeping every other line and its order.
            Assert.Equal(before.Length, after.Length)
            For i = 0 To before.Length - 1
                If before(i).StartsWith("storePath=") Then
                    Assert.Equal("storePath=" & picked, after(i))
                Else
                    Assert.Equal(before(i), after(i))
                End If
            Next
            ' A new form reads the saved value back from app.ini, proving the save reached the
            ' file.
            Using again As New AppSetting()
                Assert.Equal(picked, again.Controls.Find("txtDownloadStorePath", True)(0).Text)
            End Using
        Finally
            form.Dispose()
            File.WriteAllLines(iniPath, before)
            Directory.Delete(picked, True)
        End Try
    End Sub

    <Fact>
    Public Sub Other_setting_link_with_no_folder_set_does_not_end_the_program()
        ' The folder cannot be opened here (no desktop viewer): the click must not throw out of the form.
        Using form As New AppSetting()
            ' An empty folder is the case under test. The link handler gets Nothing for sender and
            ' args, and the test passes only if no exception escapes Invoke.
            form.Controls.Find("txtDownloadStorePath", True)(0).Text = ""
            GetType(AppSetting).GetMethod("LinkLabel1_LinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {Nothing, Nothing})
        End Using
    End Sub
End Class
