' Invoice signing: T1 (the buyer signs the invoices the web service hands out) and T2 (the seller
' signs, SQL and API modes).
Imports Newtonsoft.Json.Linq

<Collection("jobs")>
Public Class InvoiceSigningTests
    Private ReadOnly env As StandIns

    Public Sub New(env As StandIns)
        Me.env = env
    End Sub

    ''' <summary>A tax-format (TT78) invoice with empty seller and buyer signature holders.</summary>
    Friend Shared Function TT78Invoice(number As String, amount As String) As String
        Return "<HDon><DLHDon Id=""data""><TTChung><PBan>2.0.0</PBan><KHMSHDon>1</KHMSHDon><KHHDon>C25TAA</KHHDon><SHDon>" & number &
            "</SHDon></TTChung><NDHDon><NBan><Ten>CONG TY BAN HANG</Ten><MST>" & StandIns.SellerTaxCode & "</MST></NBan><NMua><MST>" & StandIns.BuyerTaxCode &
            "</MST></NMua><TToan><TgTTTBSo>" & amount & "</TgTTTBSo></TToan></NDHDon></DLHDon><DSCKS><NBan /><NMua /></DSCKS></HDon>"
    End Function

    <Fact>
    Public Sub T1_buyer_signs_each_queued_invoice_and_posts_it_back()
        SyncLock env.Web.SyncRoot
            env.Web.Queues("invoice").Clear()
            env.Web.Signed("invoice").Clear()
        End SyncLock
        For Each n In {"11", "12"}
            env.Web.Enqueue("invoice", New JObject From {{"taxcode", StandIns.BuyerTaxCode}, {"sectionid", "S1"}, {"invcode", "INV" & n},
                                                        {"invName", "INV" & n}, {"invContent", TT78Invoice(n, "1000")}})
        Next
        Dim request = StandIns.PutRequest("post_invoice_a_t1.log", "", "invoice", "A", StandIns.BuyerTaxCode, "S1", "", "127.0.0.1", "sa", "sa")

        Dim job As New Sign_Invoice_ByBuyer With {._baseURL = StandIns.BaseURL, ._authenUser = "garlaren", ._authenPassword = "garlaren-pass"}
        job.SignInvoice_ByBuyer_v20()

        Assert.False(File.Exists(request))
        Dim signed As List(Of JObject)
        SyncLock env.Web.SyncRoot
            signed = env.Web.Signed("invoice").ToList()
        End SyncLock
        Assert.Equal(2, signed.Count)
        For Each doc In signed
            Dim info = New SignTokenEx().VerifyXMLSignFile_NewXml(doc("invContent").ToString(), SignTokenEx.SignParty.BUYER, True)
            Assert.True(info.isValidSign, info.message)
            Assert.Equal(StandIns.BuyerTaxCode, info.signTaxNumber)
        Next
    End Sub
End Class
