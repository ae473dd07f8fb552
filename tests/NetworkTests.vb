Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports EAI_Utils
Imports Xunit

' Tests outside the "Database" collection: nothing listens at ConDB_APS, so errors go to the daily file.
Public Class NetworkTests

    ' Answers each request with its method, path, content type, user and body, or 500 for /fail.
    Private Function Serve(ByVal scheme As AuthenticationSchemes, ByVal count As Integer, ByVal port As Integer) As Threading.Tasks.Task
        Dim listener As New HttpListener With {.AuthenticationSchemes = scheme}
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Return Threading.Tasks.Task.Run(
            Sub()
                For i As Integer = 1 To count
                    Dim context As HttpListenerContext = listener.GetContext()
                    Dim request As HttpListenerRequest = context.Request
                    Dim user As String = If(context.User Is Nothing, "", CType(context.User.Identity, HttpListenerBasicIdentity).Name & ":" & CType(context.User.Identity, HttpListenerBasicIdentity).Password)
                    Dim reply As String = request.HttpMethod & " " & request.Url.PathAndQuery & " " & request.ContentType & " " & user & " " & New StreamReader(request.InputStream).ReadToEnd()
                    If request.Url.AbsolutePath = "/fail" Then context.Response.StatusCode = 500
                    Dim data() As Byte = Text.Encoding.ASCII.GetBytes(reply)
                    context.Response.OutputStream.Write(data, 0, data.Length)
                    context.Response.Close()
                Next
                listener.Close()
            End Sub)
    End Function

    <Fact>
    Public Sub SendsAnonymousRequests()
        Dim server = Serve(AuthenticationSchemes.Anonymous, 3, 18080)
        Dim http As New clsHTTP
        Assert.Equal("GET /get?a=1&b=2 application/x-www-form-urlencoded  ", http.funSendHTTPRequest("http://127.0.0.1:18080/get", "a=1&b=2", "GET"))
        Assert.Equal("POST /post application/x-www-form-urlencoded  x=1", http.funSendHTTPRequest("http://127.0.0.1:18080/post", "x=1", "POST", "", ""))
        Assert.Null(http.funSendHTTPRequest("http://127.0.0.1:18080/fail", "", "GET"))
        Assert.Contains(" - [ERROR] - Error on HTTP request: ", LogFileText())
        server.Wait(5000)
    End Sub

    <Fact>
    Public Sub SendsRequestsWithCredentials()
        Dim server = Serve(AuthenticationSchemes.Basic, 4, 18081)
        Dim http As New clsHTTP
        Assert.Equal("POST /post text/xml user:secret <a/>", http.funSendHTTPRequest("http://127.0.0.1:18081/post", "<a/>", "POST", "user", "secret", "text/xml"))
        Dim put As String = http.funSendHTTPRequest("http://127.0.0.1:18081/conf/", "<conf/>", "PUT", "user", "secret")
        Assert.Matches("^PUT /conf/NORREZA_Conf_[0-9a-f-]{36}\.xml application/x-www-form-urlencoded user:secret <conf/>$", put)
        Assert.Null(http.funSendHTTPRequest("http://127.0.0.1:18081/fail", "", "GET", "user", "secret"))
        server.Wait(5000)
    End Sub

    <Fact>
    Public Sub LogsToTheDailyFileWhenTheDatabaseIsUnreachable()
        Call New clsLog4Net().LogError("unreachable 'db'")
        Assert.Matches(" - \[ERROR\] - unreachable ''db''\r?\n", LogFileText())
    End Sub

    <Fact>
    Public Sub SendsTheSupportMailOverSmtp()
        Dim listener As New TcpListener(IPAddress.Loopback, 2525)
        listener.Start()
        Dim received = Threading.Tasks.Task.Run(
            Function()
                Using client As TcpClient = listener.AcceptTcpClient()
                    Dim reader As New StreamReader(client.GetStream())
                    Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Dim transcript As New Text.StringBuilder()
                    writer.WriteLine("220 ready")
                    Do
                        Dim line As String = reader.ReadLine()
                        transcript.AppendLine(line)
                        If line = "DATA" Then
                            writer.WriteLine("354 go on")
                            Do
                                line = reader.ReadLine()
                                transcript.AppendLine(line)
                            Loop Until line = "."
                        End If
                        writer.WriteLine(If(line = "QUIT", "221 bye", "250 ok"))
                        If line = "QUIT" Then Return transcript.ToString()
                    Loop
                End Using
            End Function)
        Dim mail As New clsSendMail
        Assert.Equal("0|", mail.sendEAISupportEmail("Alert", "<b>failed</b>", 1))
        listener.Stop()
        Dim text As String = received.Result
        Assert.Contains("MAIL FROM:<EAI_Support>", text)
        Assert.Contains("RCPT TO:<support@example.com>", text)
        Assert.Contains("Subject: Alert", text)
        Assert.Contains("Content-Type: text/html", text)
        Assert.Contains(Environment.NewLine & "<b>failed</b>" & Environment.NewLine & "." & Environment.NewLine, text)
        Try
            SetAppSetting("Mail_Server", "127.0.0.1:1")
            Assert.StartsWith("-1|Error Sending Mail - 127.0.0.1:1 - ", mail.sendEAISupportEmail("Alert", "x", 0))
        Finally
            SetAppSetting("Mail_Server", "127.0.0.1:2525")
        End Try
    End Sub
End Class
