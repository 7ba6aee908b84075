''' <summary>
''' Serials of the certificates registered with the tax authority for one tax code, and when they were read.
''' </summary>
Public Class RegisTokenByMerchant
    Public taxCode As String = ""
    Public lastUpdate As DateTime
    Public tokenList As New List(Of String)
End Class
