' Stand-in for KillALot's monitor server, which can't be had: a small HTTP server run by Mono
' (stubs/run starts it on 127.0.0.1 and points http_proxy at it, so it answers for every host name).
'   /api/keepalive              each call's query is a line of monitor/keepalive.log; answers OK
'   /api/getMinuteHour          the minutes left until the next full hour (1 to 60)
'   /api/getIni/<mac>/<host>    the file monitor/ini/<host>.ini that a try or a test puts there; else 404
' Files are relative to the working folder (the run folder). It ships no INI.
Imports System.IO
Imports System.Net
Imports System.Text

Module Program

    Sub Main(ByVal args As String())
        Directory.CreateDirectory(Path.Combine("monitor", "ini"))
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://*:" & args(0) & "/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim parts As String() = context.Request.Url.AbsolutePath.Split("/"c)
            Dim status As Integer = 200
            Dim body As String = ""
            If context.Request.Url.AbsolutePath = "/api/keepalive" Then
                File.AppendAllText(Path.Combine("monitor", "keepalive.log"), context.Request.Url.Query & vbLf)
                body = "OK"
            ElseIf context.Request.Url.AbsolutePath = "/api/getMinuteHour" Then
                body = (60 - Now.Minute).ToString()
            ElseIf parts.Length = 5 AndAlso parts(1) = "api" AndAlso parts(2) = "getIni" AndAlso _
                   File.Exists(Path.Combine("monitor", "ini", Path.GetFileName(parts(4)) & ".ini")) Then
                body = File.ReadAllText(Path.Combine("monitor", "ini", Path.GetFileName(parts(4)) & ".ini"))
            Else
                status = 404
                body = "Not Found"
            End If
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            context.Response.StatusCode = status
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

End Module
