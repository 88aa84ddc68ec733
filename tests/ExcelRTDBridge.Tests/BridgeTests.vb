Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Tests run against the one bridge TestBridge starts, through TestSocket clients, its HTTP port
''' and the channel files; most take a fresh channel so their files and sessions stay apart.
''' </summary>
Public Class BridgeTests
    ''' <summary>
    ''' Starts nothing: each test using it first makes a TestSocket, whose constructor calls
    ''' EnsureStarted.
    ''' </summary>
    Private Shared ReadOnly Http As New HttpClient With {.BaseAddress = New Uri("http://localhost:31316/")}

    ''' <summary>
    ''' Gives "ch" plus 32 hex digits, a name no other test uses, so its channel files start absent.
    ''' </summary>
    Private Shared Function NewChannel() As String
        Return "ch" & Guid.NewGuid().ToString("N")
    End Function

    <Fact>
    Public Sub Start_ServesWebSocketOnConfiguredPortAndHttp()
        Using client As New TestSocket
            ' A connection first gets AUTH, a tab and a 32-hex-digit code, which Authenticated
            ' hashes to log in.
            Assert.Matches("^AUTH\t[0-9a-f]{32}$", client.Receive())
        End Using
        Dim response = Http.GetAsync("nochannel").Result
        Assert.Equal(HttpStatusCode.BadRequest, response.StatusCode)
        Assert.Equal("{""errorMessage"":""Invalid request""}", response.Content.ReadAsStringAsync().Result)
    End Sub

    ' Starts the exe itself, as the README does, beside a tray (trayer) on the tests' X display, with
    ' its WebSocket server moved to port 31335, and picks "Terminate bridge" from its tray menu.
    <Fact>
    Public Sub Stop_TrayMenuTerminateBridgeEndsTheProgram()
        ' The exe runs from a copy of the test output folder so its settings file doesn't replace
        ' the shared bridge's; only files are copied, not subfolders.
        Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "app")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        For Each file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        ' Overwrites the copied settings, so this instance listens on 31335, apart from the shared
        ' bridge's TestPort.
        IO.File.WriteAllText(Path.Combine(folder, "GarterexBridgeConfig.xml"), "<settings><port>31335</port></settings>")
        Using tray = Process.Start("trayer", "--edge top --align left --widthtype request --height 32 --SetDockType false")
            Thread.Sleep(1000)
            Dim app = Process.Start(New ProcessStartInfo("mono", "ExcelRTDBridge.exe") With {
                .WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardError = True})
            Try
                ' Up to 100 tries 200 ms apart, about 20 s, until the port accepts a connection;
                ' if none does, the test goes on regardless.
                For i = 1 To 100
                    Try
                        Using probe As New TcpClient("127.0.0.1", 31335)
                        End Using
                        Exit For
                    Catch ex As SocketException
                        Thread.Sleep(200)
                    End Try
                Next
                Thread.Sleep(1000)
                ' The right-click at (12, 16) falls inside trayer's 32-pixel bar at the top left,
                ' where the icon sits; the next two steps move onto the menu entry and click it.
                Xdotool("mousemove 12 16 click 3")
                Xdotool("mousemove 100 30")
                Xdotool("click 1")
                Assert.True(app.WaitForExit(10000))
            Finally
                ' Runs even after a failed assert, so no stray app or tray outlives the test.
                If Not app.HasExited Then app.Kill()
                tray.Kill()
            End Try
        End Using
    End Sub

    Private Shared Sub Xdotool(arguments As String)
        ' Waits for xdotool, then a further second so the menu can appear before the next step.
        Process.Start("xdotool", arguments).WaitForExit()
        Thread.Sleep(1000)
    End Sub

    <Fact>
    Public Sub WithoutExcelSession_ClientsGetErrors()
        Using client As New TestSocket
            client.Receive()
            ' With no channel the client gets an error, then the bridge closes the socket, which
            ' ReceiveLoop marks with Nothing.
            client.Send("{""wantStreaming"":true}")
            Assert.Equal("{""error"":""must-provide-channel""}", client.Receive())
            Assert.Null(client.Receive())
        End Using
        Using client As New TestSocket
            client.Receive()
            client.Send("{""channel"":""1,000""}")
            Assert.Equal("{""error"":""no-active-app"",""channel"":""1,000""}", client.Receive())
        End Using
        ' A foreign Origin is closed before even AUTH is sent.
        Using client As New TestSocket("http://example.com")
            Assert.Null(client.Receive())
        End Using
        Using client As New TestSocket
            client.Receive()
            ' Hashing a wrong code instead of the AUTH code fails login and closes the socket.
            client.Send(clsMisc.MD5HashText("bridge!wrong") & vbTab & "Excel" & vbTab & "nobody")
            Assert.Equal("ERR:Authentication failed", client.Receive())
            Assert.Null(client.Receive())
        End Using
        ' With no Excel session a request action gets this body, and an unknown action gets 400.
        Assert.Equal("ERR:excel-rtd-not-running", Http.GetStringAsync("nobody/request?a=1").Result)
        Assert.Equal(HttpStatusCode.BadRequest, Http.GetAsync("nobody/other").Result.StatusCode)
        ' A page of this machine gets through; one of another site is refused.
        For Each answer In New Dictionary(Of String, String) From {
                {"http://localhost:8080", "ERR:excel-rtd-not-running"}, {"http://example.com", "{""errorMessage"":""Invalid request""}"}}
            Dim fromPage As New HttpRequestMessage(HttpMethod.Get, "nobody/request?a=1")
            fromPage.Headers.Add("Origin", answer.Key)
            ' localhost:8080 gets the same answer as no Origin, while example.com gets the
            ' malformed-request body.
            Assert.Equal(answer.Value, Http.SendAsync(fromPage).Result.Content.ReadAsStringAsync().Result)
        Next
    End Sub

    <Fact>
    Public Sub ExcelSession_RelaysTopicsCommandsAndData()
        Dim channel = NewChannel()
        Using excel = TestSocket.ExcelSession(channel)
            ' By now the bridge has written this to the _Excel file; TakeChannel empties the file,
            ' so later takes see only new writes.
            Assert.Equal("tm" & vbLf & "1" & vbCr & "A" & vbLf, TakeChannel(channel & "_Excel"))
            WriteChannel(channel & "_ExcelCmd", "job7" & vbTab & "refresh")
            Assert.Equal("JOBLIST" & vbTab & "job7" & vbTab & "refresh", excel.Receive())

            ' HEARTBEAT gets no reply: the Excel socket's next message, checked below, is TOPICS.
            excel.Send("HEARTBEAT")
            excel.Send("EXCELSEND" & vbTab & "A" & vbLf & "42")
            Assert.Equal("A" & vbLf & "42", TakeChannel(channel & "_Excel"))
            ' A job result goes to a file named by the channel, an underscore and the job id.
            excel.Send("EXCELJOBRESULT" & vbTab & "job7" & vbTab & "done")
            Assert.Equal("done", TakeChannel(channel & "_job7"))

            ' A new list is sent on; one whose id is 1 also gets blank values again.
            WriteChannel(channel & "_TotalTopicList", "1" & vbCr & "A=x" & vbCr & "B=y")
            Assert.Equal("TOPICS" & vbTab & "1" & vbCr & "A=x" & vbCr & "B=y", excel.Receive())
            Assert.StartsWith("tm" & vbLf & "1" & vbCr & "A" & vbLf & vbCr & "B" & vbLf, TakeChannel(channel & "_Excel"))
        End Using
    End Sub

    <Fact>
    Public Sub ApiClient_RequestGoesToExcelAndResultComesBack()
        Dim channel = NewChannel()
        Using excel = TestSocket.ExcelSession(channel), api = TestSocket.ApiClient(channel, False)
            ' The ping is neither forwarded nor answered: the next messages Excel and the client
            ' get are the request and its result.
            api.Send("{""ping"":true}")
            api.Send("{""commandType"":""Quote.Get"",""symbol"":""EURUSD""}")
            ' Field 0 is REQUEST, field 2 the id that routes the answer back, and field 3 the
            ' client's JSON unchanged.
            Dim request = excel.Receive().Split(ControlChars.Tab)
            Assert.Equal({"REQUEST", "{""commandType"":""Quote.Get"",""symbol"":""EURUSD""}"}, {request(0), request(3)})

            ' The result holds a tab of its own yet arrives whole, so only the first two tabs
            ' split the message.
            excel.Send("REQUESTRESULT" & vbTab & request(2) & vbTab & "{""bid"":" & vbTab & "1.25}")
            Assert.Equal("{""bid"":" & vbTab & "1.25}", api.Receive())
            api.Send("{""symbol"":""EURUSD""}")
            Assert.Equal("{""error"":""invalid-request""}", api.Receive())
        End Using
    End Sub

    <Fact>
    Public Sub Http_QueryAndPostGoToExcelAndXmlHasDates()
        Dim channel = NewChannel()
        Using excel = TestSocket.ExcelSession(channel)
            ' Left pending: the GET only completes once Excel answers with REQUESTRESULT.
            Dim pending = Http.GetAsync(channel & "/request?candle-size=5&live=true&symbol=EURUSD")
            Dim request = excel.Receive().Split(ControlChars.Tab)
            ' The query becomes JSON: candle-size=5 nests as candle.size with the number 5, and
            ' live=true becomes a Boolean, not a string.
            Dim json = JObject.Parse(request(3))
            Assert.Equal(5, CInt(json("candle")("size")))
            Assert.Equal(JTokenType.Boolean, json("live").Type)
            Assert.Equal("EURUSD", CStr(json("symbol")))
            excel.Send("REQUESTRESULT" & vbTab & request(2) & vbTab & "{""ok"":true}")
            Dim response = pending.Result
            Assert.Equal("application/json", response.Content.Headers.ContentType.MediaType)
            Assert.Equal("{""ok"":true}", response.Content.ReadAsStringAsync().Result)

            pending = Http.PostAsync(channel & "/command/xml", New StringContent("{""commandType"":""Quote.Get""}"))
            request = excel.Receive().Split(ControlChars.Tab)
            Assert.Equal("{""commandType"":""Quote.Get""}", request(3))
            ' 86,400,000 ms is 86,400 s, one day after the Unix epoch, hence 1970/01/02 00:00:00
            ' in the XML.
            excel.Send("REQUESTRESULT" & vbTab & request(2) & vbTab & "{""quote"":{""time"":86400000,""bid"":2}}")
            Assert.Equal("<response><quote><time>1970/01/02 00:00:00</time><bid>2</bid></quote></response>",
                         pending.Result.Content.ReadAsStringAsync().Result)
        End Using
    End Sub

    <Fact>
    Public Sub Streaming_GoesToAllOrToOneClientThatWantsIt()
        Dim channel = NewChannel()
        Using excel = TestSocket.ExcelSession(channel), one = TestSocket.ApiClient(channel, True),
              other = TestSocket.ApiClient(channel, True), quiet = TestSocket.ApiClient(channel, False)
            one.Send("{""commandType"":""Stream.Start""}")
            ' Field 1 names the sending client, and STREAMING takes the same id to address it.
            Dim oneId = excel.Receive().Split(ControlChars.Tab)(1)

            ' An empty id reaches every client that wants streaming: one and other, not quiet.
            excel.Send("STREAMING" & vbTab & vbTab & "tick1")
            Assert.Equal("tick1", one.Receive())
            Assert.Equal("tick1", other.Receive())
            ' With one's id only one gets the tick; other waits 1 s and gets nothing.
            excel.Send("STREAMING" & vbTab & oneId & vbTab & "tick2")
            Assert.Equal("tick2", one.Receive())
            Assert.Equal("(none)", other.Receive(1000))
            ' quiet's queue would still hold tick1 had it been sent there, so it got neither tick.
            Assert.Equal("(none)", quiet.Receive(100))
        End Using
    End Sub

    <Fact>
    Public Sub Sender_WritesItsChannel()
        Dim channel = NewChannel()
        Using sender = TestSocket.Authenticated("Sender", channel)
            ' SEND writes the text after its second tab to the file named by the bare channel.
            sender.Send("SEND" & vbTab & "0" & vbTab & "price=1.5")
            Assert.Equal("price=1.5", TakeChannel(channel))
        End Using
    End Sub

    <Fact>
    Public Sub Receiver_RelaysItsChannel()
        Dim channel = NewChannel()
        Using receiver = TestSocket.Authenticated("Receiver", channel)
            WriteChannel(channel, "price=1.5")
            Assert.Equal("price=1.5", receiver.Receive())
        End Using
    End Sub

    <Fact>
    Public Sub CleanUp_RemovesCandleStoreAndTellsApiClientsExcelWent()
        Dim channel = NewChannel()
        ' Not in a Using: it is disposed below while watcher is still open.
        Dim excel = TestSocket.ExcelSession(channel)
        Using watcher = TestSocket.ApiClient(channel, False)
            Using owner = TestSocket.ApiClient(channel, False)
                owner.Send("{""commandType"":""CandleStore.Create""}")
                Dim request = excel.Receive().Split(ControlChars.Tab)
                ' The reply gives the store id cs9, which the bridge ties to owner.
                excel.Send("REQUESTRESULT" & vbTab & request(2) & vbTab &
                           "{""responseToCommandType"":""CandleStore.Create"",""candleStore"":{""candleStoreId"":""cs9""}}")
                owner.Receive()
            End Using
            ' Closing owner makes the bridge ask Excel to remove cs9, with empty client and
            ' request-id fields.
            Assert.Equal("REQUEST" & vbTab & vbTab & vbTab & "{""commandType"":""CandleStore.Remove"",""candleStoreId"":""cs9""}", excel.Receive())

            excel.Dispose()
            ' When Excel's socket closes, the remaining API client is told the channel
            ' disconnected.
            Assert.Equal("{""status"":""disconnected"",""channel"":""" & channel & """}", watcher.Receive())
        End Using
    End Sub
End Class
