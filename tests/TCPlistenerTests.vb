''' <summary>TCPlistener as AirFunnelConnection uses it: reconnecting, with a delay between tries.</summary>
Public Class TCPlistenerTests

    Private Shared Function Loopback(port As Integer) As Net.IPEndPoint
        Return New Net.IPEndPoint(Net.IPAddress.Loopback, port)
    End Function

    <Fact>
    Public Sub ReconnectsAfterThePeerClosesAndRaisesTheNewConnectionsData()
        Using source As New TestSource(21060)
            ' Every test builds the listener with these same arguments and calls disconnect in
            ' Finally, so no retry loop outlives its test.
            Dim connection As New TCPlistener(True, 200)
            Dim states As New Concurrent.ConcurrentQueue(Of TCPlistener.state)
            Dim received As New Concurrent.ConcurrentQueue(Of Byte())
            ' Only the new state is kept, in the order the events arrive.
            AddHandler connection.connectionStateChanged, Sub(oldState, newState) states.Enqueue(newState)
            AddHandler connection.dataRx, Sub(data) received.Enqueue(data)
            connection.connect(Loopback(21060))
            Try
                Assert.True(source.WaitForConnections(1))
                Assert.True(TestSource.WaitUntil(Function() connection.connectionState = TCPlistener.state.Connected))
                ' Closing from the source side is the peer going away, which the listener answers
                ' with a reconnect, shown by the second connection.
                source.CloseConnections()
                Assert.True(source.WaitForConnections(2))
                ' Waits for all five changes: Connecting and Connected, Disconnected on the close,
                ' then Connecting and Connected again.
                Assert.True(TestSource.WaitUntil(Function() states.Count = 5))
                Assert.Equal(New TCPlistener.state() {TCPlistener.state.Connecting, TCPlistener.state.Connected, TCPlistener.state.Disconnected,
                              TCPlistener.state.Connecting, TCPlistener.state.Connected}, states.ToArray)
                source.Send("@again")
                ' dataRx may deliver the bytes in several chunks, so they are joined before the
                ' compare.
                Assert.True(TestSource.WaitUntil(Function() Text.Encoding.ASCII.GetString(received.SelectMany(Function(data) data).ToArray) = "@again"))
            Finally
                connection.disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub RetriesAConnectUntilAPeerListens()
        Dim connection As New TCPlistener(True, 200)
        connection.connect(Loopback(21061))
        Try
            ' For 700 ms nothing listens on 21061, so the first tries fail and the connect has to
            ' keep retrying.
            Threading.Thread.Sleep(700)
            Using source As New TestSource(21061)
                Assert.True(source.WaitForConnections(1))
                Assert.True(TestSource.WaitUntil(Function() connection.connectionState = TCPlistener.state.Connected))
            End Using
        Finally
            connection.disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' The context of a UI thread that waits: what is posted to it doesn't run. (Mono's
    ''' WindowsFormsSynchronizationContext posts to the thread that made the first one, which only
    ''' the RichTextBox test may be.)
    ''' </summary>
    Private Class WaitingUIThreadContext
        Inherits Threading.SynchronizationContext
        ''' <summary>
        ''' Dropping every callback is what a UI thread blocked in connect amounts to: work the
        ''' listener posts to the captured context never runs.
        ''' </summary>
        Public Overrides Sub Post(callback As Threading.SendOrPostCallback, state As Object)
        End Sub
    End Class

    <Fact>
    Public Sub ARestartFromAUIThreadConnectsToTheNewTarget()
        ' Saved so the test thread gets back its own context in Finally.
        Dim testContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Using source1 As New TestSource(21063), source2 As New TestSource(21064)
            Dim connection As New TCPlistener(True, 200)
            ' As in a WinForms program, connect is called on the UI thread, which waits in it.
            Threading.SynchronizationContext.SetSynchronizationContext(New WaitingUIThreadContext)
            Try
                connection.connect(Loopback(21063))
                Assert.True(source1.WaitForConnections(1))
                ' A second connect to another endpoint, passing True, made while the first
                ' connection is still up.
                connection.connect(Loopback(21064), True)
                Assert.True(source2.WaitForConnections(1))
            Finally
                ' Restored before disconnect, so disconnect runs under the test's own context.
                Threading.SynchronizationContext.SetSynchronizationContext(testContext)
                connection.disconnect()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SendsQueuedBytesToThePeer()
        Using source As New TestSource(21062)
            Dim connection As New TCPlistener(True, 200)
            connection.connect(Loopback(21062))
            Try
                Assert.True(source.WaitForConnections(1))
                connection.dataTx("@to the source")
                ' ReceiveFromNewest reads from the last accepted connection; 14 is the length of
                ' @to the source.
                Assert.Equal("@to the source", source.ReceiveFromNewest(14))
            Finally
                connection.disconnect()
            End Try
        End Using
    End Sub
End Class
