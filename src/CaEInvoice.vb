''' <summary>
''' Plain data holders for e-invoice settings: mail-server login and sender details, upload address
''' and login, and merchant identity, contact and bank details. Every field is a public string that
''' starts as "" rather than Nothing. Only the mail config has logic, a check that its server, user
''' and password are filled.
''' </summary>
Public Class EInvoiceSendMailConfig

    Public Norvaria_UserEmail As String = "", Norvaria_PassEmail As String = "", Norvaria_PortEmail As String = "", Norvaria_IsSSLEmail As String = ""
    Public Norvaria_ServerMail As String = "", Norvaria_SenderEmail As String = "", Norvaria_SenderName As String = "", Norvaria_CCMail As String = "", Norvaria_BCCMail As String = ""
    ''' <summary>
    ''' Attachment types are written as bracketed extensions separated by semicolons, and the
    ''' default lists four.
    ''' </summary>
    Public Norvaria_AttFileTypeOnMail As String = "[pdf];[xml];[html];[xslt]"

    Public Function IsValidMailServer() As Boolean
        ' Port, SSL flag and sender fields are not checked, and a value made only of spaces counts
        ' as missing.
        If String.IsNullOrWhiteSpace(Norvaria_ServerMail) Or String.IsNullOrWhiteSpace(Norvaria_UserEmail) Or String.IsNullOrWhiteSpace(Norvaria_PassEmail) Then
            Return False
        End If
        Return True
    End Function
End Class
Public Class EInvoiceFtpConfig
    Public Norvaria_UploadAddress As String = "", Norvaria_UserUpload As String = "", Norvaria_PassUpload As String = ""

    Sub New(Optional _uploadAddress As String = "", Optional _uploadUser As String = "", Optional _uploadPass As String = "")
        Norvaria_UploadAddress = _uploadAddress
        Norvaria_UserUpload = _uploadUser
        Norvaria_PassUpload = _uploadPass
    End Sub

End Class

Public Class EInvoiceMerchantInfo

    Public Norvaria_MerchantID As String = "", Norvaria_CmpnKey As String = "", Norvaria_MerchantName As String = "", Norvaria_MerchantNameBrif As String = "", Norvaria_TaxNumber As String = ""
    Public Norvaria_FullAddress As String = "", Norvaria_Tel As String = "", Norvaria_Fax As String = ""
    Public Norvaria_MerchantEmail As String = "", Norvaria_Website As String = "", Norvaria_BankNumber As String = "", Norvaria_BankAddress As String = "", Norvaria_PersonOfMerchant As String = "", Norvaria_PositionName As String = ""

End Class
