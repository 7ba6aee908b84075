' Produces invoice HTML by applying an XSLT stylesheet file to an XML file and can pass that HTML
' on for PDF output. It also stores received content bytes as an archive file in a folder and
' picks the stylesheet text for a given XML document. GetRealXsltContent checks tag names listed
' in alternative rows against the XML. The functions share no state.
Imports System.Xml
Imports System.IO
Imports System.Xml.Xsl
Imports System.Text
Module InvContentHelper
    ''' <summary>
    ''' The HTML is built in memory and written to htmlFilePath, and that same string is reused for
    ''' the PDF step.
    ''' </summary>
    Public Function CreateHtml(ByVal xmlFilePath As String, ByVal xsltFilePath As String, ByVal htmlFilePath As String, ByVal pdfFilePath As String) As Boolean
        'Generate html from xml       
        '=========================================================================================== 
        Dim xslt As New XslCompiledTransform()
        Dim args As New XsltArgumentList()
        Dim htmlBuilder As StringBuilder
        Dim writer As StringWriter
        Dim xmlReader As XmlReader
        Dim htmlString As String


        xslt.Load(xsltFilePath)
        htmlBuilder = New StringBuilder()
        writer = New StringWriter(htmlBuilder)
        xmlReader = XmlReader.Create(xmlFilePath)

        Try
            xslt.Transform(xmlReader, args, writer)
            htmlString = htmlBuilder.ToString()
            File.WriteAllText(htmlFilePath, htmlString)

        Finally
            ' Runs even when the transform or write throws; the exception still propagates, so no
            ' PDF is made.
            writer.Close()
            htmlBuilder.Clear()
            xmlReader.Close()
        End Try
        '=========================================================================================

        'Convert html file to pdf file: is used to display invoice                   
        '=========================================================================================
        If String.IsNullOrEmpty(pdfFilePath) = False Then
            ' Skipped for a null or empty pdfFilePath, which leaves only the HTML file.
            norsavanApplicationFunction.NORVARIA_PdfFileOfInnerHtml(pdfFilePath, Nothing, htmlString, False)
        End If
        Return (True)
        '========================================================================================= 
    End Function

    Public Function CreateXmlFileFromContent(ByVal invContent As Byte(), ByVal storePath As String) As Boolean
        ' FileMode.Create overwrites any earlier content_zip.zip in the same folder.
        Dim zipPath As String = IO.Path.Combine(storePath, "content_zip.zip")
        Dim zipFile As New FileStream(zipPath, FileMode.Create, FileAccess.Write)

        Try
            zipFile.Write(invContent, 0, invContent.Length)
        Finally
            zipFile.Close()
        End Try

        ' Called after the stream is closed so that all bytes are on disk first.
        Funtion.ExtractZipFile(zipPath, "")
        Try
        Catch ex As Exception

        End Try

        Return (True)
    End Function

    Public Function GetRealXsltContent(ByVal xmlContent As String, ByVal sampleRow As DataRow, ByVal tblOtherXsltVersion As DataTable) As String
        Dim xDoc As New XmlDocument()
        xDoc.LoadXml(xmlContent)
        ' With no alternative rows, the sample row's stylesheet is returned without inspecting the
        ' XML.
        If tblOtherXsltVersion.Rows.Count = 0 Then Return sampleRow("InvcXslt").ToString()
        Dim strRet As String = ""
        For Each orow As DataRow In tblOtherXsltVersion.Rows
            'Get expr be used to identify apply this other xslt
            Dim collExpr As String() = Funtion.retString(orow("IdentXmlNode")).Split({","c})
            If collExpr.Length = 0 Then Continue For
            'Check condition is satisfied
            Dim findNode As Boolean = True
            For Each expr As String In collExpr
                ' A listed entry such as "<Item/>" becomes the bare tag name "Item".
                expr = expr.Replace("<", "").Replace("/>", "").Trim()
                ' Every listed tag must occur somewhere in the document, and one missing tag
                ' rejects this row.
                If xDoc.GetElementsByTagName(expr).Count = 0 Then
                    findNode = False
                    Exit For
                End If
            Next
            'load and transform xml file to html file
            If findNode = True Then Return Funtion.retString(orow("InvcXslt"))
        Next
        ' Rows are tried in table order and the first full match wins; when no row matches, the
        ' result is Nothing.
        Return Nothing
    End Function
End Module
