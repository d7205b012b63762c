' cLog keeps its queue and flags in shared fields, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>cLog as a program uses it: a New cLog, its targets, cLog.Log and cancel.</summary>
Public Class cLogTests

    ''' <summary>
    ''' A fresh file per test, since cLog's state is shared and a reused file could hold lines from
    ''' earlier tests.
    ''' </summary>
    Private Shared Function NewFile() As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "clog-" & Guid.NewGuid.ToString("N") & ".log")
    End Function

    <Fact>
    Public Sub AFileTargetTakesItsSeveritiesAndCancelFlushesTheQueue()
        Dim file As String = NewFile()
        Dim log As New cLog
        ' With warning given, err and warning are written and notice is not, as the two lines read
        ' back show.
        log.addTarget("file", file, cLog.severity.warning)
        cLog.Log("an error", cLog.severity.err)
        cLog.Log("a warning", cLog.severity.warning)
        cLog.Log("a notice", cLog.severity.notice)
        ' cancel comes before reading because it flushes the queue; the file is complete only
        ' after it.
        log.cancel()

        Dim lines() As String = IO.File.ReadAllLines(file)
        Assert.Equal(2, lines.Length)
        ' The numbers follow syslog severities: err is 3, warning 4.
        Assert.EndsWith("%SYS-3:  an error", lines(0))
        Assert.EndsWith("%SYS-4:  a warning", lines(1))
    End Sub

    <Fact>
    Public Sub CancelReturnsBeforeTheWorkerRunsAndWhenCalledAgain()
        Dim file As String = NewFile()
        ' Run on a task with a 5 s limit, so a cancel that hangs fails the test instead of
        ' blocking it.
        Assert.True(Threading.Tasks.Task.Run(
            Sub()
                Dim log As New cLog
                log.addTarget("file", file)
                cLog.Log("logged at once")
                ' Cancelled right after logging, possibly before the worker has started, and then
                ' once more; both calls must return and the message must still be written.
                log.cancel()
                log.cancel()
            End Sub).Wait(5000))
        Assert.Contains("logged at once", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub AFileAddedTwiceLeavesTheOtherTargetsWorking()
        Dim file1 As String = NewFile(), file2 As String = NewFile()
        Dim log As New cLog
        log.addTarget("first", file1)
        ' The same file under a second name; the target added after it must still get the message.
        log.addTarget("again", file1)
        log.addTarget("second", file2)
        cLog.Log("to both files")
        log.cancel()

        Assert.Contains("to both files", IO.File.ReadAllText(file1))
        Assert.Contains("to both files", IO.File.ReadAllText(file2))
    End Sub

    <Fact>
    Public Sub AnEventLogTargetWritesEntriesOfTheMappedType()
        Dim folder As String = NewFile()
        ' Mono keeps event logs in the local folder this variable names, so entries go under the
        ' unique temp path rather than a system log.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & folder)
        Try
            Dim log As New cLog
            log.addTarget("eventlog", New EventLog("AirFunnelTest", ".", "AirFunnelTestSource"))
            cLog.Log("an error entry", cLog.severity.err)
            cLog.Log("a warning entry", cLog.severity.warning)
            cLog.Log("an info entry", cLog.severity.info)
            log.cancel()

            Dim entries = New EventLog("AirFunnelTest").Entries.Cast(Of EventLogEntry)
            ' Maps err to Error, warning to Warning and info to Information; Single also demands
            ' exactly one entry per message, matched by its end.
            Assert.Equal(New EventLogEntryType() {EventLogEntryType.Error, EventLogEntryType.Warning, EventLogEntryType.Information},
                         {"an error entry", "a warning entry", "an info entry"}.Select(Function(text) entries.Single(Function(entry) entry.Message.EndsWith(text)).EntryType).ToArray)
        Finally
            ' Cleared so later tests get the default event log store.
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ARichTextBoxTargetShowsTheMessages()
        Dim testContext As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
        Using box As New Windows.Forms.RichTextBox
            ' As in a WinForms program, the log is created on the UI thread, which writes the box.
            ' Mono's WindowsFormsSynchronizationContext posts to the thread that made the first one,
            ' so no other test makes one.
            Threading.SynchronizationContext.SetSynchronizationContext(New Windows.Forms.WindowsFormsSynchronizationContext)
            Try
                Dim log As New cLog
                log.addTarget("box", box)
                cLog.Log("shown in the box", cLog.severity.warning)
                ' DoEvents runs the work posted to this thread, which is where the box gets
                ' written.
                Assert.True(TestSource.WaitUntil(
                    Function()
                        Windows.Forms.Application.DoEvents()
                        Return box.Text.Contains("shown in the box")
                    End Function))
                log.cancel()
            Finally
                Threading.SynchronizationContext.SetSynchronizationContext(testContext)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub TheTypedOverloadAddsAWorkingTarget()
        Dim file As String = NewFile()
        Dim log As New cLog
        log.addTarget("typed", cLog.targetType.filePlaintext, file)
        cLog.Log("through the typed overload")
        log.cancel()

        Assert.Contains("through the typed overload", IO.File.ReadAllText(file))
    End Sub
End Class
