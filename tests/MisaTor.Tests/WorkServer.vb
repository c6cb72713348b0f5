Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>Runs the WorkServer stand-in on a free port of 127.0.0.1, seeded afresh, for one test.</summary>
Public Class WorkServer
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly proc As Process

    Public Sub New()
        ' Port 0 lets the system choose a free loopback port. The port is read and the listener
        ' released so the stub process can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Url = "http://127.0.0.1:" & port
        ' The stub's executable is found by going five folders up from the test assembly's folder
        ' and into the stub's build output.
        Dim exe = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(WorkServer).Assembly.Location), "..", "..", "..", "..", "..", "stubs", "WorkServer", "bin", "Debug", "net48", "WorkServer.exe"))
        proc = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the stub prints a line containing "listening". If output ends before that,
        ' the process has ended and startup counts as failed.
        Do
            Dim line = proc.StandardOutput.ReadLine()
            If line Is Nothing Then Throw New InvalidOperationException("WorkServer did not start")
            If line.Contains("listening") Then Exit Do
        Loop
        ' Drains the rest of standard output in the background so a full pipe cannot stall the
        ' stub.
        Threading.Tasks.Task.Run(Sub() proc.StandardOutput.ReadToEnd())
    End Sub

    ''' <summary>GETs a path of the customer's API as the given user, for checking what the server holds.</summary>
    Public Function [Get](path As String, Optional user As String = "jsmith", Optional password As String = "secret1") As Newtonsoft.Json.Linq.JToken
        Using wc As New WebClient()
            ' Each call gets a new token through the password grant and sends it as X-Auth-Token.
            ' The path is then appended under customer 1.
            Dim token = Newtonsoft.Json.Linq.JObject.Parse(wc.UploadString(Url & "/auth/oauth2/token?grant_type=password&username=" & user & "&password=" & password, ""))("access_token").ToString()
            wc.Headers("X-Auth-Token") = token
            Return Newtonsoft.Json.Linq.JToken.Parse(wc.DownloadString(Url & "/api/v2/customers/1" & path))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kills the stub only if it is still running, then releases the process handle.
        If Not proc.HasExited Then proc.Kill()
        proc.Dispose()
    End Sub
End Class
