' Stand-in for the servers the program's jobs talk to, on 127.0.0.1 (default port 8196):
' - the signing web service ([api] baseURL): /api/invoice/get_request_counter|get_request_sign|
'   post_signed_inv (buyer invoices, and contracts when type = "contract"), /api/bienban/..., the
'   API-mode seller routes get_inv_param|get_token_serial|get_xml_content|set_signed_xml_content,
'   the status reports and the download actions (any other POST, told apart by its JSON fields),
'   and the DKTD "WSDL" calls .../WSDL/wgetdb|wsetdb (NORSAVAN-encrypted T-SQL run on the SQL Server
'   stand-in through System.Data.SqlClient);
' - the T-VAN gateway: .../invoices/postYCCapMa_HDDT|postDLHoaDon_KhongMa|postHD_MTT|
'   postDLTongHop_HDDT|postKBHoaDon_SaiSot|postToKhai and GET .../invoices/TracuuMTDiep;
' - the update server: any other GET is a file under the data folder (sky/<cmpid>/All.zip, the
'   files listed in required_update_out.txt), behind a Basic challenge;
' - the HTML-to-PDF service: POST .../api/Invoices/ConvertHtmlToPDF {Html} -> {bytes};
' - the contract file service (no auth): GET .../api/WSDLFile/getFile?oid= -> {urlfile}, GET of that
'   URL (.../api/WSDLFile/files/<oid>.pdf), POST .../api/WSDLFile/UploadFiles {OID, files: base64 PDF}.
' It holds documents to sign (seeded under /_stub/ or from --data) and keeps what is posted to it.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace WebServiceStub

    Public Class Server
        ''' <summary>Document kinds: invoice (buyer, T1), contract (T3), bienban (T5), seller (T2 API mode).</summary>
        Public Shared ReadOnly Kinds As String() = {"invoice", "contract", "bienban", "seller"}
        Private Shared ReadOnly TvanRoutes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"postYCCapMa_HDDT", "200"}, {"postDLHoaDon_KhongMa", "203"}, {"postHD_MTT", "206"},
            {"postDLTongHop_HDDT", "400"}, {"postKBHoaDon_SaiSot", "300"}, {"postToKhai", "100"}}
        Private Shared ReadOnly MatchKeys As String() = {"taxcode", "sectionid", "invcode", "party", "privateCode"}

        ''' <summary>Lock this while touching the lists below from outside.</summary>
        Public ReadOnly SyncRoot As New Object
        ''' <summary>Documents waiting to be signed, per kind (seller documents stay, flagged "signed").</summary>
        Public ReadOnly Queues As New Dictionary(Of String, List(Of JObject))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Signed documents posted back, per kind (the posted JSON plus "user" and "received").</summary>
        Public ReadOnly Signed As New Dictionary(Of String, List(Of JObject))(StringComparer.OrdinalIgnoreCase)
        Public ReadOnly Reports As New List(Of JObject)
        Public ReadOnly Tvan As New List(Of JObject)
        Public ReadOnly Tokens As New List(Of JObject)
        ''' <summary>Signed invoice files for the download job: {sampleID, invcCode, sampleName, xml}.</summary>
        Public ReadOnly InvFiles As New List(Of JObject)
        Public ReadOnly Xslts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Contract PDFs by OID (seeded under /_stub/contract); an upload replaces the file with the signed one.</summary>
        Public ReadOnly Contracts As New Dictionary(Of String, Byte())(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Accepted Basic user names; empty = any non-empty user.</summary>
        Public ReadOnly Users As New HashSet(Of String)
        Public Property SqlConnectionString As String = "Data Source=127.0.0.1;Initial Catalog=NorsavanTVAN;User Id=sa;Password=sa;"
        Public Property DataDir As String = ""
        Public ReadOnly Property Port As Integer

        Private _listener As TcpListener

        Public Sub New()
            For Each k In Kinds
                Queues(k) = New List(Of JObject) : Signed(k) = New List(Of JObject)
            Next
        End Sub

        ''' <summary>Listens on 127.0.0.1:port (0 = any free port, see Port) and loads dataDir/queue/&lt;kind&gt;/*.json|*.xml and dataDir/tokens.json.</summary>
        Public Sub Start(port As Integer, dataDir As String)
            Me.DataDir = If(dataDir, "")
            LoadDataDir()
            _listener = New TcpListener(IPAddress.Loopback, port)
            _listener.Start()
            _Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
            Dim t As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
            t.Start(_listener)
        End Sub

        Public Sub [Stop]()
            If _listener IsNot Nothing Then _listener.Stop()
            _listener = Nothing
        End Sub

        Private Sub AcceptLoop(state As Object)
            Dim l = CType(state, TcpListener)
            Do
                Dim c As TcpClient
                Try
                    c = l.AcceptTcpClient()
                Catch ex As Exception
                    Return
                End Try
                ThreadPool.QueueUserWorkItem(Sub() Serve(c))
            Loop
        End Sub

        Private Sub Serve(c As TcpClient)
            Try
                Using c
                    c.ReceiveTimeout = 60000
                    Dim s = c.GetStream()
                    Dim r = HttpIO.ReadRequest(s)
                    If r Is Nothing Then Return
                    Dim res As HttpResponse
                    Try
                        res = Handle(r)
                    Catch ex As Exception
                        res = Plain(500, ex.GetType().Name & ": " & ex.Message)
                    End Try
                    Console.WriteLine(Now.ToString("HH:mm:ss") & " " & r.Method & " " & r.Path & " -> " & res.Status)
                    HttpIO.WriteResponse(s, res)
                    c.Client.Shutdown(SocketShutdown.Send)
                End Using
            Catch ex As Exception
                Console.WriteLine("connection: " & ex.Message)
            End Try
        End Sub

        Public Function Enqueue(kind As String, item As JObject) As JObject
            If Not Queues.ContainsKey(kind) Then Throw New ArgumentException("unknown kind " & kind)
            If item("invContent") Is Nothing AndAlso item("xml") IsNot Nothing Then item("invContent") = item("xml") : item.Remove("xml")
            If Str(item, "id") = "" Then item("id") = Guid.NewGuid().ToString("N").Substring(0, 12)
            If kind = "seller" Then
                If Str(item, "oid") = "" Then item("oid") = item("id")
                If item("signed") Is Nothing Then item("signed") = False
                Try
                    Dim x As New XmlDocument : x.LoadXml(Str(item, "invContent"))
                    For Each f In {"invSample|KHMSHDon", "invSign|KHHDon", "invCode|SHDon"}
                        Dim n = x.SelectSingleNode("//HDon/DLHDon/TTChung/" & f.Split("|"c)(1))
                        If Str(item, f.Split("|"c)(0)) = "" AndAlso n IsNot Nothing Then item(f.Split("|"c)(0)) = n.InnerText
                    Next
                Catch ex As XmlException
                    Throw New ArgumentException("seller invContent is not XML: " & ex.Message)
                End Try
            End If
            SyncLock SyncRoot
                Queues(kind).Add(item)
            End SyncLock
            Return item
        End Function

        Private Sub LoadDataDir()
            If DataDir = "" OrElse Not Directory.Exists(DataDir) Then Return
            For Each k In Kinds
                Dim d = Path.Combine(DataDir, "queue", k)
                If Not Directory.Exists(d) Then Continue For
                For Each f In Directory.GetFiles(d).OrderBy(Function(x) x)
                    If f.EndsWith(".json", StringComparison.OrdinalIgnoreCase) Then
                        Dim tok = ParseJ(File.ReadAllText(f))
                        If TypeOf tok Is JObject Then tok = New JArray(tok)
                        For Each o In tok.Children(Of JObject)()
                            Enqueue(k, o)
                        Next
                    ElseIf f.EndsWith(".xml", StringComparison.OrdinalIgnoreCase) Then
                        Dim name = Path.GetFileNameWithoutExtension(f)
                        Enqueue(k, New JObject From {{"invContent", File.ReadAllText(f)}, {"invName", name}, {"invCode", name}, {"oid", name}})
                    End If
                Next
            Next
            Dim tf = Path.Combine(DataDir, "tokens.json")
            If File.Exists(tf) Then Tokens.AddRange(ParseJ(File.ReadAllText(tf)).Children(Of JObject)())
        End Sub

#Region "Routing"

        Private Function Handle(r As HttpRequest) As HttpResponse
            ' Any Transfer-Encoding is answered with 411 here, although HTTP/1.1 allows chunked
            ' bodies; only Content-Length bodies are read.
            If r.Header("Transfer-Encoding") <> "" Then Return Plain(411, "send Content-Length")
            Dim p = r.Path.TrimEnd("/"c)
            Dim lp = p.ToLowerInvariant()
            If lp.StartsWith("/_stub/") Then Return Admin(r, lp.Substring(7))
            If lp.EndsWith("/invoices/converthtmltopdf") Then Return HtmlToPdf(r)
            Dim last = lp.Substring(lp.LastIndexOf("/"c) + 1)
            If lp.EndsWith("/invoices/" & last) AndAlso (last = "tracuumtdiep" OrElse TvanRoutes.ContainsKey(last)) Then
                If last = "tracuumtdiep" Then Return TracuuMTDiep(r)
                Return TvanPost(r, TvanRoutes.Keys.First(Function(k) k.ToLowerInvariant() = last))
            End If
            If lp.EndsWith("/wsdl/wgetdb") OrElse lp.EndsWith("/wsdl/wsetdb") Then Return Wsdl(r, lp.EndsWith("wgetdb"))
            If lp.Contains("/api/wsdlfile/") Then Return ContractFile(r, lp)

            Dim user = BasicUser(r)
            If user Is Nothing Then
                Dim res = Json(Fail("UNAUTHORIZED"), 401)
                res.Headers("WWW-Authenticate") = "Basic realm=""stand-in"""
                Return res
            End If
            If r.Method = "GET" Then Return ServeFile(p)
            If r.Method <> "POST" Then Return Plain(404, "no route " & r.Method & " " & p)

            Dim body As JObject
            Try
                body = ParseJ(r.Text())
            Catch ex As Exception
                Return Json(Fail("INVALID JSON: " & ex.Message), 400)
            End Try

            If lp.EndsWith("/api/invoice/get_request_counter") Then Return Counter(If(Str(body, "type").ToLower() = "contract", "contract", "invoice"), body)
            If lp.EndsWith("/api/invoice/get_request_sign") Then Return RequestSign(If(Str(body, "type").ToLower() = "contract", "contract", "invoice"), body)
            If lp.EndsWith("/api/invoice/post_signed_inv") Then Return PostSigned(If(Str(body, "type").ToLower() = "contract", "contract", "invoice"), body, user)
            If lp.EndsWith("/api/bienban/get_request_counter") Then Return Counter("bienban", body)
            If lp.EndsWith("/api/bienban/get_request_sign") Then Return RequestSign("bienban", body)
            If lp.EndsWith("/api/bienban/post_signed_inv") Then Return PostSigned("bienban", body, user)
            If lp.EndsWith("/api/invoice/get_inv_param") Then Return InvParam(body)
            If lp.EndsWith("/api/invoice/get_token_serial") Then
                SyncLock SyncRoot
                    Return Json(Ok(New JArray(Tokens.Select(Function(t) t.DeepClone()))))
                End SyncLock
            End If
            If lp.EndsWith("/api/invoice/get_xml_content") Then Return XmlContent(body)
            If lp.EndsWith("/api/invoice/set_signed_xml_content") Then Return SetSignedXml(body, user)

            ' Actions named by the request files (reports, download job): told apart by their fields.
            If body("status") IsNot Nothing Then
                Dim rep = CType(body.DeepClone(), JObject)
                rep("path") = p : rep("user") = user : rep("received") = Now.ToString("yyyy-MM-dd HH:mm:ss")
                SyncLock SyncRoot
                    Reports.Add(rep)
                End SyncLock
                Return Json(Ok(Nothing))
            End If
            If body("sampleID") IsNot Nothing AndAlso body("invcCode") IsNot Nothing Then Return SignedInvFile(body)
            If body("sampleID") IsNot Nothing Then
                Dim x As String = Nothing
                SyncLock SyncRoot
                    If Not Xslts.TryGetValue(Str(body, "sampleID"), x) Then Return Json(Fail("XSLT NOT FOUND"))
                End SyncLock
                Return Json(Ok(New JObject From {{"xslt", B64(x)}}))
            End If
            Return Json(Fail("NO ROUTE " & p), 404)
        End Function

#End Region

#Region "Signing web service"

        Private Function Pending(kind As String, req As JObject) As List(Of JObject)
            Return Queues(kind).Where(Function(i) Matches(i, req)).ToList()
        End Function

        Private Function Matches(item As JObject, req As JObject) As Boolean
            For Each k In MatchKeys
                Dim a = Str(item, k), b = Str(req, k)
                If a <> "" AndAlso b <> "" AndAlso Not String.Equals(a, b, StringComparison.OrdinalIgnoreCase) Then Return False
            Next
            Return True
        End Function

        Private Function Counter(kind As String, body As JObject) As HttpResponse
            SyncLock SyncRoot
                Return Json(Ok(New JObject From {{"total", Pending(kind, body).Count}}))
            End SyncLock
        End Function

        ''' <summary>Hands out what waits for the caller (and drops it from the queue); "EMPTY" when dry.</summary>
        Private Function RequestSign(kind As String, body As JObject) As HttpResponse
            Dim items As List(Of JObject)
            SyncLock SyncRoot
                items = Pending(kind, body)
                If kind = "invoice" Then items = items.Take(1).ToList()
                For Each i In items
                    Queues(kind).Remove(i)
                Next
            End SyncLock
            If items.Count = 0 Then Return Json(Fail("EMPTY"))
            Dim one = Function(i As JObject) As JObject
                          Dim name = If(Str(i, "invName") <> "", Str(i, "invName"), If(Str(i, "invCode") <> "", Str(i, "invCode"), Str(i, "id")))
                          Dim party = If(Str(i, "party") <> "", Str(i, "party"), If(Str(body, "party") <> "", Str(body, "party"), "a"))
                          Select Case kind
                              Case "invoice"
                                  Return New JObject From {{"invContent", Str(i, "invContent")}, {"invName", name}}
                              Case "contract"
                                  Return New JObject From {{"invContent", Str(i, "invContent")}, {"invName", name},
                                      {"invCode", If(Str(i, "invCode") <> "", Str(i, "invCode"), name)}, {"party", party},
                                      {"invDate", If(Str(i, "invDate") <> "", Str(i, "invDate"), Now.ToString("yyyy/MM/dd"))}}
                              Case Else
                                  Return New JObject From {{"invContent", Str(i, "invContent")},
                                      {"referenceID", If(Str(i, "referenceID") <> "", Str(i, "referenceID"), Str(i, "id"))},
                                      {"privateCode", If(Str(i, "privateCode") <> "", Str(i, "privateCode"), Str(i, "id"))}, {"party", party}}
                          End Select
                      End Function
            If kind = "invoice" Then Return Json(Ok(one(items(0))))
            Return Json(Ok(New JArray(items.Select(one))))
        End Function

        Private Function PostSigned(kind As String, body As JObject, user As String) As HttpResponse
            If Str(body, "invContent") = "" Then Return Json(Fail("invContent is empty"))
            Keep(kind, body, user)
            Return Json(Ok(Nothing))
        End Function

        Private Sub Keep(kind As String, body As JObject, user As String)
            Dim k = CType(body.DeepClone(), JObject)
            k("user") = user : k("received") = Now.ToString("yyyy-MM-dd HH:mm:ss")
            SyncLock SyncRoot
                Signed(kind).Add(k)
            End SyncLock
        End Sub

        Private Function InvParam(body As JObject) As HttpResponse
            SyncLock SyncRoot
                Dim rows = Queues("seller").Where(Function(i) Not CBool(i("signed")) AndAlso Str(i, "keyID") = Str(body, "keyID"))
                Return Json(Ok(New JArray(rows.Select(Function(i) New JObject From {{"invSample", Str(i, "invSample")}, {"invSign", Str(i, "invSign")}, {"invOID", Str(i, "oid")}}))))
            End SyncLock
        End Function

        Private Function XmlContent(body As JObject) As HttpResponse
            Dim item As JObject
            SyncLock SyncRoot
                item = Queues("seller").FirstOrDefault(Function(i) Str(i, "oid") = Str(body, "invRef"))
            End SyncLock
            If item Is Nothing Then Return Json(Fail("INVOICE NOT FOUND: " & Str(body, "invRef")))
            Dim res = Ok(New JObject From {{"xmlContentBase64", B64(Str(item, "invContent"))}, {"signed", CBool(item("signed"))}})
            res("returnDate") = Now.ToString("yyyy-MM-ddTHH:mm:ss")
            Return Json(res)
        End Function

        Private Function SetSignedXml(body As JObject, user As String) As HttpResponse
            Dim xml As String
            Try
                xml = Encoding.UTF8.GetString(Convert.FromBase64String(Str(body, "xmlContentBase64")))
                Call New XmlDocument().LoadXml(xml)
            Catch ex As Exception
                Return Json(Fail("xmlContentBase64 is not base64 XML: " & ex.Message))
            End Try
            SyncLock SyncRoot
                Dim item = Queues("seller").FirstOrDefault(Function(i) Str(i, "invSample") = Str(body, "invSample") AndAlso Str(i, "invSign") = Str(body, "invSign") AndAlso Str(i, "invCode") = Str(body, "invCode"))
                If item Is Nothing Then Return Json(Fail("INVOICE NOT FOUND: " & Str(body, "invSample") & "/" & Str(body, "invSign") & "/" & Str(body, "invCode")))
                If CBool(item("signed")) Then Return Json(Fail("INV_SIGNED"))
                item("signed") = True : item("invContent") = xml
                Dim k = CType(body.DeepClone(), JObject)
                k("oid") = item("oid") : k("xml") = xml
                Keep("seller", k, user)
            End SyncLock
            Return Json(Ok(Nothing))
        End Function

        Private Function SignedInvFile(body As JObject) As HttpResponse
            Dim f As JObject
            SyncLock SyncRoot
                f = InvFiles.FirstOrDefault(Function(i) Str(i, "sampleID") = Str(body, "sampleID") AndAlso Str(i, "invcCode").TrimStart("0"c) = Str(body, "invcCode").TrimStart("0"c))
            End SyncLock
            If f Is Nothing Then Return Json(Fail("INVOICE NOT FOUND: " & Str(body, "sampleID") & "|" & Str(body, "invcCode")))
            Return Json(Ok(New JObject From {{"sampleName", Str(f, "sampleName")}, {"base64", B64(Str(f, "xml"))}}))
        End Function

        Private Function BasicUser(r As HttpRequest) As String
            Dim h = r.Header("Authorization")
            If Not h.StartsWith("Basic ", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim pair As String
            Try
                pair = Encoding.UTF8.GetString(Convert.FromBase64String(h.Substring(6).Trim()))
            Catch ex As FormatException
                Return Nothing
            End Try
            Dim i = pair.IndexOf(":"c)
            ' An empty user name or an empty password is refused here, although Basic credentials
            ' may carry an empty password.
            If i <= 0 OrElse i = pair.Length - 1 Then Return Nothing
            Dim u = pair.Substring(0, i)
            SyncLock SyncRoot
                If Users.Count > 0 AndAlso Not Users.Contains(u) Then Return Nothing
            End SyncLock
            Return u
        End Function

#End Region

#Region "T-VAN gateway"

        ''' <summary>Keeps a TDiep message under its MTDiep; a code request (200) gets its MCCQT here.</summary>
        Private Function TvanPost(r As HttpRequest, route As String) As HttpResponse
            If r.Method <> "POST" Then Return Plain(404, "POST only")
            Dim body As JObject, x As New XmlDocument With {.PreserveWhitespace = True}
            Try
                body = ParseJ(r.Text())
                x.LoadXml(Str(body, "xmlContent"))
            Catch ex As Exception
                Return Plain(400, "xmlContent is not a TDiep XML: " & ex.Message)
            End Try
            Dim mlt = Str(body, "MLTDiep")
            If mlt <> TvanRoutes(route) Then Return Plain(400, "MLTDiep " & mlt & " does not belong to " & route)
            Dim mtdiep = Node(x, "//TDiep/TTChung/MTDiep")
            If mtdiep = "" Then mtdiep = If(Str(body, "MTDiepVAN") <> "", Str(body, "MTDiepVAN"), Str(body, "OID"))
            If mtdiep = "" Then Return Plain(400, "no MTDiep")
            Dim hdon = x.SelectSingleNode("//TDiep/DLieu/HDon")
            Dim maCQT = ""
            If mlt = "200" AndAlso hdon IsNot Nothing Then
                maCQT = "00" & Guid.NewGuid().ToString("N").ToUpperInvariant()
                Dim m = hdon.SelectSingleNode("MCCQT")
                If m Is Nothing Then
                    m = x.CreateElement("MCCQT")
                    Dim dl = hdon.SelectSingleNode("DLHDon")
                    If dl IsNot Nothing Then hdon.InsertAfter(m, dl) Else hdon.AppendChild(m)
                End If
                m.InnerText = maCQT
            ElseIf mlt = "206" Then
                maCQT = Node(x, "//TDiep/DLieu/HDon/MCCQT")
            End If
            Dim mst = Node(x, "//TDiep/DLieu/HDon/DLHDon/NDHDon/NBan/MST")
            Dim msg As New JObject From {
                {"route", route}, {"MLTDiep", mlt}, {"MTDiep", mtdiep}, {"OID", Str(body, "OID")}, {"TNNT", Str(body, "TNNT")},
                {"MST", If(mst <> "", mst, Node(x, "//TDiep/TTChung/MST"))}, {"maCQT", maCQT},
                {"soHDon", Node(x, "//TDiep/DLieu/HDon/DLHDon/TTChung/SHDon")},
                {"khieuMauHDon", Node(x, "//TDiep/DLieu/HDon/DLHDon/TTChung/KHMSHDon")},
                {"khieuHDon", Node(x, "//TDiep/DLieu/HDon/DLHDon/TTChung/KHHDon")},
                {"hdon", If(hdon Is Nothing, "", hdon.OuterXml)}, {"xmlContent", Str(body, "xmlContent")},
                {"DGiai", Str(body, "DGiai")}, {"MSo", Str(body, "MSo")}, {"received", Now.ToString("yyyy-MM-dd HH:mm:ss")}}
            SyncLock SyncRoot
                Tvan.RemoveAll(Function(t) SameCode(Str(t, "MTDiep"), mtdiep))
                Tvan.Add(msg)
            End SyncLock
            Return Json(New JObject From {{"isSuccess", True}, {"errorMessage", ""}, {"MTDiep", mtdiep}})
        End Function

        Private Function TracuuMTDiep(r As HttpRequest) As HttpResponse
            Dim code = r.Query("MTDiep"), m As JObject
            SyncLock SyncRoot
                m = Tvan.LastOrDefault(Function(t) SameCode(Str(t, "MTDiep"), code))
            End SyncLock
            If m Is Nothing Then Return Plain(404, "MTDiep not found: " & code)
            Return Json(New JObject From {{"maCQT", m("maCQT")}, {"xmlContentBase64", B64(Str(m, "hdon"))}, {"mst", m("MST")},
                                          {"soHDon", m("soHDon")}, {"khieuMauHDon", m("khieuMauHDon")}, {"khieuHDon", m("khieuHDon")}})
        End Function

        Private Shared Function SameCode(a As String, b As String) As Boolean
            Return a <> "" AndAlso String.Equals(a.TrimStart("V"c), b.TrimStart("V"c), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>wgetdb answers the result as DataSet JSON ({"nodata"} row when empty); wsetdb answers "OK". Errors come back as 200 text, which the caller shows.</summary>
        Private Function Wsdl(r As HttpRequest, isGet As Boolean) As HttpResponse
            Dim sql As String
            Try
                sql = Norsavan.Decrypt(r.Query("query").Replace("_", "/").Replace("@", "+"))
                Dim stamp = Norsavan.Decrypt(r.Query("key").Replace("_", "/").Replace("@", "+"))
                DateTime.ParseExact(stamp, "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return Plain(200, "ERROR: bad query/key: " & ex.Message)
            End Try
            Try
                Using cn As New SqlConnection(SqlConnectionString), cmd As New SqlCommand(sql, cn) With {.CommandTimeout = 120}
                    cn.Open()
                    If Not isGet Then
                        cmd.ExecuteNonQuery()
                        Return Plain(200, "OK")
                    End If
                    Dim ds As New DataSet
                    Using da As New SqlDataAdapter(cmd)
                        da.Fill(ds)
                    End Using
                    If ds.Tables.Count = 0 Then ds.Tables.Add(New DataTable("Table"))
                    If ds.Tables(0).Rows.Count = 0 Then
                        ds.Tables(0).Columns.Add("nodata", GetType(String))
                        ds.Tables(0).Rows.Add(ds.Tables(0).NewRow())
                        ds.Tables(0).Rows(0)("nodata") = "nodata"
                    End If
                    Return Json(ParseJ(JsonConvert.SerializeObject(ds)))
                End Using
            Catch ex As Exception
                Return Plain(200, "ERROR: " & ex.Message)
            End Try
        End Function

        ''' <summary>getFile answers where to GET the contract's current PDF; UploadFiles keeps the signed PDF as its current file.</summary>
        Private Function ContractFile(r As HttpRequest, lp As String) As HttpResponse
            Dim oid = r.Query("oid"), pdf As Byte() = Nothing
            If r.Method = "GET" AndAlso lp.Contains("/api/wsdlfile/files/") Then oid = Path.GetFileNameWithoutExtension(r.Path)
            If r.Method = "POST" AndAlso lp.EndsWith("/uploadfiles") Then
                Try
                    Dim body = ParseJ(r.Text())
                    oid = Str(body, "OID")
                    pdf = Convert.FromBase64String(Str(body, "files"))
                Catch ex As Exception
                    Return Json(Fail("INVALID BODY: " & ex.Message), 400)
                End Try
                If pdf.Length < 5 OrElse Encoding.ASCII.GetString(pdf, 0, 5) <> "%PDF-" Then Return Json(Fail("files is not a PDF"), 400)
            ElseIf r.Method <> "GET" Then
                Return Plain(404, "no route " & r.Method & " " & r.Path)
            End If
            SyncLock SyncRoot
                If Not Contracts.ContainsKey(oid) Then Return Json(Fail("CONTRACT NOT FOUND: " & oid), 404)
                If pdf IsNot Nothing Then Contracts(oid) = pdf : Return Json(Ok(Nothing))
                If lp.EndsWith("/getfile") Then Return Json(New JObject From {{"urlfile", "http://" & If(r.Header("Host") <> "", r.Header("Host"), "127.0.0.1:" & Port) & "/api/WSDLFile/files/" & Uri.EscapeDataString(oid) & ".pdf"}})
                If lp.Contains("/api/wsdlfile/files/") Then Return New HttpResponse(200, "application/pdf", Contracts(oid))
            End SyncLock
            Return Plain(404, "no route " & r.Method & " " & r.Path)
        End Function

#End Region

#Region "Update files, HTML to PDF, admin"

        Private Function ServeFile(p As String) As HttpResponse
            If DataDir = "" Then Return Plain(404, "no data folder")
            Dim root = Path.GetFullPath(DataDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim full = Path.GetFullPath(Path.Combine(root, p.Replace("\"c, "/"c).TrimStart("/"c)))
            If Not full.StartsWith(root) OrElse Not File.Exists(full) Then Return Plain(404, "not found: " & p)
            Return New HttpResponse(200, If(full.EndsWith(".zip", StringComparison.OrdinalIgnoreCase), "application/zip", "application/octet-stream"), File.ReadAllBytes(full))
        End Function

        Private Function HtmlToPdf(r As HttpRequest) As HttpResponse
            Dim auth = r.Header("Authorization")
            If Not auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) OrElse auth.Substring(7).Trim() = "" Then
                Dim res = Json(New JObject From {{"message", "UNAUTHORIZED"}}, 401)
                res.Headers("WWW-Authenticate") = "Bearer"
                Return res
            End If
            Dim html As JToken
            Try
                html = ParseJ(r.Text())("Html")
            Catch ex As Exception
                Return Json(New JObject From {{"message", "INVALID JSON: " & ex.Message}}, 400)
            End Try
            If html Is Nothing Then Return Json(New JObject From {{"message", "Html is required"}}, 400)
            Return Json(New JObject From {{"bytes", Convert.ToBase64String(TextPdf.FromHtml(html.ToString()))}})
        End Function

        ''' <summary>/_stub/queue/&lt;kind&gt; (POST a document: JSON fields, or raw XML with fields in the query; GET lists),
        ''' /_stub/signed/&lt;kind&gt;, /_stub/reports, /_stub/tvan, /_stub/tokens (POST array replaces),
        ''' /_stub/invfile?sampleID=&amp;invcCode=&amp;sampleName= and /_stub/xslt?sampleID= (POST raw text),
        ''' /_stub/contract?oid= (POST the PDF; GET its current file), /_stub/reset.</summary>
        Private Function Admin(r As HttpRequest, what As String) As HttpResponse
            Dim parts = what.Split("/"c)
            Dim post = r.Method = "POST"
            Select Case parts(0)
                Case "queue"
                    If parts.Length < 2 OrElse Not Queues.ContainsKey(parts(1)) Then Return Plain(404, "kinds: " & String.Join(", ", Kinds))
                    If Not post Then Return List(Queues(parts(1)))
                    Dim text = r.Text().Trim()
                    Dim items As New List(Of JObject)
                    Try
                        If text.StartsWith("[") Then
                            items.AddRange(ParseJ(text).Children(Of JObject)())
                        ElseIf text.StartsWith("{") Then
                            items.Add(ParseJ(text))
                        Else
                            items.Add(New JObject From {{"invContent", text}})
                        End If
                        Dim added As New JArray
                        For Each i In items
                            For Each q In r.RawQuery.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim k = Uri.UnescapeDataString(q.Split("="c)(0))
                                If i(k) Is Nothing Then i(k) = r.Query(k)
                            Next
                            added.Add(Enqueue(parts(1), i)("id"))
                        Next
                        Return Json(Ok(added))
                    Catch ex As Exception
                        Return Json(Fail(ex.Message), 400)
                    End Try
                Case "signed"
                    If parts.Length < 2 OrElse Not Signed.ContainsKey(parts(1)) Then Return Plain(404, "kinds: " & String.Join(", ", Kinds))
                    Return List(Signed(parts(1)))
                Case "reports" : Return List(Reports)
                Case "tvan" : Return List(Tvan)
                Case "tokens"
                    If post Then
                        Dim arr = ParseJ(r.Text())
                        SyncLock SyncRoot
                            Tokens.Clear() : Tokens.AddRange(arr.Children(Of JObject)())
                        End SyncLock
                    End If
                    Return List(Tokens)
                Case "invfile"
                    If Not post Then Return List(InvFiles)
                    SyncLock SyncRoot
                        InvFiles.Add(New JObject From {{"sampleID", r.Query("sampleID")}, {"invcCode", r.Query("invcCode")}, {"sampleName", r.Query("sampleName")}, {"xml", r.Text()}})
                    End SyncLock
                    Return Json(Ok(Nothing))
                Case "xslt"
                    If Not post Then Return Plain(404, "POST only")
                    SyncLock SyncRoot
                        Xslts(r.Query("sampleID")) = r.Text()
                    End SyncLock
                    Return Json(Ok(Nothing))
                Case "contract"
                    SyncLock SyncRoot
                        If post Then Contracts(r.Query("oid")) = r.Body : Return Json(Ok(Nothing))
                        If Not Contracts.ContainsKey(r.Query("oid")) Then Return Plain(404, "no contract " & r.Query("oid"))
                        Return New HttpResponse(200, "application/pdf", Contracts(r.Query("oid")))
                    End SyncLock
                Case "reset"
                    SyncLock SyncRoot
                        For Each k In Kinds
                            Queues(k).Clear() : Signed(k).Clear()
                        Next
                        Reports.Clear() : Tvan.Clear() : Tokens.Clear() : InvFiles.Clear() : Xslts.Clear() : Contracts.Clear()
                    End SyncLock
                    Return Json(Ok(Nothing))
            End Select
            Return Plain(404, "no admin route " & what)
        End Function

#End Region

#Region "Small helpers"

        Private Function List(items As List(Of JObject)) As HttpResponse
            SyncLock SyncRoot
                Return New HttpResponse(200, "application/json; charset=utf-8", Encoding.UTF8.GetBytes(New JArray(items.Select(Function(i) i.DeepClone())).ToString()))
            End SyncLock
        End Function

        ''' <summary>JSON as sent: date-like strings stay strings.</summary>
        Private Shared Function ParseJ(text As String) As JToken
            Using rd As New JsonTextReader(New StringReader(text)) With {.DateParseHandling = DateParseHandling.None}
                Return JToken.ReadFrom(rd)
            End Using
        End Function

        Private Shared Function Ok(data As JToken) As JObject
            Return New JObject From {{"isSuccess", True}, {"errorMessage", ""}, {"data", If(data, JValue.CreateNull())}}
        End Function

        Private Shared Function Fail(message As String) As JObject
            Return New JObject From {{"isSuccess", False}, {"errorMessage", message}, {"data", JValue.CreateNull()}}
        End Function

        Private Shared Function Json(o As JObject, Optional status As Integer = 200) As HttpResponse
            Return New HttpResponse(status, "application/json; charset=utf-8", Encoding.UTF8.GetBytes(o.ToString(Newtonsoft.Json.Formatting.None)))
        End Function

        Private Shared Function Plain(status As Integer, text As String) As HttpResponse
            Return New HttpResponse(status, "text/plain; charset=utf-8", Encoding.UTF8.GetBytes(text))
        End Function

        Private Shared Function Str(o As JObject, key As String) As String
            Dim t = o.GetValue(key, StringComparison.OrdinalIgnoreCase)
            Return If(t Is Nothing OrElse t.Type = JTokenType.Null, "", t.ToString())
        End Function

        Private Shared Function Node(x As XmlDocument, xpath As String) As String
            Dim n = x.SelectSingleNode(xpath)
            Return If(n Is Nothing, "", n.InnerText)
        End Function

        Private Shared Function B64(text As String) As String
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
        End Function

#End Region

    End Class

End Namespace
