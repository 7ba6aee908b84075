''' <summary>
''' Holds an identifier, a tax code and raw file bytes together.
''' </summary>
Public Class PostFileData

    Public OID As String = ""

    Public files As Byte() = Nothing
    Public Taxcode As String = ""
End Class
