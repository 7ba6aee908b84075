Partial Module norsavanApplicationFunction
    ''' <summary>
    ''' Signs one invoice (strCn_NORVARIA) through SignInvoice.NORVARIA_Sign. warningMsg gets its message:
    ''' the error on failure, the TOKEN_EXP_WARNING (or "") on success; manualNo gets the invoice number.
    ''' This path only signs (RequestServType 0, SignType.SIGN): RequestServType, descripChange, signType,
    ''' IsTypeToken, transID and htmlFileSigned are taken as the callers pass them and not used.
    ''' </summary>
    Public Function NORVARIA_Sign(ByVal oid As String, ByRef signerToken As SignTokenEx,
                                  Optional RequestServType As Short = 0,
                                  Optional descripChange As String = "",
                                  Optional signType As SignInvoice.SignType = SignInvoice.SignType.SIGN,
                                  Optional ByRef warningMsg As String = "",
                                  Optional IsTypeToken As Boolean = False,
                                  Optional ByRef transID As String = "",
                                  Optional ByRef manualNo As String = "",
                                  Optional ByRef htmlFileSigned As String = "") As Boolean
        Dim signInv As New SignInvoice With {.norvariaConnectionStr = strCn_NORVARIA, .sellerTaxcode = signerToken.TaxNumber}
        Dim rs As Boolean = signInv.NORVARIA_Sign(oid, signerToken, manualNo)
        warningMsg = signInv.GetErrorMessage()
        Return rs
    End Function
End Module
