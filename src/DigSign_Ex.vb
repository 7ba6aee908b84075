Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Web
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Declares a public class with no members, so it holds no state or behavior.
''' </summary>
Public Class DigSign_Ex

End Class
