''' <summary>
''' Holds an oid with optional invSample and invSign strings. The parameterless constructor leaves
''' all three as empty strings.
''' </summary>
Public Class InvParam
    Public oid As String = ""
    Public invSample As String = ""
    Public invSign As String = ""
    Public Sub New()

    End Sub
    Public Sub New(ByVal pOID As String, Optional ByVal pInvSample As String = "", Optional ByVal pInvSign As String = "")
        oid = pOID
        invSample = pInvSample
        invSign = pInvSign
    End Sub
End Class
