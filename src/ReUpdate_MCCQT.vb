''' <summary>
''' Asks the T-VAN API (_baseURL = BaseLink of the company) again for the tax-authority code of message
''' maTDiep and stores it on the invoice (WSDL_TVANTracuuMTDiep / UpdateMCQTtoBill).
''' </summary>
Public Class ReUpdate_MCCQT
    Public _baseURL As String = ""
    Public maTDiep As String = ""
    Public Sub GetUpdate()
        Dim mccqt As String = "", msg As String = ""
        Dim apiLink As String = norsavanApplicationFunction.RetnAPILink("0", _baseURL, "", msg)
        If apiLink <> "" Then apiLink &= "invoices/TracuuMTDiep"
        norsavanApplicationFunction.WSDL_TVANTracuuMTDiep("", maTDiep, mccqt, apiLink, "", "", "", False, msg)
        Util.WriteLogs(msg = "", "ReUpdate_MCCQT", maTDiep & ">>" & mccqt & ">>" & msg, Util.CreateLogFile(If(msg = "", Util.LogType.INFO, Util.LogType.ERROR)), False)
    End Sub
End Class
