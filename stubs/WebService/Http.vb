' Stand-in plumbing: a plain HTTP/1.1 reader and writer over a TcpListener socket, used by the local
' stand-in for the signing web service, the T-VAN gateway, the update server and the HTML-to-PDF
' service (Server.vb). One request per connection ("Connection: close"); request lines of any length
' (the DKTD wsetdb call puts a whole signed XML in its URL).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Namespace WebServiceStub

    Public Class HttpRequest
        Public Method As String = ""
        Public Path As String = ""
        Public RawQuery As String = ""
        Public Headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Body As Byte() = {}

        Public Function Header(name As String) As String
            Dim v As String = Nothing
            Return If(Headers.TryGetValue(name, v), v, "")
        End Function

        Public Function Text() As String
            Return Encoding.UTF8.GetString(Body)
        End Function

        ''' <summary>Query value, percent-decoded only ('+' stays '+', as the WSDL caller sends it).</summary>
        Public Function Query(name As String) As String
            For Each part In RawQuery.Split("&"c)
                Dim i = part.IndexOf("="c)
                Dim k = If(i < 0, part, part.Substring(0, i))
                If String.Equals(Uri.UnescapeDataString(k), name, StringComparison.OrdinalIgnoreCase) Then
                    Return If(i < 0, "", Uri.UnescapeDataString(part.Substring(i + 1)))
                End If
            Next
            Return ""
        End Function
    End Class

    Public Class HttpResponse
        Public Status As Integer = 200
        Public ContentType As String = "application/json; charset=utf-8"
        Public Body As Byte() = {}
        Public Headers As New Dictionary(Of String, String)

        Public Sub New(status As Integer, contentType As String, body As Byte())
            Me.Status = status : Me.ContentType = contentType : Me.Body = body
        End Sub
    End Class

    Public Module HttpIO
        Private Const MaxHead As Integer = 64 * 1024 * 1024

        ''' <summary>Reads one request; Nothing when the peer closed or sent garbage.</summary>
        Public Function ReadRequest(s As NetworkStream) As HttpRequest
            Dim buf As New MemoryStream, chunk(16383) As Byte, headEnd As Integer = -1
            Do While headEnd < 0
                Dim n = s.Read(chunk, 0, chunk.Length)
                If n <= 0 Then Return Nothing
                buf.Write(chunk, 0, n)
                headEnd = FindHeadEnd(buf.GetBuffer(), CInt(buf.Length))
                If buf.Length > MaxHead Then Return Nothing
            Loop
            Dim all = buf.GetBuffer()
            Dim lines = Encoding.UTF8.GetString(all, 0, headEnd).Split(New String() {vbCrLf}, StringSplitOptions.None)
            Dim first = lines(0).Split(" "c)
            If first.Length < 2 Then Return Nothing
            Dim r As New HttpRequest With {.Method = first(0).ToUpperInvariant()}
            Dim target = first(1), q = target.IndexOf("?"c)
            r.Path = Uri.UnescapeDataString(If(q < 0, target, target.Substring(0, q)))
            r.RawQuery = If(q < 0, "", target.Substring(q + 1))
            For i = 1 To lines.Length - 1
                Dim c = lines(i).IndexOf(":"c)
                If c > 0 Then r.Headers(lines(i).Substring(0, c).Trim()) = lines(i).Substring(c + 1).Trim()
            Next
            Dim length As Integer = 0
            ' The body length comes only from Content-Length. A chunked body, which HTTP/1.1
            ' allows, is not decoded here, and a request without that header is read with an empty
            ' body.
            Integer.TryParse(r.Header("Content-Length"), length)
            Dim have = CInt(buf.Length) - (headEnd + 4)
            If length > have AndAlso r.Header("Expect").ToLowerInvariant() = "100-continue" Then
                Dim cont = Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                s.Write(cont, 0, cont.Length)
            End If
            Dim body(Math.Max(length, 0) - 1) As Byte
            Array.Copy(all, headEnd + 4, body, 0, Math.Min(have, length))
            Dim got = Math.Min(have, length)
            Do While got < length
                Dim n = s.Read(body, got, length - got)
                If n <= 0 Then Return Nothing
                got += n
            Loop
            r.Body = body
            Return r
        End Function

        Private Function FindHeadEnd(b As Byte(), len As Integer) As Integer
            For i = 0 To len - 4
                If b(i) = 13 AndAlso b(i + 1) = 10 AndAlso b(i + 2) = 13 AndAlso b(i + 3) = 10 Then Return i
            Next
            Return -1
        End Function

        Public Sub WriteResponse(s As NetworkStream, res As HttpResponse)
            Dim head As New StringBuilder
            head.Append("HTTP/1.1 " & res.Status & " " & Reason(res.Status) & vbCrLf)
            head.Append("Content-Type: " & res.ContentType & vbCrLf)
            head.Append("Content-Length: " & res.Body.Length & vbCrLf)
            head.Append("Connection: close" & vbCrLf)
            For Each h In res.Headers
                head.Append(h.Key & ": " & h.Value & vbCrLf)
            Next
            head.Append(vbCrLf)
            Dim hb = Encoding.ASCII.GetBytes(head.ToString())
            s.Write(hb, 0, hb.Length)
            s.Write(res.Body, 0, res.Body.Length)
            s.Flush()
        End Sub

        ''' <summary>
        ''' Codes not listed here, 500 among them, go out with the reason phrase "Error" rather than
        ''' the standard phrase for that code.
        ''' </summary>
        Private Function Reason(status As Integer) As String
            Select Case status
                Case 200 : Return "OK"
                Case 400 : Return "Bad Request"
                Case 401 : Return "Unauthorized"
                Case 404 : Return "Not Found"
                Case 411 : Return "Length Required"
                Case Else : Return "Error"
            End Select
        End Function
    End Module

End Namespace
