' Stand-in helpers for the local web stand-in (Server.vb):
' - Norsavan.Decrypt: the NORSAVAN cipher as the WSDL server side reads it (the DKTD wgetdb/wsetdb
'   query and key), written from the project's spec (AES-256-CBC + truncated HMAC-SHA256).
' - TextPdf.FromHtml: the HTML-to-PDF service's work, done plainly: the page's text laid out in
'   Helvetica on A4 pages (accents folded to ASCII, since the base font has no Vietnamese glyphs).
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Namespace WebServiceStub

    Public Module Norsavan
        Private Const DefaultKey As String = "GarlaRen-NORSAVAN"

        Public Function Decrypt(cipherText As String, Optional key As String = "") As String
            Dim keyText = If(String.IsNullOrEmpty(key), DefaultKey, key)
            Dim data = Convert.FromBase64String(cipherText.Trim())
            If data.Length < 48 Then Throw New CryptographicException("NORSAVAN: wrong key or damaged data")
            Dim aesKey, macKey As Byte()
            Using sha = SHA256.Create()
                aesKey = sha.ComputeHash(Encoding.UTF8.GetBytes(keyText))
                macKey = sha.ComputeHash(Encoding.UTF8.GetBytes("mac|" & keyText))
            End Using
            Using h As New HMACSHA256(macKey)
                Dim mac = h.ComputeHash(data, 0, data.Length - 16)
                For i = 0 To 15
                    If mac(i) <> data(data.Length - 16 + i) Then Throw New CryptographicException("NORSAVAN: wrong key or damaged data")
                Next
            End Using
            Using aes As Aes = Aes.Create()
                aes.Mode = CipherMode.CBC : aes.Padding = PaddingMode.PKCS7
                aes.Key = aesKey
                aes.IV = data.Take(16).ToArray()
                Using dec = aes.CreateDecryptor()
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(data, 16, data.Length - 32))
                End Using
            End Using
        End Function
    End Module

    Public Module TextPdf
        Private Const LinesPerPage As Integer = 62, LineChars As Integer = 100

        Public Function FromHtml(html As String) As Byte()
            Dim t = Regex.Replace(html, "<(script|style|head)\b[^>]*>.*?</\1\s*>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            t = Regex.Replace(t, "<br\s*/?>|</(p|div|tr|h[1-6]|li|table)\s*>", vbLf, RegexOptions.IgnoreCase)
            t = Regex.Replace(t, "</t[dh]\s*>", " ", RegexOptions.IgnoreCase)
            t = System.Net.WebUtility.HtmlDecode(Regex.Replace(t, "<[^>]*>", ""))
            Dim lines As New List(Of String)
            For Each raw In t.Split(ChrW(10))
                Dim l = Regex.Replace(Ascii(raw), "\s+", " ").Trim()
                Do While l.Length > LineChars
                    Dim cut = l.LastIndexOf(" "c, LineChars)
                    If cut <= 0 Then cut = LineChars
                    lines.Add(l.Substring(0, cut)) : l = l.Substring(cut).Trim()
                Loop
                If l <> "" Then lines.Add(l)
            Next
            ' objects: 1 catalog, 2 pages, 3 font, then a content stream and a page per page
            Dim objs As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Dim kids As New List(Of String)
            Dim pageCount = Math.Max(1, CInt(Math.Ceiling(lines.Count / LinesPerPage)))
            For p = 0 To pageCount - 1
                Dim c As New StringBuilder("BT /F1 10 Tf 12 TL 40 800 Td ")
                For Each l In lines.Skip(p * LinesPerPage).Take(LinesPerPage)
                    c.Append("(" & l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T* ")
                Next
                c.Append("ET")
                objs.Add("<< /Length " & c.Length & " >>" & vbLf & "stream" & vbLf & c.ToString() & vbLf & "endstream")
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & objs.Count & " 0 R >>")
                kids.Add(objs.Count & " 0 R")
            Next
            objs(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & pageCount & " >>"
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objs.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offsets
                pdf.Append(o.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            Return Encoding.ASCII.GetBytes(pdf.ToString())
        End Function

        Private Function Ascii(s As String) As String
            Dim sb As New StringBuilder
            For Each ch In s.Replace("đ", "d").Replace("Đ", "D").Replace(ChrW(160), " ").Normalize(NormalizationForm.FormD)
                If CharUnicodeInfo.GetUnicodeCategory(ch) = UnicodeCategory.NonSpacingMark Then Continue For
                sb.Append(If(AscW(ch) < 128, ch, "?"c))
            Next
            Return sb.ToString()
        End Function
    End Module

End Namespace
