' What the tests share: the stand-ins started in this process (the web service, T-VAN gateway and
' update server on 127.0.0.1:8196, SQL Server on 127.0.0.1:1433), the test certificates that
' tests/run.sh puts into the store, and the request files that the web application would drop
' into DATA beside the program.
Imports System.Data
Imports System.Data.SqlClient

<CollectionDefinition("jobs")>
Public Class JobsCollection
    Implements ICollectionFixture(Of StandIns)
End Class

Public Class StandIns
    Implements IDisposable

    Public Const SellerTaxCode As String = "0100000001"
    Public Const BuyerTaxCode As String = "0100000002"
    Public Const BaseURL As String = "http://127.0.0.1:8196"

    Public ReadOnly Web As New WebServiceStub.Server()
    Public ReadOnly Sql As New SqlServerStub.Server()
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "garlaren-tests-" & Process.GetCurrentProcess().Id)

    Public Sub New()
        Directory.CreateDirectory(Work)
        Web.Start(8196, Path.Combine(Work, "web"))
        Sql.Start(1433, Path.Combine(Work, "sql"))
    End Sub

    ''' <summary>The folder of GarlaRen.exe, where the jobs look for DATA, temp and the .ini files.</summary>
    Public Shared ReadOnly Property AppDir As String
        Get
            Return Path.GetDirectoryName(GetType(Global.GarlaRen.SignTokenEx).Assembly.Location)
        End Get
    End Property

    ''' <summary>Writes a request file into DATA as the web application does: the fields joined by ';', encrypted with the key.</summary>
    Public Shared Function PutRequest(fileName As String, key As String, ParamArray fields As String()) As String
        Dim dataDir = Path.Combine(AppDir, "DATA")
        Directory.CreateDirectory(dataDir)
        Dim file = Path.Combine(dataDir, fileName)
        IO.File.WriteAllText(file, Global.GarlaRen.Util.EncryptNORSAVAN(String.Join(";", fields), key))
        Return file
    End Function

    Public Shared Function ConnStr(database As String) As String
        Return "Data Source=127.0.0.1;Initial Catalog=" & database & ";User Id=sa;Password=sa;"
    End Function

    ''' <summary>Runs SQL on the stand-in with named parameters given as name, value pairs; returns the first table.</summary>
    Public Shared Function Query(database As String, sql As String, ParamArray nameValues As Object()) As DataTable
        Using cn As New SqlConnection(ConnStr(database)), cmd As New SqlCommand(sql, cn)
            For i = 0 To nameValues.Length - 2 Step 2
                cmd.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
            Next
            Dim dt As New DataTable()
            Using da As New SqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
            Return dt
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Web.Stop()
        Sql.Stop()
    End Sub
End Class
