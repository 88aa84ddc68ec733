Option Strict On
Option Explicit On

Imports System.Threading
Imports System.IO.Pipes
Imports Fleck
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class clsBridgeWebSocketClient : Implements IDisposable, IRequestMaker
    Private mHub As clsGarterexBridge
    Private mSocketSession As WebSocketConnection
    Private mServerSessionId As String
    Private mSessionSecurityCode As String
    Private mIsDead As Boolean = False
    Private mClientTerminationEvent As ManualResetEvent = New ManualResetEvent(False)       ' To signal to sub-threads that the client has gone
    Private mIsAuthenticated As Boolean = False
    Private mIsAuthenticatedAsSender As Boolean = False
    Private mIsAuthenticatedAsReceiver As Boolean = False
    Private mLastMessageCommsTimeUtc As DateTime = Now.ToUniversalTime()
    Private mLastDataSendTimeUtc As DateTime = Now.ToUniversalTime()                        ' To track when we last tried to send data to the client (see SendKeepAlive)
    Private mLastIncomingMessageTimeUtc As DateTime = Now.ToUniversalTime()
    Private mMode As String = ""      ' Excel, Sender and Receiver allowed
    Private mAPIClientOfChannelId As String = ""      ' If a web socket API User, the channel name that it wants to connect to
    Private mAPIWantStreaming As Boolean = True         ' If a web socket API user, whether or not we need to relay streaming updates

    Private mExcelWorkerThread As Thread
    Private mExcelChannelName As String
    Private mQCExcelTopicReceiver As IntPtr = IntPtr.Zero
    Private mQCExcelCommandReceiver As IntPtr = IntPtr.Zero
    Private mQCExcelDataSend As IntPtr = IntPtr.Zero
    Private mEvent_ExcelTopic As Threading.EventWaitHandle
    Private mEvent_ExcelCommands As Threading.EventWaitHandle
    Private mExcelLastTopicListId As Integer = 0

    Private mQCGeneralSender As IntPtr = IntPtr.Zero
    Private mQCGeneralReceiver As IntPtr = IntPtr.Zero
    Private mEvent_GeneralReceiver As Threading.EventWaitHandle
    Private mGeneralReceiverWorkerThread As Thread

    <Runtime.InteropServices.DllImport("DalbeLioQuickChannel.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function QC_StartReceiverW(ByVal ChannelName As String, ByVal WindowHandle As IntPtr) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("DalbeLioQuickChannel.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function QC_ReleaseReceiver(ByVal Handle As IntPtr) As Integer
    End Function

    <Runtime.InteropServices.DllImport("DalbeLioQuickChannel.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function QC_ReleaseSender(ByVal Handle As IntPtr) As Integer
    End Function

    <Runtime.InteropServices.DllImport("DalbeLioQuickChannel.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function QC_StartSenderW(ByVal ChannelName As String) As IntPtr
    End Function

    <Runtime.InteropServices.DllImport("DalbeLioQuickChannel.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function QC_SendMessageW(ByVal Handle As IntPtr, ByVal Message As String, ByVal Flags As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("DalbeLioQuickChannel.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function QC_GetMessagesW(ByVal Handle As IntPtr) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> String
    End Function

    <Runtime.InteropServices.DllImport("DalbeLioQuickChannel.dll", CharSet:=Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
    Private Shared Function QC_PeekMessagesW(ByVal Handle As IntPtr) As <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> String
    End Function

    Public Sub New(pHub As clsGarterexBridge, session As WebSocketConnection)
        mHub = pHub
        mSocketSession = session
        mSessionSecurityCode = clsMisc.GenerateId()
        mServerSessionId = session.ConnectionInfo.Id.ToString()

        session.OnOpen = Sub()
                             SendDownSocket("AUTH" & vbTab & mSessionSecurityCode)
                         End Sub

        session.OnMessage = Sub(message)
                                HandleIncomingMessage(message)
                            End Sub

        session.OnClose = Sub()
                              SetDead()
                          End Sub

        session.OnError = Sub()
                              SetDead()
                          End Sub
    End Sub

    Public ReadOnly Property SessionSecurityCode() As String
        Get
            Return mSessionSecurityCode
        End Get
    End Property

    Public ReadOnly Property SessionId() As String Implements IRequestMaker.SessionId
        Get
            Return mServerSessionId
        End Get
    End Property

    Public ReadOnly Property CallerType() As String Implements IRequestMaker.CallerType
        Get
            Return "ws"
        End Get
    End Property

    Public ReadOnly Property ConnectionMode() As String
        Get
            Return mMode
        End Get
    End Property

    Public ReadOnly Property ClientOfExcelRTDChannelId() As String
        Get
            Return mAPIClientOfChannelId
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If mQCExcelTopicReceiver <> IntPtr.Zero Then
                QC_ReleaseReceiver(mQCExcelTopicReceiver)
            End If
            If mQCExcelCommandReceiver <> IntPtr.Zero Then
                QC_ReleaseReceiver(mQCExcelCommandReceiver)
            End If
            If mQCExcelDataSend <> IntPtr.Zero Then
                QC_ReleaseSender(mQCExcelDataSend)
            End If
            If mQCGeneralSender <> IntPtr.Zero Then
                QC_ReleaseSender(mQCGeneralSender)
            End If
            If mQCGeneralReceiver <> IntPtr.Zero Then
                QC_ReleaseReceiver(mQCGeneralReceiver)
            End If

            mHub = Nothing
            If mSocketSession IsNot Nothing Then
                Trace.WriteLine("Close client connection")
                mSocketSession.Close()
            End If
            mSocketSession = Nothing
        End If
        Trace.WriteLine("Dispose client")
        Me.disposedValue = True
    End Sub

    Public Sub SetDead()
        mIsDead = True
        mClientTerminationEvent.Set()
    End Sub

    Public ReadOnly Property IsDead() As Boolean
        Get
            Return mIsDead
        End Get
    End Property

    ' Send a ping or heartbeat, just to check that the client is still alive.
    ' This will indirectly check if the TCP socket is still running
    Public Sub SendKeepAlive()

        If mIsDead Then Exit Sub

        Dim secs As Long = DateDiff(DateInterval.Second, mLastIncomingMessageTimeUtc, Now.ToUniversalTime())

        ' If we have been receiving data in our ReadAsync of the tcp socket, but not been receiving messages from the client, assume
        ' that the client has gone dead
        If secs >= 60 Then
            SetDead()
            Exit Sub
        End If

        ' So, the client is receiving messages from us (because we are receiving data via
        ' ReadAsync) but perhaps can't send messages through to us...

        secs = DateDiff(DateInterval.Second, mLastDataSendTimeUtc, Now.ToUniversalTime())

        If secs < 30 Then Exit Sub      ' No need to issue a heartbeat yet

        Try
            ' Queue a worker thraed to do the check, so that the Timer callback doesn't take too long
            ThreadPool.QueueUserWorkItem(Sub()
                                             SendKeepAliveThreadProc()
                                         End Sub)
            ' Set this here, so that our timer callbacks don't call this too often...
            mLastDataSendTimeUtc = Now.ToUniversalTime()

        Catch ex As Exception

        End Try

    End Sub

    Private Sub SendKeepAliveThreadProc()
        Try
            If mIsDead Then Exit Sub

            If mMode = "API" Then
                SendDownSocket("{""ping"":true}")
            Else
                ' It seems we can't send to the client - we can receive, but can't send. Tell the client to die.
                ' In future we might try another way to send data to the client to check that it is still there, e.g.
                ' an ICMP ping
                SendDownSocket("HEARTBEAT")
            End If

        Catch ex As Exception
            SetDead()
        End Try
    End Sub

    ' Call this before sending data to the client. If it has not been updated for some time, then assume it is dead. This should never
    ' happen (except while developing) because of the keep-alive pings that we are continuously sending
    Public Sub RecordLastCommsTime()
        mLastMessageCommsTimeUtc = Now.ToUniversalTime()
    End Sub

    Private Sub SendDownSocket(MessageText As String)
        mLastDataSendTimeUtc = Now.ToUniversalTime()
        Try
            mSocketSession.Send(MessageText)
        Catch ex As Exception
            SetDead()
        End Try
    End Sub


    ' Handle incoming messages from the client. Message will arrive as either...
    ' Authentication: <secret>tab<mode> (where mode can be 'Excel','Sender' or 'Receiver') or 'type'tabJSON, 
    ' API message received from client app:  "type":"command"...etc.
    ' (in which case there is an implicit mode="API")
    Public Function HandleIncomingMessage(MessageText As String) As Boolean
        Try
            If mIsDead Then Return False
            mLastMessageCommsTimeUtc = Now.ToUniversalTime()
            mLastIncomingMessageTimeUtc = Now.ToUniversalTime()

            If Not mIsAuthenticated Then
                If Not HandleAuthentication(mHub, MessageText) Then
                    SetDead()
                    Return False
                Else
                    Return True
                End If
            End If

            ' Handle incoming API requests - these are unstructured without the "command" part and 
            ' tab-delimited params, because their contents are defined by JSON only
            If mMode = "API" Then
                HandleAPIRequest(MessageText)
                Return True
            End If

            Dim ipos As Integer = MessageText.IndexOf(vbTab)
            Dim messageType As String
            Dim paramData As String

            If ipos < 0 Then
                messageType = MessageText
                paramData = ""
            Else
                messageType = MessageText.Substring(0, ipos)
                paramData = MessageText.Substring(ipos + 1)
            End If

            ' Ensure the client is still connected
            If messageType = "HEARTBEAT" Then
                ' Respond automatically (returning TRUE will do this)
                Return True
            End If

            If messageType = "STREAMING" And mMode = "Excel" Then
                ' We are being given a topic list by the client app. The SessionId for the update is separated
                ' from the actual list by a tab. The list itself is one topic per line
                ipos = paramData.IndexOf(vbTab)
                Dim sid As String = paramData.Substring(0, ipos)
                paramData = paramData.Substring(ipos + 1)

                HandleStreamingUpdateForAPIClients(sid, paramData)
                Return True
            End If

            ' So, we have received a response from the client. Put this into the queue
            If messageType = "EXCELSEND" And mMode = "Excel" Then
                ExcelHandleSend(paramData)
                Return True
            End If

            ' We have been asked by the client (most likely Excel) to run a specific job, using a different channel which the
            ' client wants to use right now
            If messageType = "EXCELJOBRESULT" And mMode = "Excel" Then
                ExcelHandleJobResult(paramData)
                Return True
            End If

            ' We have received from the client the result of an AJAX-type request
            If messageType = "REQUESTRESULT" And mMode = "Excel" Then
                HandleRequestResult(Split(MessageText, vbTab, 3))
                Return True
            End If

            If messageType = "SEND" And mMode = "Sender" Then
                GeneralSend(paramData)
                Return True
            End If

            SendDownSocket("Unrecognised command")
            Return False
        Catch ex As Exception
            Try
                SendDownSocket("ERR:Invalid request, or internal error")
            Catch ex2 As Exception

            End Try
            Return False
        End Try
    End Function

    Private Sub HandleAPIRequest(MessageText As String)
        Try
            ' So, our message should be a JSON request message. It needs to contain either
            ' a heartbeat member (which we can ignore, it's just updating our lastmessagecommstime)
            ' or a ping (which means that the client wants us to reply with a pong)
            Dim obj As JObject = CType(JsonConvert.DeserializeObject(MessageText), JObject)

            If obj.ContainsKey("heartbeat") Or obj.ContainsKey("ping") Then Return

            If obj.ContainsKey("commandType") Then
                ' Pass on this request to Excel itself, along with the current mClientOfExcelRTDChannelId
                mHub.SubmitRequest(mAPIClientOfChannelId, Me, Guid.NewGuid().ToString(), MessageText)
                Return
            End If

            Throw New Exception("WTF?")
        Catch ex As Exception
            SendDownSocket("{""error"":""invalid-request""}")
        End Try
    End Sub

    'App formats are e.g.
    '   clientSecurityCode(tab)"Excel"(tab)channelName
    '   clientSecurityCode(tab)"Sender"(tab)channelName
    '   clientSecurityCode(tab)"Receiver"(tab)channelName
    ' API format is...
    '   JSON encoded string
    Private Function HandleAuthentication(SignalHub As clsGarterexBridge, MessageText As String) As Boolean
        Try

            Dim request As JObject = CType(JsonConvert.DeserializeObject(MessageText), JObject)

            If Not request.ContainsKey("channel") Then
                SendDownSocket("{""error"":""must-provide-channel""}")
                Return False
            End If

            mAPIClientOfChannelId = CType(request("channel"), String)

            If Not mHub.LinkWSAPIClientToExcelRTDApp(Me, mAPIClientOfChannelId) Then
                SendDownSocket("{""error"":""no-active-app""," & clsMisc.JsonKV("channel", mAPIClientOfChannelId) & "}")
                Return False
            End If

            mAPIWantStreaming = False

            If request.ContainsKey("wantStreaming") Then
                mAPIWantStreaming = CType(request("wantStreaming"), Boolean)
            End If

            mMode = "API"
            mIsAuthenticated = True
            SendDownSocket("{""status"":""connected""," & clsMisc.JsonKV("channel", mAPIClientOfChannelId) & "}")
            Return True

        Catch ee As Exception

        End Try

        Dim bits() As String = Split(MessageText, vbTab)

        Dim correctHash As String = clsMisc.MD5HashText("bridge!" & mSessionSecurityCode, True)
        If bits(0) = correctHash Then
            mIsAuthenticated = True
            mMode = bits(1)
            HandleStartup(bits)
            Return True
        End If

        SignalHub.Log("Authentication failed")
        SendDownSocket("ERR:Authentication failed")
        Return False
    End Function

    Private Sub HandleStartup(Params() As String)
        Select Case mMode
            Case "Excel"
                HandleExcelStartup(Params)

            Case "Sender"
                HandleGeneralSenderStartup(Params)

            Case "Receiver"
                HandleGeneralReceiverStartup(Params)

            Case Else
                Throw New Exception("Unrecognised bridge mode: " & mMode)
        End Select
    End Sub

    Private Sub HandleGeneralSenderStartup(Params() As String)
        ' We have a socket stream
        Dim channelName As String = Params(2)

        If channelName = "" Then Throw New Exception("Invalid name")

        mQCGeneralSender = QC_StartSenderW(channelName)
    End Sub

    Private Sub GeneralSend(Data As String)
        ' i.e. format(number107)<vbTab>data
        ' with number1 being topic, 6 being data

        Dim ipos As Integer = Data.IndexOf(vbTab)
        If ipos < 0 Then Throw New Exception("Bad data format")

        Dim topicId As String = Data.Substring(0, ipos)
        Data = Data.Substring(ipos + 1)

        Dim flags As Integer = CInt(Val(topicId))
        QC_SendMessageW(mQCGeneralSender, Data, flags)
    End Sub

    Private Sub HandleGeneralReceiverStartup(params() As String)
        ' We have a socket stream
        Dim channelName As String = params(2)

        If channelName = "" Then Throw New Exception("Invalid name")

        mQCGeneralReceiver = QC_StartReceiverW(channelName, CType(-1, IntPtr))

        mEvent_GeneralReceiver = New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset, "Global\QC_" & channelName)

        mGeneralReceiverWorkerThread = New Thread(AddressOf GeneralReceiverWorkerThread)
        mGeneralReceiverWorkerThread.Start()
    End Sub

    Private Sub GeneralReceiverWorkerThread()
        While Not mIsDead

            ' Check if there's any new data waiting
            WaitHandle.WaitAny(New WaitHandle() {mClientTerminationEvent, mEvent_GeneralReceiver}, 1000)

            If Not mIsDead Then
                Dim data As String = QC_GetMessagesW(mQCGeneralReceiver)
                If data <> "" Then SendDownSocket(data)
            End If

        End While
    End Sub

    Private Sub HandleExcelStartup(Params() As String)
        ' Three sockets should be supplied, in the order (a) the channel name (aka the topicList), (B) the ExcelCommand channel, (c) the "excel" channel (for data)
        mExcelChannelName = Params(2)

        mEvent_ExcelTopic = New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset, "QC_" & mExcelChannelName & "_TotalTopicList")
        mQCExcelTopicReceiver = QC_StartReceiverW(mExcelChannelName & "_TotalTopicList", CType(-1, IntPtr))
        mEvent_ExcelCommands = New Threading.EventWaitHandle(False, Threading.EventResetMode.ManualReset, "QC_" & mExcelChannelName & "_ExcelCmd")
        mQCExcelCommandReceiver = QC_StartReceiverW(mExcelChannelName & "_ExcelCmd", CType(-1, IntPtr))
        mQCExcelDataSend = QC_StartSenderW(mExcelChannelName & "_Excel")

        mExcelWorkerThread = New Thread(AddressOf ExcelWorkerThread)
        mExcelWorkerThread.Start()

        ReadExcelTopicList(True)
        mHub.SetExcelRTDAppReceiver(mExcelChannelName, Me)
    End Sub

    Private Sub ExcelHandleSend(Data As String)
        QC_SendMessageW(mQCExcelDataSend, Data, 1)
    End Sub

    Private Sub ReadExcelTopicList(Optional SendBlankData As Boolean = False)
        mEvent_ExcelTopic.Reset()
        Dim s As String = QC_PeekMessagesW(mQCExcelTopicReceiver)
        If s = "" Then Return

        ' Data should be...
        ' lastid<cr>topic<cr>topic<cr>..etcetera
        Dim lines() As String = Split(s, vbCr)
        Dim thisTopicListId As Integer = CInt(Val(lines(0)))

        If SendBlankData Or thisTopicListId = 1 Then
            ' this will result in an immediate topic update
            Dim b As String = "tm" & vbLf & "1"

            For i As Integer = 1 To lines.Count - 1
                Dim t As String = lines(i)
                Dim pos As Integer = t.IndexOf("=")
                If pos >= 0 Then
                    Dim key As String = t.Substring(0, pos)
                    b = b & vbCr & key & vbLf
                End If
            Next

            ExcelHandleSend(b)
        End If

        If thisTopicListId <> mExcelLastTopicListId Then
            ' Send a message down the tcp socket, to our client app
            mExcelLastTopicListId = thisTopicListId
            SendDownSocket("TOPICS" & vbTab & s)
        End If
    End Sub

    Private Sub ReadExcelCommands()
        Dim s As String = QC_GetMessagesW(mQCExcelCommandReceiver)
        If s Is Nothing Then Exit Sub
        If s = "" Then Exit Sub

        SendDownSocket("JOBLIST" & vbTab & s)
    End Sub

    ' This function is a thread procedure, run on its own dedicated thread
    Private Sub ExcelWorkerThread()

        While Not mIsDead

            ' Check if there's any new data waiting
            WaitHandle.WaitAny(New WaitHandle() {mClientTerminationEvent, mEvent_ExcelTopic, mEvent_ExcelCommands}, 1000)

            If Not mIsDead Then
                ' Get more commands first (we don't want the client to send back results before we even
                ' issue the command...
                ReadExcelCommands()
                ' Update the local list of topics (and send a list down to the client if it has changed)
                ReadExcelTopicList()
            End If
        End While
    End Sub

    Private Sub ExcelHandleJobResult(MessageText As String)
        Dim parts() As String = Split(MessageText, vbTab)

        If parts.Count <> 2 Then Exit Sub

        Dim channelId As String = parts(0)
        Dim message As String = parts(1)
        Dim hSend As IntPtr = QC_StartSenderW(mExcelChannelName & "_" & channelId)
        QC_SendMessageW(hSend, message, 1)
        QC_ReleaseSender(hSend)
    End Sub

    Public Sub SubmitRequest(req As clsBridgePendingRequest)
        If mMode <> "Excel" Then Throw New Exception("WTF?")
        SendDownSocket("REQUEST" & vbTab & req.CallerId & vbTab & req.RequestId & vbTab & req.SafeRequestData)
    End Sub

    Private Sub HandleRequestResult(parts() As String)
        mHub.HandleRequestResult(parts(1), parts(2))
    End Sub

    ' Called by the bridge hub itself
    Public Sub ReceiveRequestResponse(RequestId As String, ResponseData As String) Implements IRequestMaker.ReceiveRequestResponse
        SendDownSocket(ResponseData)
    End Sub

    Public Sub SendStreamingUpdate(MessageText As String)

        If Not mAPIWantStreaming Then Exit Sub

        SendDownSocket(MessageText)
    End Sub

    Public Sub OnExcelAppTerminated()
        Try
            SendDownSocket("{""status"":""disconnected""," & clsMisc.JsonKV("channel", mAPIClientOfChannelId) & "}")
        Catch ex As Exception

        End Try
        Try
            SetDead()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub HandleStreamingUpdateForAPIClients(ForCallerId As String, StreamingData As String)
        ' This sends the data direct to the client WS API that correponds to CallerId
        mHub.HandleStreamingData(mExcelChannelName, ForCallerId, StreamingData)
    End Sub

End Class
