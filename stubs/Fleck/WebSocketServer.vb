' Stand-in for Fleck's WebSocketServer (Fleck is not served here): listens on the location's
' address and port and hands each client that completes the WebSocket upgrade to the handler.
Imports System.Net
Imports System.Net.Sockets

Public Class WebSocketServer
    Implements IDisposable

    Private mListener As TcpListener
    Private mDisposed As Boolean

    Public Property RestartAfterListenError As Boolean

    Public Sub New(location As String, Optional supportDualStack As Boolean = True)
        ' The scheme is ignored, so a wss location gets no TLS here, whereas Fleck secures wss
        ' through its Certificate property, which this stub lacks.
        Dim uri As New Uri(location)
        mListener = New TcpListener(IPAddress.Parse(uri.Host.Trim("["c, "]"c)), uri.Port)
        If supportDualStack AndAlso mListener.LocalEndpoint.AddressFamily = AddressFamily.InterNetworkV6 Then
            ListenerSocket.DualMode = True
        End If
    End Sub

    Public ReadOnly Property ListenerSocket As Socket
        Get
            Return mListener.Server
        End Get
    End Property

    Public Sub Start(config As Action(Of WebSocketConnection))
        mListener.Start()
        Dim acceptThread As New Thread(Sub() AcceptLoop(config))
        acceptThread.IsBackground = True
        acceptThread.Start()
    End Sub

    Private Sub AcceptLoop(config As Action(Of WebSocketConnection))
        Do
            Try
                Dim client = mListener.AcceptTcpClient()
                client.NoDelay = ListenerSocket.NoDelay
                Dim connectionThread As New Thread(Sub() WebSocketConnection.Serve(client, config))
                connectionThread.IsBackground = True
                connectionThread.Start()
            Catch ex As Exception When mDisposed
                Return
            Catch ex As SocketException
                If Not RestartAfterListenError Then Return
                mListener.Stop()
                mListener.Start()
            End Try
        Loop
    End Sub

    ' Stops listening; the clients already connected stay.
    Public Sub Dispose() Implements IDisposable.Dispose
        mDisposed = True
        mListener.Stop()
    End Sub
End Class
