' Command line of the local stand-in for the signing web service, the T-VAN gateway, the update
' server and the HTML-to-PDF service (see Server.vb):
'   mono WebService.exe [--port 8196] [--data <dir>] [--user <name>]... [--sql "<connection string>"]
' --data: update files are served from it; queue/<kind>/*.json|*.xml and tokens.json are loaded at start.
' --user: accepted Basic user name (repeatable; none = any non-empty user).
' --sql: connection string of the T-VAN database on the SQL Server stand-in (for WSDL wgetdb/wsetdb).
Imports System.Threading

Namespace WebServiceStub

    Module Program
        Sub Main(args As String())
            Dim srv As New Server
            Dim port = 8196, dataDir = ""
            For i = 0 To args.Length - 2
                Select Case args(i)
                    Case "--port" : port = CInt(args(i + 1))
                    Case "--data" : dataDir = args(i + 1)
                    Case "--user" : srv.Users.Add(args(i + 1))
                    Case "--sql" : srv.SqlConnectionString = args(i + 1)
                End Select
            Next
            srv.Start(port, dataDir)
            Console.WriteLine("web stand-in listening on http://127.0.0.1:" & srv.Port & "/ (data: " & If(dataDir = "", "-", dataDir) & ")")
            Thread.Sleep(Timeout.Infinite)
        End Sub
    End Module

End Namespace
