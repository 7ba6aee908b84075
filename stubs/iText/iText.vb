' Stand-in for iText 7 (the itext7 package, 7.2 API: namespaces iText.IO.Image, iText.Kernel.*, iText.Layout.*,
' iText.Signatures), which no registry here serves. It holds only the names the program uses (Frm_SignPdf.Sign_T2,
' the PdfSigner form, SignEContractService_PDF.GetPDFTotalPage) and hands the work on to served packages:
' PDFsharp 6.2.4 counts pages; iTextSharp.LGPLv2.Core 3.8.1 signs: PdfSigner.SignDetached adds a visible signature
' field (in append mode when asked) whose layer-2 appearance holds what the layout calls drew (text and images),
' and embeds a detached CMS (PKCS#7) signature made by the IExternalSignature with the certificate's private key
' (iTextSharp's MakeSignature.SignDetached with BouncyCastle.Cryptography 2.6.2).
' The layout model is small: each Div is drawn into its Canvas area, its Paragraphs one under another.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports TS = iTextSharp.text
Imports TSP = iTextSharp.text.pdf
Imports TSS = iTextSharp.text.pdf.security

Namespace iText.IO.Image
    Public Class ImageData
        Friend ReadOnly Bytes As Byte()
        Friend Sub New(bytes As Byte())
            Me.Bytes = bytes
        End Sub
    End Class

    Public NotInheritable Class ImageDataFactory
        Public Shared Function Create(filename As String) As ImageData
            Return New ImageData(File.ReadAllBytes(filename))
        End Function
    End Class
End Namespace

Namespace iText.Kernel.Colors
    Public Class Color
        Friend ReadOnly Value As TS.BaseColor
        Friend Sub New(r As Integer, g As Integer, b As Integer)
            Value = New TS.BaseColor(r, g, b)
        End Sub
    End Class

    Public NotInheritable Class ColorConstants
        Public Shared ReadOnly BLUE As New Color(0, 0, 255)
    End Class
End Namespace

Namespace iText.Kernel.Font
    Public Class PdfFont
        Friend ReadOnly Base As TSP.BaseFont
        Friend Sub New(base As TSP.BaseFont)
            Me.Base = base
        End Sub
    End Class

    Public NotInheritable Class PdfFontFactory
        Public Enum EmbeddingStrategy
            FORCE_EMBEDDED
        End Enum

        Public Shared Function CreateFont(fontProgram As String, encoding As String, embedding As EmbeddingStrategy) As PdfFont
            Return New PdfFont(TSP.BaseFont.CreateFont(fontProgram, encoding, TSP.BaseFont.EMBEDDED))
        End Function
    End Class
End Namespace

Namespace iText.Kernel.Geom
    Public Class Rectangle
        Friend ReadOnly X, Y, Width, Height As Single
        Public Sub New(x As Single, y As Single, width As Single, height As Single)
            Me.X = x : Me.Y = y : Me.Width = width : Me.Height = height
        End Sub
        Public Function GetWidth() As Single
            Return Width
        End Function
        Public Function GetHeight() As Single
            Return Height
        End Function
    End Class
End Namespace

Namespace iText.Kernel.Pdf
    Public Class PdfReader
        Friend ReadOnly Bytes As Byte()
        Public Sub New(filename As String)
            Bytes = File.ReadAllBytes(filename)
        End Sub
        ''' <summary>
        ''' Close is empty in this stub, unlike iText, where it closes the underlying source. The
        ''' constructor has already read the whole file into Bytes, so no file handle is held open
        ''' afterwards.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class PdfDocument
        Private ReadOnly _reader As PdfReader
        Public Sub New(reader As PdfReader)
            _reader = reader
        End Sub
        Public Function GetNumberOfPages() As Integer
            Using doc = PdfSharp.Pdf.IO.PdfReader.Open(New MemoryStream(_reader.Bytes), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
                Return doc.PageCount
            End Using
        End Function
        ''' <summary>
        ''' Close is empty in this stub. iText's PdfDocument.Close finishes the document and closes
        ''' its reader and writer.
        ''' </summary>
        Public Sub Close()
        End Sub
    End Class

    Public Class StampingProperties
        Friend AppendMode As Boolean
        Public Function UseAppendMode() As StampingProperties
            AppendMode = True
            Return Me
        End Function
    End Class
End Namespace

Namespace iText.Kernel.Pdf.Xobject
    ''' <summary>The signature's layer 2: keeps what is drawn on it until the signer makes the real appearance.</summary>
    Public Class PdfFormXObject
        Friend ReadOnly Draws As New List(Of Action(Of TSP.PdfContentByte))
    End Class
End Namespace

Namespace iText.Kernel.Pdf.Canvas
    Public Class PdfCanvas
        Friend ReadOnly XObject As iText.Kernel.Pdf.Xobject.PdfFormXObject
        ''' <summary>
        ''' The document argument is ignored in this stub. The canvas only remembers the layer 2
        ''' object, and everything added to it is kept for later rather than drawn.
        ''' </summary>
        Public Sub New(xObject As iText.Kernel.Pdf.Xobject.PdfFormXObject, document As iText.Kernel.Pdf.PdfDocument)
            Me.XObject = xObject
        End Sub
    End Class
End Namespace

Namespace iText.Layout.Properties
    Public Enum TextAlignment
        LEFT
        CENTER
        RIGHT
    End Enum
    Public Enum VerticalAlignment
        TOP
        MIDDLE
        BOTTOM
    End Enum
    Public Enum HorizontalAlignment
        LEFT
        CENTER
        RIGHT
    End Enum
End Namespace

Namespace iText.Layout.Element
    Public Class Paragraph
        Friend ReadOnly Text As String
        Friend Font As iText.Kernel.Font.PdfFont, FontSize As Single = 12, Leading As Single = 1.35F
        Friend FontColor As iText.Kernel.Colors.Color, Alignment As iText.Layout.Properties.TextAlignment?
        Public Sub New(text As String)
            Me.Text = text
        End Sub
        Public Function SetFont(font As iText.Kernel.Font.PdfFont) As Paragraph
            Me.Font = font : Return Me
        End Function
        ''' <summary>
        ''' The margin is ignored in this stub, unlike iText, which applies it around the paragraph.
        ''' Text therefore starts at the very edge of the Div's box.
        ''' </summary>
        Public Function SetMargin(margin As Single) As Paragraph
            Return Me
        End Function
        Public Function SetMultipliedLeading(leading As Single) As Paragraph
            Me.Leading = leading : Return Me
        End Function
        Public Function SetFontSize(size As Single) As Paragraph
            FontSize = size : Return Me
        End Function
        Public Function SetFontColor(color As iText.Kernel.Colors.Color) As Paragraph
            FontColor = color : Return Me
        End Function
        Public Function SetTextAlignment(alignment As iText.Layout.Properties.TextAlignment) As Paragraph
            Me.Alignment = alignment : Return Me
        End Function
    End Class

    Public Class Image
        Friend ReadOnly Data As iText.IO.Image.ImageData
        Friend AutoScale As Boolean
        Public Sub New(img As iText.IO.Image.ImageData)
            Data = img
        End Sub
        Public Function SetAutoScale(autoScale As Boolean) As Image
            Me.AutoScale = autoScale : Return Me
        End Function
    End Class

    Public Class Div
        Friend ReadOnly Children As New List(Of Object)
        Friend Width As Single = -1, Height As Single = -1
        Friend VAlign As iText.Layout.Properties.VerticalAlignment, HAlign As iText.Layout.Properties.HorizontalAlignment
        Friend Alignment As iText.Layout.Properties.TextAlignment
        Public Function SetHeight(height As Single) As Div
            Me.Height = height : Return Me
        End Function
        Public Function SetWidth(width As Single) As Div
            Me.Width = width : Return Me
        End Function
        Public Function SetVerticalAlignment(alignment As iText.Layout.Properties.VerticalAlignment) As Div
            VAlign = alignment : Return Me
        End Function
        Public Function SetHorizontalAlignment(alignment As iText.Layout.Properties.HorizontalAlignment) As Div
            HAlign = alignment : Return Me
        End Function
        Public Function SetTextAlignment(alignment As iText.Layout.Properties.TextAlignment) As Div
            Me.Alignment = alignment : Return Me
        End Function
        Public Function Add(element As Paragraph) As Div
            Children.Add(element) : Return Me
        End Function
        Public Function Add(element As Image) As Div
            Children.Add(element) : Return Me
        End Function
    End Class
End Namespace

Namespace iText.Layout
    Public Class Canvas
        Private ReadOnly _canvas As iText.Kernel.Pdf.Canvas.PdfCanvas, _area As iText.Kernel.Geom.Rectangle
        Public Sub New(pdfCanvas As iText.Kernel.Pdf.Canvas.PdfCanvas, rootArea As iText.Kernel.Geom.Rectangle)
            _canvas = pdfCanvas : _area = rootArea
        End Sub

        Public Function Add(div As iText.Layout.Element.Div) As Canvas
            ' Unlike iText, which lays the Div out and draws it at once, this stub only queues a
            ' drawing action. The action runs inside PdfSigner.SignDetached against iTextSharp's
            ' layer 2, so any layout or image error also appears only at signing time.
            _canvas.XObject.Draws.Add(Sub(cb) DrawDiv(cb, div, _area))
            Return Me
        End Function

        ' Places the Div's box in the area (aligned as asked): its Paragraphs flow one under another in the box, each
        ' Image is put in the box on its own.
        Private Shared Sub DrawDiv(cb As TSP.PdfContentByte, div As iText.Layout.Element.Div, area As iText.Kernel.Geom.Rectangle)
            Dim w = If(div.Width < 0, area.Width, Math.Min(div.Width, area.Width))
            Dim h = If(div.Height < 0, area.Height, Math.Min(div.Height, area.Height))
            Dim x = area.X + (area.Width - w) * Factor(div.HAlign)
            Dim top = area.Y + area.Height
            Dim paras = div.Children.OfType(Of iText.Layout.Element.Paragraph)().ToList()
            If paras.Count > 0 Then
                Dim probe = Column(cb, div, paras, x, top - h, x + w, top)
                probe.Go(True)
                Dim shift = (h - (top - probe.YLine)) * Factor(div.VAlign)
                Column(cb, div, paras, x, top - h - shift, x + w, top - shift).Go()
            End If
            For Each img In div.Children.OfType(Of iText.Layout.Element.Image)()
                Dim pic = TS.Image.GetInstance(img.Data.Bytes)
                If img.AutoScale Then pic.ScaleToFit(w, h)
                pic.SetAbsolutePosition(x + (w - pic.ScaledWidth) * Factor(div.Alignment),
                                        top - pic.ScaledHeight - (h - pic.ScaledHeight) * Factor(div.VAlign))
                cb.AddImage(pic)
            Next
        End Sub

        Private Shared Function Column(cb As TSP.PdfContentByte, div As iText.Layout.Element.Div, paras As List(Of iText.Layout.Element.Paragraph), llx As Single, lly As Single, urx As Single, ury As Single) As TSP.ColumnText
            Dim ct As New TSP.ColumnText(cb) With {.UseAscender = True}
            ct.SetSimpleColumn(llx, lly, urx, ury)
            For Each p In paras
                Dim color = If(p.FontColor Is Nothing, Nothing, p.FontColor.Value)
                Dim font = If(p.Font Is Nothing, New TS.Font(TS.Font.HELVETICA, p.FontSize, TS.Font.NORMAL, color), New TS.Font(p.Font.Base, p.FontSize, TS.Font.NORMAL, color))
                Dim para As New TS.Paragraph(p.Text, font)
                para.SetLeading(0, p.Leading)
                para.Alignment = Aligns(If(p.Alignment, div.Alignment))
                ct.AddElement(para)
            Next
            Return ct
        End Function

        Private Shared ReadOnly Aligns As Integer() = {TS.Element.ALIGN_LEFT, TS.Element.ALIGN_CENTER, TS.Element.ALIGN_RIGHT}

        ' 0 for left/top, 0.5 for center/middle, 1 for right/bottom (the three enums list them in that order).
        Private Shared Function Factor(alignment As Integer) As Single
            Return alignment / 2.0F
        End Function
    End Class
End Namespace

Namespace iText.Signatures
    Public Interface IExternalSignature
        Inherits TSS.IExternalSignature
    End Interface

    ''' <summary>Signs with the RSA private key of a certificate (for example one loaded from a PFX).</summary>
    Public Class X509Certificate2Signature
        Inherits TSS.X509Certificate2Signature
        Implements IExternalSignature
        Public Sub New(certificate As X509Certificate2, hashAlgorithm As String)
            MyBase.New(certificate, hashAlgorithm)
        End Sub
    End Class

    Public NotInheritable Class DigestAlgorithms
        ''' <summary>Digest name ("SHA256", ...) for a digest or signature algorithm OID.</summary>
        Public Shared Function GetDigest(oid As String) As String
            Return TSS.DigestAlgorithms.GetDigest(oid)
        End Function
    End Class

    Public Class PdfSignatureAppearance
        Friend Reason, Location As String, PageRect As iText.Kernel.Geom.Rectangle, PageNumber As Integer = 1
        Friend ReadOnly Layer2 As New iText.Kernel.Pdf.Xobject.PdfFormXObject
        Public Function SetReason(reason As String) As PdfSignatureAppearance
            Me.Reason = reason : Return Me
        End Function
        Public Function SetLocation(location As String) As PdfSignatureAppearance
            Me.Location = location : Return Me
        End Function
        Public Function SetReuseAppearance(reuseAppearance As Boolean) As PdfSignatureAppearance
            ' The flag is ignored in this stub. A new appearance is always built from the queued
            ' drawings, while iText can reuse the existing field's appearance.
            Return Me
        End Function
        Public Function SetPageRect(pageRect As iText.Kernel.Geom.Rectangle) As PdfSignatureAppearance
            Me.PageRect = pageRect : Return Me
        End Function
        Public Function SetPageNumber(pageNumber As Integer) As PdfSignatureAppearance
            Me.PageNumber = pageNumber : Return Me
        End Function
        Public Function GetLayer2() As iText.Kernel.Pdf.Xobject.PdfFormXObject
            Return Layer2
        End Function
    End Class

    Public Class PdfSigner
        Public Const NOT_CERTIFIED As Integer = 0
        Public Enum CryptoStandard
            CMS
        End Enum

        Private ReadOnly _reader As iText.Kernel.Pdf.PdfReader, _output As Stream, _append As Boolean
        Private ReadOnly _appearance As New PdfSignatureAppearance
        Private _certificationLevel As Integer, _fieldName As String

        Public Sub New(reader As iText.Kernel.Pdf.PdfReader, outputStream As Stream, properties As iText.Kernel.Pdf.StampingProperties)
            _reader = reader : _output = outputStream : _append = properties.AppendMode
        End Sub
        Public Sub SetCertificationLevel(certificationLevel As Integer)
            _certificationLevel = certificationLevel
        End Sub
        Public Function GetSignatureAppearance() As PdfSignatureAppearance
            Return _appearance
        End Function
        Public Function GetDocument() As iText.Kernel.Pdf.PdfDocument
            ' Each call builds a new PdfDocument over the same bytes, whereas iText's PdfSigner
            ' returns the one document it is signing.
            Return New iText.Kernel.Pdf.PdfDocument(_reader)
        End Function
        Public Sub SetFieldName(fieldName As String)
            _fieldName = fieldName
        End Sub

        ''' <summary>Writes the signed PDF to the output stream and closes it.</summary>
        Public Sub SignDetached(externalSignature As IExternalSignature, chain As Org.BouncyCastle.X509.X509Certificate(), crlList As Object, ocspClient As Object, tsaClient As Object, estimatedSize As Integer, sigtype As CryptoStandard)
            ' In this stub the crlList, ocspClient and tsaClient arguments are never passed on, so
            ' no revocation data or timestamp is embedded. The sigtype argument is also ignored
            ' and CMS is always used. iText would use the clients it is given.
            Dim stamper = TSP.PdfStamper.CreateSignature(New TSP.PdfReader(_reader.Bytes), _output, ChrW(0), Nothing, _append)
            Dim sap = stamper.SignatureAppearance
            Dim r = _appearance.PageRect
            sap.Acro6Layers = True
            sap.CertificationLevel = _certificationLevel
            sap.Reason = _appearance.Reason
            sap.Location = _appearance.Location
            sap.SetVisibleSignature(New TS.Rectangle(r.X, r.Y, r.X + r.Width, r.Y + r.Height), _appearance.PageNumber, _fieldName)
            Dim layer2 = sap.GetLayer(2)
            For Each draw In _appearance.Layer2.Draws
                draw(layer2)
            Next
            TSS.MakeSignature.SignDetached(sap, externalSignature, chain, Nothing, Nothing, Nothing, estimatedSize, TSS.CryptoStandard.Cms)
        End Sub
    End Class
End Namespace
