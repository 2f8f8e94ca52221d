Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>Runs the SQL Server stand-in of stubs/SqlServer on a free loopback port over a new SQLite file.</summary>
Public Class SqlServerTests
    Implements IDisposable

    Private ReadOnly _server As Process
    Private ReadOnly _connectionString As String

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim database = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".db")
        _server = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe")}"" {port} ""{database}""") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        _server.StandardOutput.ReadLine()
        _connectionString = $"Data Source=127.0.0.1,{port}"
        Execute(New SqlConnection(_connectionString), Schema, Seed)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each test instance starts its own server, so each one is killed here.
        _server.Kill()
    End Sub

    <Fact>
    Public Sub SqlProviderWithBothConstructors()
        CheckProvider(New SqlTranslationProvider(_connectionString), Function() New SqlConnection(_connectionString))
        ' The first check updated and inserted rows. Deleting everything and reseeding makes the
        ' second check start from the same rows.
        Execute(New SqlConnection(_connectionString), "DELETE FROM [Translations]", Seed)
        CheckProvider(New SqlTranslationProvider(_connectionString, "Translations", "Key", "Text", "LanguageID", "UserDefined"), Function() New SqlConnection(_connectionString))
    End Sub

End Class
