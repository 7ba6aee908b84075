''' <summary>
''' Holds plain data for other routines: InvContent bundles an XML payload with its name, code and
''' date, and CounterRequestData pairs a tax code with a type.
''' </summary>
Public Class InvContent
    Public invcCode As String = ""
    Public invcDate As String = ""
    Public xmlContent As String = ""
    Public invName As String = ""
    Public signID As String = "buyer"

    Public Sub New(inpXmlContent As String, inpInvName As String, Optional inpInvCode As String = "", Optional party As String = "a", Optional inpinvcDate As String = "")
        invcCode = inpInvCode
        invcDate = inpinvcDate
        xmlContent = inpXmlContent
        invName = inpInvName
        ' Party "a", in any letter case, gives buyer; any other value, even empty, gives seller.
        If party.ToLower = "a" Then
            signID = "buyer"
        Else
            signID = "seller"
        End If
    End Sub
End Class

Public Class CounterRequestData
    Public taxcode As String
    Public type As String
    Public Sub New(inpTaxCode As String, inpType As String)
        taxcode = inpTaxCode
        type = inpType
    End Sub
End Class
