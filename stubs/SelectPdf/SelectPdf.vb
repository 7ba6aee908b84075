' Stand-in for SelectPdf (the Select.HtmlToPdf package, namespaces SelectPdf and Select.Pdf), which no registry here
' serves. It holds only the names the program uses. Real work through PDFsharp 6.2.4: PdfDocument opens, merges
' (Append copies the pages at once) and saves PDFs; HtmlToPdf does not lay HTML out like a browser: it writes the
' page's text (tags stripped, entities decoded) onto A4 pages in DejaVu Sans (Debian fonts-dejavu-core), wrapping
' lines and adding pages as needed. The whole font file is embedded: PDFsharp's subset drops the parts of DejaVu's
' stacked Vietnamese accents (ễ, ố, ổ, ...). The types used only by code nothing calls exist so that it compiles and throw
' NotSupportedException.
Imports System.Drawing
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf.IO

Namespace [Select].Pdf
    ''' <summary>Only here so that "Imports [Select].Pdf" names an existing namespace.</summary>
    Public NotInheritable Class SelectPdfNamespace
    End Class
End Namespace

Namespace SelectPdf

    Public NotInheritable Class GlobalProperties
        Public Shared Property LicenseKey As String
    End Class

    Public Enum PdfPageSize
        A4
    End Enum

    Public Enum PdfPageOrientation
        Portrait
    End Enum

    Public Class HtmlToPdfOptions
        Public Property PdfPageSize As PdfPageSize = PdfPageSize.A4
        Public Property PdfPageOrientation As PdfPageOrientation = PdfPageOrientation.Portrait
        Public Property WebPageWidth As Integer = 1024
        Public Property MarginTop As Integer
        Public Property MarginLeft As Integer
        Public Property MarginRight As Integer
        Public Property MarginBottom As Integer
        Public Property DisplayHeader As Boolean
        Public Property DisplayFooter As Boolean
    End Class

    Public Class HtmlToPdf
        Public ReadOnly Property Options As New HtmlToPdfOptions

        Public Function ConvertHtmlString(htmlString As String) As PdfDocument
            PdfFonts.EnsureResolver()
            Dim text = If(htmlString, "")
            text = Regex.Replace(text, "<(script|style|head)[^>]*>.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            text = Regex.Replace(text, "<!--.*?-->", "", RegexOptions.Singleline)
            text = Regex.Replace(text, "\s+", " ")
            text = Regex.Replace(text, "<(br|/p|/div|/tr|/li|/h[1-6]|/table|hr)\b[^>]*>", vbLf, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "</t[dh]\s*>", "  ", RegexOptions.IgnoreCase)
            text = WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", ""))

            Dim doc As New PdfSharp.Pdf.PdfDocument()
            Dim font As New XFont(PdfFonts.Family, 10, XFontStyleEx.Regular, New XPdfFontOptions(PdfSharp.Pdf.PdfFontEncoding.Unicode, PdfSharp.Pdf.PdfFontEmbedding.EmbedCompleteFontFile))
            Dim gfx As XGraphics = Nothing, y As Double = 0, lineHeight = font.GetHeight()
            ' Options.PdfPageSize and Options.PdfPageOrientation are never read here, so every
            ' page is A4 portrait, whereas SelectPdf sizes and turns its pages by them.
            ' WebPageWidth, DisplayHeader and DisplayFooter are also ignored.
            Dim pageW = XUnit.FromMillimeter(210).Point, pageH = XUnit.FromMillimeter(297).Point
            Dim width = pageW - Options.MarginLeft - Options.MarginRight
            For Each para In text.Split(ChrW(10))
                para = Regex.Replace(para.Replace(ChrW(160), " "), " {2,}", "  ").Trim()
                If para = "" Then Continue For
                For Each line In WrapLine(para, width, gfx, font)
                    If gfx Is Nothing OrElse y + lineHeight > pageH - Options.MarginBottom Then
                        If gfx IsNot Nothing Then gfx.Dispose()
                        Dim page = doc.AddPage()
                        page.Width = XUnit.FromPoint(pageW) : page.Height = XUnit.FromPoint(pageH)
                        gfx = XGraphics.FromPdfPage(page)
                        y = Options.MarginTop
                    End If
                    gfx.DrawString(line, font, XBrushes.Black, New XPoint(Options.MarginLeft, y + lineHeight * 0.8))
                    y += lineHeight
                Next
            Next
            If gfx IsNot Nothing Then gfx.Dispose() Else doc.AddPage()
            Return New PdfDocument(doc)
        End Function

        Public Function ConvertUrl(url As String) As PdfDocument
            Using wc As New WebClient With {.Encoding = System.Text.Encoding.UTF8}
                Return ConvertHtmlString(wc.DownloadString(url))
            End Using
        End Function

        ' Splits one paragraph into lines no wider than width; gfx may still be Nothing before the first page.
        Private Shared Function WrapLine(para As String, width As Double, gfx As XGraphics, font As XFont) As List(Of String)
            Dim lines As New List(Of String), cur = ""
            Dim measure = If(gfx, XGraphics.CreateMeasureContext(New XSize(width, 1000), XGraphicsUnit.Point, XPageDirection.Downwards))
            For Each word In para.Split(" "c)
                Dim tryLine = If(cur = "", word, cur & " " & word)
                If cur <> "" AndAlso measure.MeasureString(tryLine, font).Width > width Then
                    lines.Add(cur) : cur = word
                Else
                    cur = tryLine
                End If
                ' A word wider than the line is cut where it reaches the edge.
                While cur.Length > 1 AndAlso measure.MeasureString(cur, font).Width > width
                    Dim n = Math.Max(1, CInt(cur.Length * width / measure.MeasureString(cur, font).Width))
                    While n > 1 AndAlso measure.MeasureString(cur.Substring(0, n), font).Width > width
                        n -= 1
                    End While
                    lines.Add(cur.Substring(0, n)) : cur = cur.Substring(n)
                End While
            Next
            lines.Add(cur)
            Return lines
        End Function
    End Class

    Public Class PdfDocument
        Private ReadOnly _doc As PdfSharp.Pdf.PdfDocument
        Private ReadOnly _imported As Boolean

        Public Sub New()
            PdfFonts.EnsureResolver()
            _doc = New PdfSharp.Pdf.PdfDocument()
        End Sub

        Public Sub New(fileName As String)
            PdfFonts.EnsureResolver()
            _doc = PdfReader.Open(fileName, PdfDocumentOpenMode.Import)
            _imported = True
        End Sub

        Friend Sub New(doc As PdfSharp.Pdf.PdfDocument)
            _doc = doc
        End Sub

        Public ReadOnly Property Pages As List(Of PdfPage)
            Get
                ' Each read builds a new list of new wrappers around PDFsharp's pages, so adding
                ' to or removing from the returned list leaves the document unchanged, unlike
                ' SelectPdf's page collection.
                Return _doc.Pages.Cast(Of PdfSharp.Pdf.PdfPage).Select(Function(p) New PdfPage(p)).ToList()
            End Get
        End Property

        ''' <summary>Copies every page of doc to the end of this document now, so doc may be closed at once.</summary>
        Public Sub Append(doc As PdfDocument)
            Dim src = If(doc._imported, doc._doc, PdfReader.Open(New MemoryStream(doc.Save()), PdfDocumentOpenMode.Import))
            For Each p As PdfSharp.Pdf.PdfPage In src.Pages
                _doc.AddPage(p)
            Next
        End Sub

        Public Function Save() As Byte()
            Using ms As New MemoryStream()
                _doc.Save(ms, False)
                Return ms.ToArray()
            End Using
        End Function

        Public Sub Save(fileName As String)
            _doc.Save(fileName)
        End Sub

        Public Sub Close()
            If _doc IsNot Nothing Then _doc.Close()
        End Sub

        Public Function AddTemplate(bounds As RectangleF) As PdfTemplate
            Throw New NotSupportedException("PdfDocument.AddTemplate")
        End Function
    End Class

    Public Class PdfPage
        Private ReadOnly _page As PdfSharp.Pdf.PdfPage
        Friend Sub New(page As PdfSharp.Pdf.PdfPage)
            _page = page
        End Sub
        Public ReadOnly Property ClientRectangle As RectangleF
            Get
                Return New RectangleF(0, 0, CSng(_page.Width.Point), CSng(_page.Height.Point))
            End Get
        End Property
        Public Function Add(element As Object) As PdfRenderingResult
            Throw New NotSupportedException("PdfPage.Add")
        End Function
    End Class

    Public Class PdfImageElement
        ''' <summary>
        ''' The arguments are discarded, whereas SelectPdf's image element keeps the position and
        ''' the image file it draws.
        ''' </summary>
        Public Sub New(x As Single, y As Single, imagePath As String)
        End Sub
    End Class

    Public Class PdfRenderingResult
        Public Property PdfPageLastRectangle As RectangleF
    End Class

    Public Class PdfTemplate
        Public Function Add(element As Object) As PdfRenderingResult
            Throw New NotSupportedException("PdfTemplate.Add")
        End Function
    End Class

    Public Enum PdfEncryptionAlgorithm
        AES
    End Enum

    Public Enum PdfEncryptionKeySize
        EncryptKey256Bit
    End Enum

    Public Class PdfSecurityManager
        Public Property EncryptionAlgorithm As PdfEncryptionAlgorithm
        Public Property EncryptionKeySize As PdfEncryptionKeySize
        Public Property CanAssembleDocument As Boolean
        Public Property CanCopyContent As Boolean
        Public Property CanEditAnnotations As Boolean
        Public Property CanEditContent As Boolean
        Public Property CanFillFields As Boolean
        Public Property CanPrint As Boolean
        Public Sub Load(fileName As String)
            Throw New NotSupportedException("PdfSecurityManager.Load")
        End Sub
        Public Function GetDocument() As PdfDocument
            Throw New NotSupportedException("PdfSecurityManager.GetDocument")
        End Function
        Public Sub Sign(certFile As String, password As String, reason As String, location As String, contact As String, signer As String, pageNumber As Integer, rect As RectangleF)
            Throw New NotSupportedException("PdfSecurityManager.Sign")
        End Sub
        Public Sub Save(fileName As String)
            Throw New NotSupportedException("PdfSecurityManager.Save")
        End Sub
        Public Sub Close()
        End Sub
    End Class

    Public Class PdfDigitalCertificate
    End Class

    Public Class PdfDigitalCertificatesCollection
        Default Public ReadOnly Property Item(index As Integer) As PdfDigitalCertificate
            Get
                Throw New NotSupportedException("PdfDigitalCertificatesCollection.Item")
            End Get
        End Property
    End Class

    Public NotInheritable Class PdfDigitalCertificatesStore
        Public Shared Function GetCertificates(certFile As String, password As String) As PdfDigitalCertificatesCollection
            Throw New NotSupportedException("PdfDigitalCertificatesStore.GetCertificates")
        End Function
    End Class

    Public Class PdfDigitalSignatureElement
        ''' <summary>
        ''' The rectangle and certificate are discarded, whereas SelectPdf's signature element keeps
        ''' them for signing.
        ''' </summary>
        Public Sub New(rect As RectangleF, cert As PdfDigitalCertificate)
        End Sub
    End Class

    ''' <summary>Sets PDFsharp's font resolver once: every face name maps to Debian's DejaVu Sans, which holds the Vietnamese letters.</summary>
    Friend NotInheritable Class PdfFonts
        Implements IFontResolver
        Friend Const Family = "DejaVu Sans"
        Private Const FontFile = "/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf"
        Private Shared ReadOnly _lock As New Object
        Private Shared _bytes As Byte()

        Friend Shared Sub EnsureResolver()
            SyncLock _lock
                If _bytes IsNot Nothing Then Return
                _bytes = File.ReadAllBytes(FontFile)
                GlobalFontSettings.FontResolver = New PdfFonts()
            End SyncLock
        End Sub

        Public Function ResolveTypeface(familyName As String, isBold As Boolean, isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
            Return New FontResolverInfo(Family)
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements IFontResolver.GetFont
            Return _bytes
        End Function
    End Class

End Namespace
