''' <summary>The funnel's jobs, run through its console program as a user starts it, and a restart in one process.</summary>
Public Class FunnelTests

    <Fact>
    Public Sub ServesEachAtLineOfASourceWithItsAddressCrlfTerminated()
        ' Each test has its own ports, and the source listens before the funnel starts so the
        ' funnel's first connect to it can succeed.
        Using source As New TestSource(21002), funnel As New FunnelProgram(FunnelProgram.Config(21000, 21002))
            Assert.True(source.WaitForConnections(1))
            ' ConnectClient returns only once the funnel prints that it takes data, so nothing
            ' sent below is lost before the client is served.
            Using client As Net.Sockets.TcpClient = funnel.ConnectClient(21000)
                ' A line may reach the funnel in two parts.
                source.Send("@fi")
                ' The pause lets the first fragment arrive alone, so the funnel has to join it
                ' with the next read.
                Threading.Thread.Sleep(500)
                ' "@fi" plus "rst" and CR give @first; "no at sign" lacks the @ and is not served;
                ' @last ends with a bare CR yet comes out with CRLF.
                source.Send("rst" & vbCr & "no at sign" & vbCrLf & "@second" & vbCrLf & "@last" & vbCr)
                Dim expected As String = "127.0.0.1>@first" & vbCrLf & "127.0.0.1>@second" & vbCrLf & "127.0.0.1>@last" & vbCrLf
                ' The expected text is 18 + 19 + 17 = 54 characters and ReadText stops there, so a
                ' served "no at sign" line would shift the text and fail.
                Assert.Equal(expected, TestSource.ReadText(client, expected.Length))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ServesTheLinesOfTwoSources()
        Using source1 As New TestSource(21012), source2 As New TestSource(21013),
              funnel As New FunnelProgram(FunnelProgram.Config(21010, 21012, 21013))
            Assert.True(source1.WaitForConnections(1) And source2.WaitForConnections(1))
            Using client As Net.Sockets.TcpClient = funnel.ConnectClient(21010)
                AssertALineOfEachReaches(client, source1, source2)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LogsAndSkipsAConfigWithNoSourcesAndASourceListedTwice()
        Using funnel As New FunnelProgram("<AirFunnel serverPort=""21020""><airSources/></AirFunnel>")
            Assert.True(funnel.WaitForOutput("Config file has no AirSources!"))
        End Using

        ' Port 21032 is listed twice; the funnel logs the duplicate and must still connect to it
        ' only once.
        Using source As New TestSource(21032), funnel As New FunnelProgram(FunnelProgram.Config(21030, 21032, 21032))
            Assert.True(funnel.WaitForOutput("Air source '127.0.0.1:21032' already in list..."))
            Assert.True(source.WaitForConnections(1))
            Threading.Thread.Sleep(1000)
            Assert.Equal(1, source.Connections)
        End Using
    End Sub

    <Fact>
    Public Sub EnterDisconnectsTheSourcesFlushesTheLogAndEnds()
        Using source As New TestSource(21042), funnel As New FunnelProgram(FunnelProgram.Config(21040, 21042))
            Assert.True(source.WaitForConnections(1))
            ' A newline on standard input ends Console.ReadLine in Main, which then cancels the
            ' funnel and the log.
            funnel.PressEnter()
            Assert.True(funnel.WaitForExit())
            ' WaitForExit has drained the output, so both the disconnect and the log's clean-up
            ' messages are in Printed.
            Assert.Contains("<127.0.0.1:21042> Disconnect requested!", funnel.Printed)
            Assert.Contains("cLog targets cleaned", funnel.Printed)
        End Using
    End Sub

    <Fact>
    Public Sub AReloadAddsASourceWhileTheClientStaysConnected()
        Using source1 As New TestSource(21052), source2 As New TestSource(21053),
              funnel As New FunnelProgram(FunnelProgram.Config(21050, 21052))
            Assert.True(source1.WaitForConnections(1))
            Using client As Net.Sockets.TcpClient = funnel.ConnectClient(21050)
                ' Reloads within 2 s of the last one are ignored.
                Threading.Thread.Sleep(2500)
                ' Rewriting config.xml in the program's folder makes the running funnel reload;
                ' source2 is connected only through that reload.
                funnel.WriteConfig(FunnelProgram.Config(21050, 21052, 21053))
                Assert.True(source2.WaitForConnections(1))
                AssertALineOfEachReaches(client, source1, source2)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub AFunnelStartedAfterACancelledOneServesOnItsPort()
        ' AirFunnel runs inside the test process here, so its config goes into the test's base
        ' directory under the name AirFunnel.configFile holds.
        IO.File.WriteAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, AirFunnel.configFile), FunnelProgram.Config(21070, 21072))
        Using source As New TestSource(21072)
            Dim first As New AirFunnel
            Using client As Net.Sockets.TcpClient = FunnelProgram.Connect(21070)
                first.cancel()
                ' The server closes the connection as its worker ends.
                Assert.Equal("", TestSource.ReadText(client, 1))
            End Using

            Dim second As New AirFunnel
            Using client As Net.Sockets.TcpClient = FunnelProgram.Connect(21070)
                ' TestSource counts every connection it ever accepted, so 2 means the first
                ' funnel's and the second's.
                Assert.True(source.WaitForConnections(2))
                Threading.Thread.Sleep(1000)
                source.Send("@again" & vbCrLf)
                Assert.Equal("127.0.0.1>@again" & vbCrLf, TestSource.ReadText(client, 18))
                second.cancel()
            End Using
        End Using
    End Sub

    ''' <summary>A line sent by each source reaches the client, CRLF-terminated, in either order.</summary>
    Private Shared Sub AssertALineOfEachReaches(client As Net.Sockets.TcpClient, source1 As TestSource, source2 As TestSource)
        source1.Send("@one" & vbCrLf)
        source2.Send("@two" & vbCrLf)
        Dim received As String = TestSource.ReadText(client, 32)
        ' The two sources race, so the lines are sorted before comparing; RemoveEmptyEntries drops
        ' the empty piece after the final CRLF.
        Assert.Equal({"127.0.0.1>@one", "127.0.0.1>@two"}, received.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries).OrderBy(Function(line) line))
    End Sub
End Class
