''' <summary>
''' Holds an oid, a maCQT code and an invRef string, all set together by the single constructor.
''' </summary>
Public Class InvMaCQT
    Public oid As String = ""
    Public maCQT As String = ""
    Public invRef As String = ""
    Public Sub New(ByVal inpOID As String, ByVal inpMaCQT As String, ByVal inpInvRef As String)
        oid = inpOID
        maCQT = inpMaCQT
        invRef = inpInvRef
    End Sub
End Class
