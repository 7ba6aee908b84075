' Stand-in for the UrlCombine package (namespace UrlCombineLib), which no registry here serves.
' Only the member the program uses: Combine joins a base URL and further parts with single slashes.
Namespace UrlCombineLib
    Public NotInheritable Class UrlCombine
        Public Shared Function Combine(baseUrl As String, ParamArray parts As String()) As String
            Dim result = If(baseUrl, "").TrimEnd("/"c)
            For Each part In parts
                part = If(part, "").Trim("/"c)
                If part <> "" Then result &= "/" & part
            Next
            Return result
        End Function
    End Class
End Namespace
