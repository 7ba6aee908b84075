Imports MyInvoiceAPI
Imports Newtonsoft.Json

''' <summary>
''' Signing instructions for one item, filled from the server's JSON by property name. The defaults
''' keep strings empty and lists non-null when the JSON omits them, while signTime stays Nothing.
''' </summary>
Public Class XMLSignRequest
    Property xmlContent As String = ""
    Property isSigned As Boolean = False
    Property nodeToStore As String = ""
    Property nodeToSigns As New List(Of String)
    Property nodeSignIDs As New List(Of String)
    Property signTime As Date?

    Sub New()
    End Sub

    Sub New(iXmlContent As String, iIsSigned As Boolean, iNodeToStore As String,
            iNodeToSigns As List(Of String), iNodeSignIds As List(Of String), iSignTime As Date)
        xmlContent = iXmlContent
        isSigned = iIsSigned
        nodeToStore = iNodeToStore
        nodeToSigns = iNodeToSigns
        nodeSignIDs = iNodeSignIds
        signTime = iSignTime
    End Sub
End Class
