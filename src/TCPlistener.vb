Imports System.ComponentModel
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class TCPlistener
    Public Event dataRx(ByVal data() As Byte)
    Public Event connectionStateChanged(ByVal oldState As state, ByVal newState As state)
    Public target As IPEndPoint
    'SocketHandler backgroundworker
    Public idleWait As Int32 = 100 'ms timeout to not hog CPU
    Public reconnectDelay As Int32 = 5000 'ms time to wait before retrying to connect to client
    Public sendTimeout As Int32 = 1000
    Public recvTimeout As Int32 = 1000
    Public reconnect As Boolean = True 'reconnect automatically after connection lost?
    Private _connectionState As state = state.Disconnected
    ReadOnly Property connectionState
        Get
            Return _connectionState
        End Get
    End Property
    Enum state
        Disconnected
        Connecting
        Connected
    End Enum
    Private WithEvents bwSocketHandler As New BackgroundWorker
    Private dataTxQueue As New Queue(Of Byte())

    Public Sub New(Optional ByVal reconnect As Boolean = True, Optional ByVal reconnectDelay As Int32 = 5000)
        Me.reconnect = reconnect
        Me.reconnectDelay = reconnectDelay
        bwSocketHandler.WorkerReportsProgress = True
        bwSocketHandler.WorkerSupportsCancellation = True
    End Sub

    'Methods
    Public Sub connect(ByVal target As IPEndPoint, Optional ByVal restartIfRunning As Boolean = False, Optional ByVal waitTimeout As Int32 = 5000)
        Me.target = target

        If bwSocketHandler.IsBusy And restartIfRunning Then
            Log("Disconnecting & reconnecting to '" & target.ToString & "'", cLog.severity.info)
            bwSocketHandler.CancelAsync()
            For i As Int32 = 0 To 100 '(in ms)
                ' With the default 5000 ms this waits 50 ms per step, up to 101 steps, so about 5
                ' s in all.
                Thread.Sleep(waitTimeout / 100)
                If Not bwSocketHandler.IsBusy Then Exit For
            Next
            If bwSocketHandler.IsBusy Then Log("Could not stop BW, this may result in unexpected behavior!", cLog.severity.warning)
        End If

        ' If the worker is still running, only target changes; the running loop picks it up at its
        ' next Connect.
        If Not bwSocketHandler.IsBusy Then
            ' Started without the caller's SynchronizationContext, so that the worker's end is not
            ' posted to a UI thread that waits for it above: IsBusy would stay True.
            Dim context As SynchronizationContext = SynchronizationContext.Current
            SynchronizationContext.SetSynchronizationContext(Nothing)
            bwSocketHandler.RunWorkerAsync()
            SynchronizationContext.SetSynchronizationContext(context)
        End If
    End Sub
    Public Sub disconnect()
        If bwSocketHandler.IsBusy Then bwSocketHandler.CancelAsync()
    End Sub
    Public Function isBusy() As Boolean
        Return bwSocketHandler.IsBusy
    End Function
    Public Sub dataTx(ByVal data As String)
        dataTx(Encoding.ASCII.GetBytes(data))
    End Sub
    Public Sub dataTx(ByVal data() As Byte)
        SyncLock dataTxQueue
            dataTxQueue.Enqueue(data)
        End SyncLock
    End Sub

    'Handlers
    Private Sub changeConnectionState(ByVal newState As state)
        'Report last state change...any actions to be taken each state have to be done below, but this should be fine
        If _connectionState = newState Then Exit Sub
        ' The event fires before the field is updated, so a handler reading connectionState still
        ' sees the old state.
        RaiseEvent connectionStateChanged(Me._connectionState, newState)
        Me._connectionState = newState
    End Sub

    ''' <summary>
    ''' Called on the worker's thread, so that states and data are raised in the order they happen;
    ''' ReportProgress would post each to the thread pool, where they can overtake each other.
    ''' </summary>
    Private Sub report(ByVal code As Integer, Optional ByVal data As Byte() = Nothing)
        bwSocketHandler_progress(bwSocketHandler, New ProgressChangedEventArgs(code, data))
    End Sub

    ''' <summary>
    ''' The worker passes codes through report: 0, 1 and 2 are states, and 10 carries
    ''' received bytes in UserState.
    ''' </summary>
    Private Sub bwSocketHandler_progress(ByVal s As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        Select Case e.ProgressPercentage
            Case 0
                changeConnectionState(state.Disconnected)
            Case 1
                changeConnectionState(state.Connecting)
            Case 2
                changeConnectionState(state.Connected)
            Case 10 'data RX
                RaiseEvent dataRx(e.UserState)
            Case Else
                Log("Unknown code from BW: " & e.ProgressPercentage, cLog.severity.warning)
        End Select
    End Sub
    Private Sub bwSocketHandler_doWork(ByVal s As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwSocketHandler.DoWork
        ' After a dropped connection the loop reconnects at once. Only a failed connect waits
        ' reconnectDelay. It stops when cancelled or when reconnect is False.
        Do
            Try
                Using conn As New TcpClient
                    '.ReceiveBufferSize "defaults to 8192 bytes"
                    conn.LingerState = New LingerOption(False, 1) 'immediate close (drop dc), see http://msdn.microsoft.com/en-us/library/system.net.sockets.socket.lingerstate.aspx
                    conn.SendTimeout = sendTimeout
                    conn.ReceiveTimeout = recvTimeout
                    report(1)

                    conn.Connect(target)
                    Log("Successfully connected " & target.ToString, cLog.severity.notice)

                    Try 'Attempt connection
                        Using netStream As NetworkStream = conn.GetStream
                            report(2)
                            ' Each pass sends at most one queued message and does one read. It
                            ' sleeps only when neither happened.
                            While Not bwSocketHandler.CancellationPending
                                Dim hasData As Boolean = False

                                'Handle TX
                                If dataTxQueue.Count > 0 Then
                                    hasData = True
                                    Dim data As Byte()
                                    SyncLock dataTxQueue
                                        data = dataTxQueue.Dequeue
                                    End SyncLock
                                    netStream.Write(data, 0, data.Length)
                                    netStream.Flush()
                                End If

                                'Handle RX; a socket that polls readable with no data has been closed by the peer
                                If netStream.DataAvailable OrElse conn.Client.Poll(0, SelectMode.SelectRead) Then
                                    hasData = True
                                    ' The VB upper bound makes this 8193 bytes; a read of 100
                                    ' bytes is then trimmed to data(0..99).
                                    Dim data(8192) As Byte
                                    Dim readCount As Int32 = netStream.Read(data, 0, data.Length)
                                    If readCount = 0 Then Exit While 'end of stream: report Disconnected and reconnect
                                    ReDim Preserve data(readCount - 1)
                                    report(10, data)
                                End If

                                'Sleep to prevent hogging cpu
                                If Not hasData Then
                                    Thread.Sleep(idleWait)
                                End If
                            End While
                        End Using
                    Catch ex As Exception
                        Log("Problem with connection with '" & target.ToString & "' :" & ex.Message, cLog.severity.warning)
                    End Try
                    ' This runs after a normal cancel as well as after a stream error, so
                    ' listeners always see Disconnected.
                    report(0)
                End Using
            Catch ex As Exception
                report(0)
                ' For example, a reconnectDelay of 5000 logs "5 seconds".
                Log("Could not connect to '" & target.ToString & "' - will retry in " & reconnectDelay / 1000 & " seconds", cLog.severity.warning)
                Thread.Sleep(reconnectDelay)
            End Try
        Loop While Not bwSocketHandler.CancellationPending And Me.reconnect
    End Sub

    Private Sub Log(ByVal message As String, Optional ByVal severity As cLog.severity = cLog.severity.info)
        cLog.Log(message, severity, "TCP-LISTENER")
    End Sub
End Class
