' Stand-in for Fleck's WebSocketConnection (Fleck is not served here): does the HTTP upgrade
' handshake itself and hands the framing on to System.Net.WebSockets.WebSocketProtocol.
Imports System.IO
Imports System.Net.Sockets
Imports System.Net.WebSockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading.Tasks

''' <summary>
''' Carries only Id and Origin, while Fleck's connection info also gives the path, host, headers,
''' cookies and client address.
''' </summary>
Public Class WebSocketConnectionInfo
    Public ReadOnly Property Id As Guid = Guid.NewGuid()
    Public Property Origin As String
End Class

Public Class WebSocketConnection
    Private mSocket As WebSocket
    Private mSendLock As New Object
    Private mSending As Task = Task.FromResult(0)

    Public ReadOnly Property ConnectionInfo As New WebSocketConnectionInfo
    Public Property OnOpen As Action
    Public Property OnClose As Action
    Public Property OnMessage As Action(Of String)
    Public Property OnError As Action(Of Exception)

    Friend Shared Sub Serve(client As TcpClient, config As Action(Of WebSocketConnection))
        Using client
            Try
                Dim stream = client.GetStream()
                Dim connection As New WebSocketConnection
                Dim key = ReadUpgradeKey(stream, connection.ConnectionInfo)
                If key Is Nothing Then Return
                Dim accept = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
                Dim reply = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf &
                                                    "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & accept & vbCrLf & vbCrLf)
                stream.Write(reply, 0, reply.Length)

                connection.mSocket = WebSocketProtocol.CreateFromStream(stream, True, Nothing, TimeSpan.Zero)
                config(connection)
                connection.Receive()
            Catch ex As IOException
                ' the client went during the handshake
            End Try
        End Using
    End Sub

    ' Reads the client's HTTP upgrade request into info (its Origin header); returns its Sec-WebSocket-Key, or
    ' Nothing when there is none.
    Private Shared Function ReadUpgradeKey(stream As Stream, info As WebSocketConnectionInfo) As String
        Dim request As New StringBuilder
        Do Until request.ToString().EndsWith(vbCrLf & vbCrLf)
            Dim b = stream.ReadByte()
            If b < 0 Then Return Nothing
            request.Append(ChrW(b))
        Loop
        Dim key As String = Nothing
        For Each line In request.ToString().Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim parts = line.Split({":"c}, 2)
            If parts.Length = 2 AndAlso parts(0).Trim().Equals("Sec-WebSocket-Key", StringComparison.OrdinalIgnoreCase) Then
                key = parts(1).Trim()
            ElseIf parts.Length = 2 AndAlso parts(0).Trim().Equals("Origin", StringComparison.OrdinalIgnoreCase) Then
                info.Origin = parts(1).Trim()
            End If
        Next
        Return key
    End Function

    Private Sub Receive()
        Try
            OnOpen?.Invoke()
            Dim buffer(8191) As Byte
            Dim message As New MemoryStream
            Do
                Dim result = mSocket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).Result
                If result.MessageType = WebSocketMessageType.Close Then
                    If mSocket.State = WebSocketState.CloseReceived Then Close()
                    Exit Do
                End If
                message.Write(buffer, 0, result.Count)
                If result.EndOfMessage Then
                    ' Binary messages are dropped here, whereas Fleck hands them to an OnBinary
                    ' callback, which this stub lacks.
                    If result.MessageType = WebSocketMessageType.Text Then
                        OnMessage?.Invoke(Encoding.UTF8.GetString(message.ToArray()))
                    End If
                    message.SetLength(0)
                End If
            Loop
        Catch ex As Exception
            OnError?.Invoke(ex)
        End Try
        OnClose?.Invoke()
    End Sub

    ' Queues the message behind those before it and returns, as Fleck does; a send that fails goes to OnError.
    Public Sub Send(message As String)
        ' Send returns nothing here, whereas Fleck's Send returns a Task the caller can wait on.
        Dim data As New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(message))
        SyncLock mSendLock
            mSending = mSending.ContinueWith(Function(previous) mSocket.SendAsync(data, WebSocketMessageType.Text, True, CancellationToken.None)).Unwrap()
            mSending.ContinueWith(Sub(sent) OnError?.Invoke(sent.Exception), TaskContinuationOptions.OnlyOnFaulted)
        End SyncLock
    End Sub

    Public Sub Close()
        Try
            SyncLock mSendLock
                mSending.ContinueWith(Function(previous) mSocket.CloseOutputAsync(WebSocketCloseStatus.NormalClosure, "", CancellationToken.None)).Unwrap().Wait(1000)
            End SyncLock
        Catch ex As Exception
            ' already closed
        End Try
    End Sub
End Class
