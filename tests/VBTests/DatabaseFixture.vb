Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net.Sockets

''' <summary>
''' Starts the SQL Server stand-in (stubs/SqlServerStandIn) with the project's schema on the port the
''' test configuration's "Valvivio" connection string names, for the tests that need a database.
''' </summary>
Public Class DatabaseFixture
    Implements IDisposable

    ''' <summary>
    ''' The server process lives for the whole collection and is killed in Dispose.
    ''' </summary>
    Private ReadOnly _server As Process

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test output folder until it reaches the folder holding Aurora.sln,
        ' which the schema and server paths are built from.
        While Not File.Exists(Path.Combine(root, "Aurora.sln"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Dim builder As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings("Valvivio").ConnectionString)
        Dim port As Integer = CInt(builder.DataSource.Split(","c)(1))
        ' Takes the first matching build output found anywhere under bin.
        Dim server As String = Directory.GetFiles(Path.Combine(root, "stubs", "SqlServerStandIn", "bin"), "SqlServerStandIn.dll", SearchOption.AllDirectories).First()

        _server = Process.Start(New ProcessStartInfo("dotnet", String.Format("""{0}"" --port {1} --schema ""{2}""", server, port, Path.Combine(root, "004_Valvivio", "Database", "Schema.sql"))) With {.UseShellExecute = False})
        Dim deadline As Date = Date.Now.AddSeconds(60)
        ' Polls for a TCP connection every 200 ms until one succeeds; after 60 seconds the
        ' SocketException is rethrown, and the fixture fails.
        Do
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Exit Do
                End Using
            Catch ex As SocketException
                If Date.Now > deadline Then Throw
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _server.Kill()
        _server.Dispose()
    End Sub

End Class

''' <summary>
''' Binds the "Database" name used on the test classes to this fixture, so xUnit starts one server
''' for all of them and does not run those classes in parallel.
''' </summary>
<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of DatabaseFixture)
End Class
