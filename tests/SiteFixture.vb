Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

''' <summary>Serves the site with the start command on a free loopback port, for the tests' requests.</summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' Four levels up from the test assembly's directory, where the start script and the src folder
    ''' are expected.
    ''' </summary>
    Public ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../.."))
    Public ReadOnly BaseUrl As String
    Private ReadOnly site As Process

    Public Sub New()
        ' Port 0 lets the operating system choose a free port. The listener is stopped just before
        ' the site starts, so the site can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        BaseUrl = "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim info As New ProcessStartInfo("bash", Path.Combine(Root, "start")) With {.UseShellExecute = False}
        info.EnvironmentVariables("PORT") = CType(listener.LocalEndpoint, IPEndPoint).Port.ToString()
        listener.Stop()
        site = Process.Start(info)
        Using client As New HttpClient()
            ' Polls the error page once a second, up to 300 times. Connection failures surface
            ' from .Result as AggregateException and are ignored until the page answers with a
            ' success status.
            For i As Integer = 1 To 300
                Try
                    If client.GetAsync(BaseUrl & "/Errors/Default.aspx").Result.IsSuccessStatusCode Then Return
                Catch ex As AggregateException
                End Try
                Threading.Thread.Sleep(1000)
            Next
        End Using
        Throw New TimeoutException("the site did not start")
    End Sub

    ''' <summary>Runs SQL on the site's database with the values as @p0, @p1, ...; returns the first column of the first row.</summary>
    Public Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As Object
        ' Each call opens its own connection to the SQLite file under src/App_Data. ExecuteScalar
        ' returns Nothing when the statement yields no rows.
        Using connection As New SqliteConnection("Data Source=" & Path.Combine(Root, "src/App_Data/Obsalia.sqlite")), command As New SqliteCommand(text, connection)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            connection.Open()
            Return command.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill sends its default signal to the process started from the start script, then the
        ' fixture waits for that process to exit.
        Process.Start("kill", site.Id.ToString()).WaitForExit()
        site.WaitForExit()
    End Sub

End Class
