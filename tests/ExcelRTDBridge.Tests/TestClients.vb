Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Xunit

''' <summary>
''' Starts one bridge for all tests, as Form1 does, with its settings file beside the test assembly
''' moving the WebSocket server to TestPort, and QuickChannel's files in a folder of its own.
''' </summary>
Module TestBridge
    Public Const TestPort As Integer = 31325
    Public ReadOnly ChannelFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "channels")
    Private mBridge As clsGarterexBridge

    Public Sub EnsureStarted()
        SyncLock ChannelFolder
            If mBridge IsNot Nothing Then Return
            If Directory.Exists(ChannelFolder) Then Directory.Delete(ChannelFolder, True)
            Directory.CreateDirectory(ChannelFolder)
            Environment.SetEnvironmentVariable("QUICKCHANNEL_DIR", ChannelFolder)
            File.WriteAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GarterexBridgeConfig.xml"),
                              "<settings><port>" & TestPort & "</port><logging>true</logging></settings>")
            mBridge = New clsGarterexBridge
            mBridge.Start()
            Thread.Sleep(500)
        End SyncLock
    End Sub

    ''' <summary>What the bridge wrote to a channel's file, taken as Excel's side takes it; waits up to 5 s for it.</summary>
    Public Function TakeChannel(channel As String) As String
        Dim file = Path.Combine(ChannelFolder, channel)
        For i = 1 To 50
            Dim text = If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
            If text <> "" Then
                IO.File.WriteAllText(file, "")
                Return text
            End If
            Thread.Sleep(100)
        Next
        Return ""
    End Function

    Public Sub WriteChannel(channel As String, text As String)
        File.WriteAllText(Path.Combine(ChannelFolder, channel), text)
    End Sub
End Module

''' <summary>A WebSocket client of the bridge that keeps what arrives in a queue.</summary>
Public Class TestSocket
    Implements IDisposable

    Private ReadOnly mSocket As New ClientWebSocket
    Private ReadOnly mReceived As New BlockingCollection(Of String)

    Public Sub New(Optional origin As String = Nothing)
        EnsureStarted()
        If origin IsNot Nothing Then mSocket.Options.SetRequestHeader("Origin", origin)
        mSocket.ConnectAsync(New Uri("ws://127.0.0.1:" & TestPort & "/"), CancellationToken.None).Wait()
        Dim receiver As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True}
        receiver.Start()
    End Sub

    Private Sub ReceiveLoop()
        Dim buffer(65535) As Byte
        Try
            Dim text As New StringBuilder
            Do
                Dim result = mSocket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).Result
                If result.MessageType = WebSocketMessageType.Close Then Exit Do
                text.Append(Encoding.UTF8.GetString(buffer, 0, result.Count))
                If result.EndOfMessage Then
                    mReceived.Add(text.ToString())
                    text.Clear()
                End If
            Loop
        Catch ex As Exception
        End Try
        mReceived.Add(Nothing)
    End Sub

    Public Sub Send(text As String)
        mSocket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(text)), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
    End Sub

    ''' <summary>The next message, Nothing once the bridge closed the socket, or "(none)" after the wait.</summary>
    Public Function Receive(Optional milliseconds As Integer = 6000) As String
        Dim text As String = Nothing
        If mReceived.TryTake(text, milliseconds) Then Return text
        Return "(none)"
    End Function

    ''' <summary>Answers the bridge's AUTH message as the RTD add-in's client does.</summary>
    Public Shared Function Authenticated(mode As String, channel As String) As TestSocket
        Dim client As New TestSocket
        Dim code = client.Receive().Split(ControlChars.Tab)(1)
        client.Send(clsMisc.MD5HashText("bridge!" & code) & vbTab & mode & vbTab & channel)
        Return client
    End Function

    ''' <summary>An Excel session on the channel, once the bridge has sent it the topic list "2, A=x".</summary>
    Public Shared Function ExcelSession(channel As String) As TestSocket
        EnsureStarted()
        WriteChannel(channel & "_TotalTopicList", "2" & vbCr & "A=x")
        Dim excel = Authenticated("Excel", channel)
        Assert.Equal("TOPICS" & vbTab & "2" & vbCr & "A=x", excel.Receive())
        Return excel
    End Function

    ''' <summary>An API client of the channel's Excel session.</summary>
    Public Shared Function ApiClient(channel As String, wantStreaming As Boolean) As TestSocket
        Dim api As New TestSocket
        api.Receive()
        api.Send("{""channel"":""" & channel & """,""wantStreaming"":" & LCase(wantStreaming.ToString()) & "}")
        Assert.Equal("{""status"":""connected"",""channel"":""" & channel & """}", api.Receive())
        Return api
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            mSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None).Wait(2000)
        Catch ex As Exception
        End Try
    End Sub
End Class
