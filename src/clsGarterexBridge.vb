Imports Fleck
Imports System.Collections.Concurrent
Imports Newtonsoft
Imports System.IO
Imports System.Xml
Imports System.Net
Imports System.Threading

Public Class clsGarterexBridge
    Implements IDisposable

    ''' <summary>
    ''' Set once by Terminate. It stops new WebSocket sessions, the main loop, and re-arming of the
    ''' HTTP listener.
    ''' </summary>
    Private mTerminating As Boolean = False
    ''' <summary>
    ''' Signaled by Terminate so the main loop's wait returns at once instead of after its 100 ms
    ''' timeout.
    ''' </summary>
    Private mEventClose As New Threading.ManualResetEvent(False)


    ''' <summary>
    ''' Cleared, together with the event below, at the start of each outer loop pass. Setting it and
    ''' signaling the event ends the inner keep-alive loop, so a new pass begins.
    ''' </summary>
    Private mResetConnection As Boolean
    Private mEventConnectionReset As New Threading.ManualResetEvent(False)

    Private mFleck_NonSecure As Fleck.WebSocketServer
    ''' <summary>
    ''' Every open WebSocket session by SessionId, covering both app connections and API callers.
    ''' </summary>
    Private mWebSocketClientList As New ConcurrentDictionary(Of String, clsBridgeWebSocketClient)
    ''' <summary>
    ''' Maps an app or channel ID to the SessionId of the WebSocket client that serves it.
    ''' SubmitRequest routes requests through this map.
    ''' </summary>
    Private mExcelRTDApps As New ConcurrentDictionary(Of String, String)
    ''' <summary>
    ''' Maps an app ID to the set of caller SessionIds linked to it; key and value are both the
    ''' SessionId. Streaming data and app-termination notices go to these callers.
    ''' </summary>
    Private mWSAPICallers As New ConcurrentDictionary(Of String, ConcurrentDictionary(Of String, String))

    Private mHTTPListener As System.Net.HttpListener
    ''' <summary>
    ''' In-flight HTTP requests by their GUID, so results can find them. Each entry removes itself
    ''' when its request terminates.
    ''' </summary>
    Private mHTTPClients As New ConcurrentDictionary(Of String, clsBridgeHttpClient)

    Private mActiveWebsocketCandleStores As New ConcurrentDictionary(Of String, String) 'ID to sessionID mapping

    Private mSetting_DoLogging As Boolean = False
    ''' <summary>
    ''' Defaults. The config file can change the WebSocket port and logging, but not the HTTP port.
    ''' </summary>
    Private mSetting_WebSocketPortNormal As Integer = 31315
    Private mSetting_HTTPPort As Integer = 31316

    Friend Sub Log(Msg As String)
        If Me.mSetting_DoLogging Then Trace.WriteLine(Msg)
    End Sub

    ''' <summary>
    ''' Event log errors, such as a missing source or no rights, are swallowed, and the trace Log
    ''' call is then skipped too.
    ''' </summary>
    Private Sub WriteToSysLog(Msg As String)
        Try
            Dim myEventLog As EventLog = New System.Diagnostics.EventLog("Application")
            myEventLog.Source = "Excel RTD Bridge"

            myEventLog.WriteEntry(Msg)
            myEventLog.Dispose()
            Log(Msg)
        Catch ex As System.Exception
            'can't do anything about errors in writing to the log
        End Try
    End Sub

    ''' <summary>
    ''' Settings are loaded before the WebSocket port is used. The main loop and the HTTP listener
    ''' each run on their own thread.
    ''' </summary>
    Public Sub Start()
        WriteToSysLog("Starting Excel RTD bridge")

        Me.LoadAndReadSettings()

        Dim objThread As New Threading.Thread(AddressOf Me.MainThreadProc)
        objThread.Start()

        ' Binds the WebSocket server to the loopback address only.
        mFleck_NonSecure = New WebSocketServer("ws://127.0.0.1:" & mSetting_WebSocketPortNormal & "/", True)
        mFleck_NonSecure.RestartAfterListenError = True
        mFleck_NonSecure.ListenerSocket.NoDelay = True
        mFleck_NonSecure.Start(AddressOf OnFleckConnectionOpen)

        Me.StartHTTPListener()

    End Sub

    Private Sub OnFleckConnectionOpen(socket As Fleck.WebSocketConnection)
        If mTerminating Then
            Return
        End If
        ' Connections from pages with a non-local origin are closed without being registered.
        If Not clsMisc.IsLocalOrigin(socket.ConnectionInfo.Origin) Then
            socket.Close()
            Return
        End If
        Dim bws = New clsBridgeWebSocketClient(Me, socket)
        mWebSocketClientList(bws.SessionId) = bws
    End Sub

    ''' <summary>
    ''' Reads GarterexBridgeConfig.xml from the application base directory. Element names under
    ''' /settings are matched case-insensitively and unknown ones are ignored. Any read or parse
    ''' error leaves the defaults, and a non-numeric port becomes 0 through Val.
    ''' </summary>
    Private Sub LoadAndReadSettings()

        Try
            Dim strFPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GarterexBridgeConfig.xml")
            If File.Exists(strFPath) = True Then
                Dim doc As New XmlDocument()
                doc.Load(strFPath)
                For Each node As XmlNode In doc.SelectNodes("/settings/*")
                    Select Case node.Name.ToLower()
                        Case "port"
                            Me.mSetting_WebSocketPortNormal = Val(node.InnerText)
                        Case "logging"
                            Me.mSetting_DoLogging = clsMisc.BoolVal(node.InnerText)
                    End Select
                Next
            End If
        Catch ex As Exception
            'don't care about errors here
        End Try


    End Sub

    ''' <summary>
    ''' Runs at most once because of mTerminating. Closing the HttpListener completes the pending
    ''' BeginGetContext, whose EndGetContext then throws into ListenerCallback's catch, which no
    ''' longer re-arms.
    ''' </summary>
    Public Sub Terminate()
        Try
            If mTerminating = True Then
                Return
            End If

            WriteToSysLog("Shutting down Excel RTD bridge")

            mTerminating = True
            mEventClose.Set()

            If (mFleck_NonSecure IsNot Nothing) Then
                Me.mFleck_NonSecure.Dispose()
                Me.mFleck_NonSecure = Nothing
            End If
            If Me.mHTTPListener IsNot Nothing Then Me.mHTTPListener.Close()
        Catch ex As System.Exception
            WriteToSysLog("ERROR in bridge shutdown: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The inner loop wakes every 100 ms or when either event is signaled, and
    ''' SendWebSocketKeepAlives limits itself to once every two seconds. An error in the inner loop
    ''' just starts a new outer pass, and once the loop ends the trailing Terminate returns at once
    ''' because mTerminating is already set.
    ''' </summary>
    Public Sub MainThreadProc()
        Try
            While mTerminating = False
                mResetConnection = False
                mEventConnectionReset.Reset()

                Try
                    While mTerminating = False And mResetConnection = False
                        Me.SendWebSocketKeepAlives()
                        Threading.WaitHandle.WaitAny({mEventClose, mEventConnectionReset}, 100)
                    End While
                Catch ex As System.Exception

                End Try
            End While


        Catch ex As System.Exception
            WriteToSysLog("ERROR in Excel RTD bridge main loop: " + ex.Message)
        End Try

        'make sure
        Terminate()
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub SendWebSocketKeepAlives()
        ' Starting at 1970 makes the first call run immediately.
        Static LastAtTime As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        If DateDiff(DateInterval.Second, LastAtTime, Now.ToUniversalTime) >= 2 Then
            'only run this every two seconds
            LastAtTime = Now.ToUniversalTime

            ' * Culls dead client sessions - deallocates and disconnects
            ' * Sends a keep-alive ping to all other connected clients


            Dim deadClients As New List(Of clsBridgeWebSocketClient)
            ' Dead sessions are gathered first and cleaned up in a second pass. Live sessions get
            ' a keep-alive, and a failure with one client does not stop the rest.
            For Each wsstate In mWebSocketClientList.Values
                Try
                    If wsstate.IsDead Then
                        ' The client session is dead: cull it - deallocate and disconnect
                        Log("Session " + wsstate.SessionId + " marked as dead")
                        deadClients.Add(wsstate)
                    Else
                        wsstate.SendKeepAlive()
                    End If
                Catch ex As System.Exception
                    'transient error. Do nothing
                End Try
            Next

            For Each client In deadClients
                Dim sid = client.SessionId
                ' A dead API caller linked to an app is removed from that app's caller set, and
                ' every candle store it created is removed on the app.
                If client.ClientOfExcelRTDChannelId <> "" Then
                    Dim WSs As ConcurrentDictionary(Of String, String) = Nothing
                    If mWSAPICallers.TryGetValue(client.ClientOfExcelRTDChannelId, WSs) Then
                        Dim junk = ""
                        WSs.TryRemove(client.SessionId, junk)

                        For Each sCandleStoreId In mActiveWebsocketCandleStores.Keys   'because the client is a WS, the owner is stored as SessionId, not just the ConnectionId
                            Dim itemval As String = ""
                            If mActiveWebsocketCandleStores.TryGetValue(sCandleStoreId, itemval) Then
                                If itemval = client.SessionId Then
                                    ' With an empty request ID and no requester, SubmitRequest
                                    ' stores no pending entry, so no result comes back for this
                                    ' removal.
                                    Me.SubmitRequest(client.ClientOfExcelRTDChannelId, Nothing, "", "{""commandType"":""CandleStore.Remove"",""candleStoreId"":" + Newtonsoft.Json.JsonConvert.ToString(sCandleStoreId) + "}") 'make sure that all candle stores created by this client for this AppID are removed
                                    Dim junk2 = ""
                                    mActiveWebsocketCandleStores.TryRemove(sCandleStoreId, junk2)
                                End If
                            End If
                        Next
                    End If
                End If

                Dim AppID = ""

                ' Finds the app ID that this dead session was serving as an app, if any. If
                ' several match, AppID holds the last one seen.
                For Each strAppId In mExcelRTDApps.Keys
                    Dim appSessionId As String = ""
                    If mExcelRTDApps.TryGetValue(strAppId, appSessionId) Then
                        If appSessionId = client.SessionId Then
                            AppID = strAppId
                        End If
                    End If
                Next

                ' When the dead session was an app, its registration and caller set are removed,
                ' and each linked caller that is still open is told the app ended.
                If AppID <> "" Then
                    Dim z = ""
                    If Me.mExcelRTDApps.TryRemove(AppID, z) Then
                        'also delete from the dict of websocket listeners
                        Dim WSs As ConcurrentDictionary(Of String, String) = Nothing
                        If mWSAPICallers.TryRemove(AppID, WSs) Then
                            For Each WSsid As String In WSs.Keys
                                Dim WS As clsBridgeWebSocketClient = Nothing
                                If Me.mWebSocketClientList.TryGetValue(WSsid, WS) Then
                                    WS.OnExcelAppTerminated()
                                End If
                            Next
                        End If
                    End If
                End If

                Dim removedClient As clsBridgeWebSocketClient = Nothing
                ' Finally drops the session from the list and disposes it.
                If Me.mWebSocketClientList.TryRemove(sid, removedClient) Then
                    removedClient.Dispose()
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Registers the client as the app for this channel, replacing any earlier one, and starts an
    ''' empty caller set. Callers linked before this call are no longer tracked for the channel.
    ''' </summary>
    Friend Sub SetExcelRTDAppReceiver(ChannelName As String, WSClient As clsBridgeWebSocketClient)
        Me.mExcelRTDApps(ChannelName) = WSClient.SessionId
        Me.mWSAPICallers(ChannelName) = New ConcurrentDictionary(Of String, String)
    End Sub

#Region "HTTP Server"
    Private Sub StartHTTPListener()


        ' A single localhost prefix, although HttpThreadProc accepts a comma-separated list.
        Dim strBinding = "http://localhost:" & mSetting_HTTPPort & "/"

        Dim objThread As New Threading.Thread(AddressOf Me.HttpThreadProc)
        objThread.Start(strBinding)
    End Sub

    ''' <summary>
    ''' Blank entries are skipped. The thread ends after arming the first BeginGetContext, and later
    ''' accepts run in ListenerCallback. If the start fails, the error is only logged and no HTTP
    ''' requests are served.
    ''' </summary>
    Private Sub HttpThreadProc(Bindings As String)

        Try
            Dim arrBindings() = Bindings.Split(",")

            Me.mHTTPListener = New System.Net.HttpListener
            For Each strURL In arrBindings
                strURL = Trim(strURL)
                If strURL <> "" Then
                    Me.mHTTPListener.Prefixes.Add(strURL)
                End If
            Next
            Me.mHTTPListener.Start()

            Me.Log("Started HTTP listener for " + Bindings)

            ' The listener is passed as AsyncState so ListenerCallback can call EndGetContext on
            ' it.
            Me.mHTTPListener.BeginGetContext(New AsyncCallback(AddressOf ListenerCallback), Me.mHTTPListener)

        Catch ex As System.Exception
            Me.Log("Failed to start HTTP mail hub listener for " + Bindings + ": " + ex.Message)
        End Try


    End Sub

    Private Sub ListenerCallback(res As IAsyncResult)
        Try
            Dim context As HttpListenerContext = CType(res.AsyncState, HttpListener).EndGetContext(res)

            ' Re-arms before dispatching, so the next request can be accepted while this one waits
            ' in the thread pool.
            If Not mTerminating Then
                'Re-arm the listener to handle another request
                Me.mHTTPListener.BeginGetContext(New AsyncCallback(AddressOf ListenerCallback), Me.mHTTPListener)
            End If

            'create a handle on the thread pool to handle request
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf HttpRequestProc), context)

        Catch ex As Exception
            Me.Log("Error in HTTP listener acceptance:" & ex.Message)
            ' After a failed accept, re-arms only while the listener is still open, which ends the
            ' chain once Terminate has closed it.
            If Not mTerminating AndAlso Me.mHTTPListener.IsListening Then Me.mHTTPListener.BeginGetContext(New AsyncCallback(AddressOf ListenerCallback), Me.mHTTPListener)
        End Try

    End Sub

    Private Sub HttpRequestProc(context As HttpListenerContext)
        Dim hc = New clsBridgeHttpClient(Me, context)
        'registered first, as the result can come back before HandleRequest returns; it removes itself when done
        mHTTPClients(hc.SessionId) = hc
        hc.HandleRequest()
    End Sub
    ''' <summary>
    ''' Called from the HTTP client's Terminate and removes the client by its GUID.
    ''' </summary>
    Friend Sub HandleHttpRequestTermination(hc As clsBridgeHttpClient)
        Dim junk As clsBridgeHttpClient = Nothing
        mHTTPClients.TryRemove(hc.SessionId, junk)
    End Sub


#End Region


    ''' <summary>
    ''' Pending requests by RequestId, each holding who asked, so the result can be returned to that
    ''' caller.
    ''' </summary>
    Dim mPendingRequests As New ConcurrentDictionary(Of String, clsBridgePendingRequest)
    ''' <summary>
    ''' Looks up the app's WebSocket session in mExcelRTDApps, then the live client. An empty
    ''' RequestId records no caller; otherwise the request is stored by ID before sending, so a
    ''' quick reply can find it. If the app is not registered or its socket is gone, the requester
    ''' gets "ERR:excel-rtd-not-running" at once, and exceptions are swallowed.
    ''' </summary>
    Public Sub SubmitRequest(ForAppId As String, IRM As IRequestMaker, RequestId As String, RequestData As String)
        Try
            Dim cid = ""
            If Me.mExcelRTDApps.TryGetValue(ForAppId, cid) Then
                Dim WS As clsBridgeWebSocketClient = Nothing
                If Me.mWebSocketClientList.TryGetValue(cid, WS) Then

                    '1. Add as a pending request
                    Dim pr As clsBridgePendingRequest

                    If RequestId = "" Then
                        pr = New clsBridgePendingRequest(ForAppId, "", "", RequestId, RequestData)
                    Else
                        pr = New clsBridgePendingRequest(ForAppId, IRM.CallerType, IRM.SessionId, RequestId, RequestData)
                        Me.mPendingRequests(RequestId) = pr
                    End If

                    '2. Send it
                    WS.SubmitRequest(pr)

                    Return
                End If
            End If


            IRM.ReceiveRequestResponse(RequestId, "ERR:excel-rtd-not-running")

        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' TryRemove means each result is delivered at most once. Results with an empty or unknown ID,
    ''' or whose caller has gone, are dropped.
    ''' </summary>
    Public Sub HandleRequestResult(RequestId As String, ResultData As String)
        Dim caller As IRequestMaker = Nothing

        Try
            Dim pr As clsBridgePendingRequest = Nothing

            If RequestId <> "" Then

                If Me.mPendingRequests.TryRemove(RequestId, pr) Then
                    'given the request ID, find the original requester 

                    Dim blgot = False

                    ' The caller type picks which registry to search: "http" for in-flight HTTP
                    ' requests and "ws" for WebSocket sessions. Any other type finds nothing.
                    Select Case pr.CallerType
                        Case "http"
                            blgot = Me.mHTTPClients.TryGetValue(pr.CallerId, caller)

                        Case "ws"
                            blgot = Me.mWebSocketClientList.TryGetValue(pr.CallerId, caller)
                    End Select

                    If blgot Then
                        'We will do a little hack here: we will check if this is a response to a "CandleStore.Create" command and register the ownership of this candlestore (for later purposes of cleanup in the event of the caller misbehaving)

                        If pr.CallerType = "ws" Then
                            ' Replies that carry removedCandleStoreId drop that store's owner
                            ' entry, so SendWebSocketKeepAlives only removes stores still live for
                            ' a dead caller. Results that are not JSON fail to parse here but are
                            ' still delivered below.
                            Try
                                'first, parse the response. catching any errors in parsing this silently, as below
                                Dim jresp As Newtonsoft.Json.Linq.JObject = Newtonsoft.Json.JsonConvert.DeserializeObject(ResultData)
                                If CStr(jresp("responseToCommandType")) = "CandleStore.Create" Then
                                    If jresp.ContainsKey("candleStore") Then

                                        Dim candlestoreid As String = jresp("candleStore")("candleStoreId")
                                        Me.mActiveWebsocketCandleStores(candlestoreid) = pr.CallerId
                                    End If
                                Else
                                    If jresp.ContainsKey("removedCandleStoreId") Then
                                        Dim CandleStoreToRemove As String = jresp("removedCandleStoreId")
                                        Dim junk = ""
                                        Me.mActiveWebsocketCandleStores.TryRemove(CandleStoreToRemove, junk)
                                    End If
                                End If
                            Catch ex As System.Exception
                                'don't care about errors
                            End Try
                        End If

                        caller.ReceiveRequestResponse(RequestId, ResultData)
                    Else
                        'caller has disconnected willingly, or websocket has been closed. We do not attempt to fix this for now
                    End If
                End If

            End If

        Catch ex As System.Exception
            ' Only a caller found before the failure gets the generic error object.
            If caller IsNot Nothing Then
                caller.ReceiveRequestResponse(RequestId, "{""errorMessage"":""unexpected-error""}")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' True whenever the ID is registered, even if its socket has died but has not yet been culled.
    ''' </summary>
    Function IsExcelRTDAppRunning(AppId As String) As Boolean
        Dim cid = ""
        Return Me.mExcelRTDApps.TryGetValue(AppId, cid)
    End Function

    ''' <summary>
    ''' Returns False when no app is registered under the ID. Linking the same client again is
    ''' harmless because the set is keyed by SessionId.
    ''' </summary>
    Public Function LinkWSAPIClientToExcelRTDApp(WSClient As clsBridgeWebSocketClient, strExcelRTDID As String) As Boolean
        Dim WSs As ConcurrentDictionary(Of String, String) = Nothing

        If Me.mWSAPICallers.TryGetValue(strExcelRTDID, WSs) Then
            WSs(WSClient.SessionId) = WSClient.SessionId
            Return True
        End If

        Return False
    End Function

    Friend Sub HandleStreamingData(RTDAppId As String, CallerId As String, StreamingData As String)
        Try

            'we will send to all registered websocket callers if their IDs match, or all if caller is not specified

            Dim WSs As ConcurrentDictionary(Of String, String) = Nothing

            If Me.mWSAPICallers.TryGetValue(RTDAppId, WSs) Then
                For Each sid As String In WSs.Keys
                    Dim WS As clsBridgeWebSocketClient = Nothing

                    ' An empty CallerId sends to every linked caller; otherwise only the matching
                    ' session gets the update. Sessions already gone from the client list are
                    ' skipped.
                    If CallerId = "" Or CallerId = sid Then
                        If Me.mWebSocketClientList.TryGetValue(sid, WS) Then
                            WS.SendStreamingUpdate(StreamingData)
                        End If
                    End If
                Next
            End If
        Catch ex As System.Exception
            'do nothing
        End Try
    End Sub

End Class
