''' <summary>
''' Holds five string fields, each starting empty, with no behavior.
''' </summary>
Public Class Token
    Public Seri As String = ""
    Public TNgay As String = ""
    Public DNgay As String = ""
    Public MST As String = ""
    Public TTChuc As String = ""

End Class
