' Stand-in of the document server's Work REST API, for local runs and tests of MisaTor.
' Usage: mono WorkServer.exe <port> [seed.json]
' Listens on http://127.0.0.1:<port>/ only and runs until killed.
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web

Public Class Req
    Public Method As String
    Public Path As String
    Public Q As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Body As Byte() = New Byte() {}
    Public ContentType As String = ""
    Public Token As String = ""
    Public User As String = ""
    Public Sess As Session

    Public Function Text() As String
        Return Encoding.UTF8.GetString(Body)
    End Function

    Public Function Json() As JObject
        Dim t = Text().Trim()
        If t = "" Then Return New JObject()
        Try
            Return CType(ParseJson(t), JObject)
        Catch ex As Exception
            Throw New ApiError(400, "InvalidJson", "The request body is not a JSON object")
        End Try
    End Function

    Public Function Qv(key As String) As String
        Dim v As String = Nothing
        Return If(Q.TryGetValue(key, v), v, "")
    End Function
End Class

Public Class Resp
    Public Status As Integer = 200
    Public ContentType As String = "application/json; charset=utf-8"
    Public Body As Byte() = New Byte() {}
    Public ReadOnly Headers As New Dictionary(Of String, String)

    Public Shared Function Json(value As JToken, Optional status As Integer = 200) As Resp
        Return New Resp With {.Status = status, .Body = Encoding.UTF8.GetBytes(value.ToString(Formatting.None))}
    End Function

    Public Shared Function File(bytes As Byte(), fileName As String) As Resp
        Dim r As New Resp With {.ContentType = "application/octet-stream", .Body = bytes}
        ' Plain ASCII in the header: the client parses it with System.Net.Mime.ContentDisposition.
        Dim safe = New String(fileName.Select(Function(c) If(c < " "c OrElse c > "~"c OrElse c = """"c OrElse c = "\"c, "_"c, c)).ToArray())
        r.Headers("Content-Disposition") = "attachment; filename=""" & safe & """"
        Return r
    End Function
End Class

Public Module Program
    Public Sub Main(args As String())
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: WorkServer.exe <port> [seed.json]")
            Environment.Exit(2)
        End If
        Dim port = Integer.Parse(args(0))
        Dim seedPath = If(args.Length > 1, args(1), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.json"))
        Store.Load(seedPath)
        Dim listener As New HttpListener()
        Dim prefix = "http://127.0.0.1:" & port.ToString() & "/"
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("WorkServer listening on " & prefix)
        Console.Out.Flush()
        Do
            Dim ctx = listener.GetContext()
            ThreadPool.QueueUserWorkItem(Sub(state) Serve(ctx))
        Loop
    End Sub

    Private Sub Serve(ctx As HttpListenerContext)
        Dim res As Resp
        Dim req As New Req()
        Try
            req.Method = ctx.Request.HttpMethod.ToUpperInvariant()
            Dim raw = ctx.Request.RawUrl
            Dim qi = raw.IndexOf("?"c)
            req.Path = If(qi < 0, raw, raw.Substring(0, qi))
            If qi >= 0 Then
                For Each pair In raw.Substring(qi + 1).Split("&"c)
                    If pair = "" Then Continue For
                    Dim eq = pair.IndexOf("="c)
                    Dim k = Uri.UnescapeDataString(If(eq < 0, pair, pair.Substring(0, eq)))
                    req.Q(k) = If(eq < 0, "", Uri.UnescapeDataString(pair.Substring(eq + 1)))
                Next
            End If
            req.ContentType = If(ctx.Request.ContentType, "")
            req.Token = If(ctx.Request.Headers("X-Auth-Token"), "")
            If ctx.Request.HasEntityBody Then
                Using ms As New MemoryStream()
                    ctx.Request.InputStream.CopyTo(ms)
                    req.Body = ms.ToArray()
                End Using
            End If
            SyncLock Store.Gate
                res = Api.Dispatch(req)
            End SyncLock
        Catch ex As ApiError
            res = ErrorResp(ex.Status, ex.Code, ex.Message)
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            res = ErrorResp(400, "BadRequest", ex.Message)
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
            res = ErrorResp(500, "InternalError", ex.Message)
        End Try
        Try
            Console.WriteLine(req.Method & " " & ctx.Request.RawUrl & " -> " & res.Status.ToString())
            ctx.Response.StatusCode = res.Status
            ctx.Response.ContentType = res.ContentType
            For Each h In res.Headers
                ctx.Response.Headers(h.Key) = h.Value
            Next
            ctx.Response.ContentLength64 = res.Body.Length
            ctx.Response.OutputStream.Write(res.Body, 0, res.Body.Length)
            ctx.Response.OutputStream.Close()
        Catch ex As Exception
            Console.Error.WriteLine("write failed: " & ex.Message)
        End Try
    End Sub

    Public Function ErrorResp(status As Integer, code As String, message As String) As Resp
        Return Resp.Json(New JObject From {{"error", New JObject From {{"code", code}, {"message", message}}}}, status)
    End Function

    ' Form fields of the token request: from the query string and from an x-www-form-urlencoded body.
    Public Function FormFields(req As Req) As Dictionary(Of String, String)
        Dim f As New Dictionary(Of String, String)(req.Q, StringComparer.OrdinalIgnoreCase)
        If req.Body.Length > 0 AndAlso Not req.ContentType.StartsWith("multipart", StringComparison.OrdinalIgnoreCase) Then
            Dim nv = HttpUtility.ParseQueryString(Encoding.UTF8.GetString(req.Body))
            For Each k As String In nv.Keys
                If k IsNot Nothing Then f(k) = nv(k)
            Next
        End If
        Return f
    End Function

    ' Splits a multipart/form-data body into its "profile" JSON part and its file part.
    Public Sub Multipart(req As Req, ByRef profile As JObject, ByRef fileName As String, ByRef fileBytes As Byte())
        Dim m = Regex.Match(req.ContentType, "boundary=""?([^"";]+)""?", RegexOptions.IgnoreCase)
        If Not m.Success Then Throw New ApiError(400, "BadRequest", "Expected multipart/form-data with a boundary")
        Dim latin = Encoding.GetEncoding(28591)   ' one char per byte, so indexes match the bytes
        Dim body = latin.GetString(req.Body)
        profile = Nothing : fileName = Nothing : fileBytes = Nothing
        For Each part In body.Split(New String() {"--" & m.Groups(1).Value}, StringSplitOptions.None)
            Dim hEnd = part.IndexOf(vbCrLf & vbCrLf)
            If hEnd < 0 Then Continue For
            Dim headers = part.Substring(0, hEnd)
            Dim content = part.Substring(hEnd + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            Dim fm = Regex.Match(headers, "filename=""([^""]*)""", RegexOptions.IgnoreCase)
            If fm.Success Then
                fileName = Encoding.UTF8.GetString(latin.GetBytes(fm.Groups(1).Value))
                fileBytes = latin.GetBytes(content)
            ElseIf Regex.IsMatch(headers, "name\s*=\s*""profile""", RegexOptions.IgnoreCase) Then
                Try
                    profile = CType(ParseJson(Encoding.UTF8.GetString(latin.GetBytes(content))), JObject)
                Catch ex As Exception
                    Throw New ApiError(400, "InvalidJson", "The profile part is not a JSON object")
                End Try
            End If
        Next
        If profile Is Nothing Then Throw New ApiError(400, "BadRequest", "Missing the profile part")
        If fileBytes Is Nothing Then Throw New ApiError(400, "BadRequest", "Missing the file part")
    End Sub
End Module
