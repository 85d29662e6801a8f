' Starts SqlServer.exe under mono on a free local port with a new database file, waits until it
' accepts connections, and gives tests the connection string for their Handler. Query opens that
' file directly with SQLite, so tests can seed and inspect rows. Dispose kills the process and
' deletes the file. FreePort and WaitForPort are also used by MailServersFixture.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

''' <summary>
''' Starts the SQL Server stand-in on a free port of 127.0.0.1 with a fresh database file, and stops it after.
''' </summary>
Public Class SqlServerFixture
    Implements IDisposable

    Public ReadOnly DatabaseFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString & ".db")
    Public ReadOnly ConnectionString As String
    Private ReadOnly _process As Process

    Public Sub New()
        Dim iPort As Integer = FreePort()
        ConnectionString = "Server=127.0.0.1," & iPort & ";User ID=sa;Password=x;Encrypt=False;Pooling=False"
        ' The working directory lets the relative SqlServer.exe resolve beside the test assembly.
        _process = Process.Start(New ProcessStartInfo("mono", "SqlServer.exe " & iPort & " " & DatabaseFile) With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False})
        WaitForPort(iPort)
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 lets the OS pick a free port, which is released at once so the server can bind
        ' it.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    Public Shared Sub WaitForPort(iPort As Integer)
        ' One hundred tries, 100 ms apart, give the server about ten seconds.
        For i As Integer = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", iPort)
                End Using
                Return
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Throw New TimeoutException("Nothing listens on port " & iPort)
    End Sub

    ''' <summary>
    ''' Runs SQL straight on the database file, past the server.
    ''' </summary>
    Public Function Query(sSQL As String) As DataTable
        ' Tests pass several statements separated by semicolons in one call, and statements that
        ' return no rows give an empty table.
        Using conn As New SqliteConnection("Data Source=" & DatabaseFile & ";Version=3"), da As New SqliteDataAdapter(sSQL, conn)
            Query = New DataTable
            da.Fill(Query)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
        ' The process must have ended before its database file is deleted.
        _process.WaitForExit()
        File.Delete(DatabaseFile)
    End Sub

End Class
