Imports MyInvoiceAPI
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Newtonsoft.Json.Linq
Imports RestSharp
Imports System.Security.Cryptography.Xml

Public Class GIP_Signer
    Public errorMessage As String = ""
    ''' <summary>
    ''' Selects the token for signTaxcode, then signs the //DATA node under ID data and stores the
    ''' signature at //DATA/SECURITY, stamped with the local time. Any failure returns Nothing and
    ''' copies the signer's message into errorMessage, which is never cleared on success.
    ''' </summary>
    Public Function SignXml(xmlContent As String, Optional signTaxcode As String = "0300000000") As String
        Dim signAPI As New SignTokenEx
        If Not signAPI.SelectToken_ByTaxcode(signTaxcode) Then
            errorMessage = signAPI.message
            Return Nothing
        End If

        Dim xmlSign As New XmlDocument
        xmlSign.PreserveWhitespace = False
        xmlSign.LoadXml(xmlContent)
        Dim xmlSigned = signAPI.SignXmlContent_SHA256(xmlSign, Now, "//DATA/SECURITY", "//DATA", "data", False, False)
        If xmlSigned Is Nothing Then
            errorMessage = signAPI.message
            Return Nothing
        End If
        Return xmlSigned.InnerXml
    End Function
End Class
