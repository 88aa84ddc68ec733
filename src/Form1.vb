' Hosts the bridge server behind a hidden tray form, and two named events coordinate it with other
' processes. A "/close" launch signals termination and exits, and a launch that finds the running
' event already set exits too. A watcher thread ends the process once termination is signalled,
' including after the form closes.
Imports Microsoft.Win32
Imports Fleck
Imports System.Threading

Public Class Form1
    Dim mServ As clsGarterexBridge = New clsGarterexBridge
    ''' <summary>
    ''' Named and auto-reset, so a signal from any process releases one waiter, this instance's
    ''' watcher thread.
    ''' </summary>
    Dim mTerminationEvent As EventWaitHandle = New EventWaitHandle(False, EventResetMode.AutoReset, "GarterexExcelRTDBridgeTermination")
    Dim mIsRunningEvent As EventWaitHandle

    Public Sub New()
        mIsRunningEvent = New EventWaitHandle(False, EventResetMode.ManualReset, "GarterexExcelRTDBridgeRunning")

        ' Handle terminate flag
        For Each arg In Environment.GetCommandLineArgs()
            If arg = "/close" Then
                mTerminationEvent.Set()
                End
            End If
        Next

        ' The event is manual-reset, so once an earlier instance sets it, it stays signalled and
        ' this zero-timeout check detects that instance.
        If mIsRunningEvent.WaitOne(0) Then
            End
        End If

        mIsRunningEvent.Set()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        mServ.Start()

        ' Start thread that will watch for termination
        Dim thrWatchForTermination As Threading.Thread = New Threading.Thread(AddressOf WatchForTerminationThreadProc)
        thrWatchForTermination.Start()

    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        mServ.Terminate()
        NotifyIcon1.Dispose()
        ' Wakes the watcher thread, which then ends the process.
        mTerminationEvent.Set()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Protected Overrides Sub SetVisibleCore(value As Boolean)
        ' On the first show request the handle is created and the form stays hidden.
        If Not Me.IsHandleCreated Then
            Me.CreateHandle()
            value = False
        End If
        MyBase.SetVisibleCore(value)
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
    End Sub

    Private Sub NotifyIcon1_MouseClick(sender As Object, e As MouseEventArgs) Handles NotifyIcon1.MouseClick
    End Sub

    Private Sub MenuTerminateBridge_Click(sender As Object, e As EventArgs) Handles menuTerminateBridge.Click
        Me.Close()
    End Sub

    Private Sub WatchForTerminationThreadProc()
        mTerminationEvent.WaitOne()
        End
    End Sub

End Class
