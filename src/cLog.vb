'''<summary>This class is a general Logger class which works with "targets". Any actual logger application is implemented as a target where messages that have to be logged are fed into</summary>
Public Class cLog

#Region "API"
    ''' <summary>Log a message. It is added to the Log queue and processed further as a fallthrough to targets</summary>
    ''' <param name="message">The message to log</param>
    ''' <param name="severity">The message's severity level</param>
    ''' <param name="source">The name of the source of the message</param>
    Shared Sub Log(ByVal message As String, Optional ByVal severity As severity = severity.info, Optional ByVal source As String = "SYS")
        ' Lower numbers are more severe. A message is dropped here if it is less severe than the
        ' most verbose target. Until the first addTarget, only emergency (0) passes.
        If severity > minimalSeverity Then
            Exit Sub
        End If
        Dim msg As New Message
        msg._message = message
        msg._severity = severity
        msg.source = source

        ' Messages are dropped, not queued, unless the log is running (doWhile = 2, set by New).
        ' This covers both during and after cancel.
        If doWhile < 2 Then
            Exit Sub
        End If
        Try : SyncLock queue : queue.Enqueue(msg) : End SyncLock
        Catch ex As Exception
            Console.WriteLine("ERROR while enqueing message!")
        End Try
    End Sub

    ''' <summary>Register a new target to the Log class. Do this before first Log() call!</summary>
    ''' <param name="name">The name of the target to add. This is used when deleting a target</param>
    ''' <param name="target">For Standard targets, only fill in class and object name. For file targets, fill in filename. For special targets, fill in "#[name]#", e.g., for the console target "#CONSOLE#"</param>
    ''' <param name="minimalSeverity">(optional) The level this target is interested in</param>
    ''' <remarks>If the target file doesn't exist, it is created. If the target file exists, the logger will append to it.</remarks>
    Public Overloads Sub addTarget(ByVal name As String, ByRef target As Object, Optional ByRef minimalSeverity As severity = severity.info)
        Dim tts As New Target
        tts._minSeverity = minimalSeverity
        ' The shared threshold only ever rises, so it follows the most verbose target. Each target
        ' filters further in ProgressChanged.
        If minimalSeverity > cLog.minimalSeverity Then
            Console.WriteLine("cLog: Minimal severity is now " & minimalSeverity, cLog.severity.debug)
            cLog.minimalSeverity = minimalSeverity
        End If
        ' Dispatch uses the runtime type name. Members such as Source and Close are late-bound
        ' calls on Object.
        Select Case target.GetType.ToString
            Case "System.Diagnostics.EventLog"
                'append to eventlog
                Try
                    ' If the event source cannot be checked or created, the error is logged and
                    ' the target is not registered.
                    If System.Diagnostics.EventLog.SourceExists(target.Source, target.MachineName) = False Then
                        System.Diagnostics.EventLog.CreateEventSource(New System.Diagnostics.EventSourceCreationData(target.Source, target.Log))
                    End If
                Catch ex As Exception
                    Log("Could not add new target " & name & "  [" & target.GetType.ToString & "]: " & ex.Message, cLog.severity.err)
                    Exit Sub
                End Try
                tts._target = target

            Case "System.String"
                'determine the type of target as the string is used multiple ways (with ea prefix)
                Select Case target
                    Case "#CONSOLE#"
                        tts._target = target
                    Case Else
                        ' files keeps the same path from being opened by two writers.
                        If files.Contains(target) = False Then
                            If System.IO.File.Exists(target) = False Then
                                Dim s As System.IO.FileStream = System.IO.File.Create(target)
                                s.Close()
                                Threading.Thread.Sleep(10)
                            End If
                            ' AppendText keeps existing content, so entries are added after
                            ' anything already in the file.
                            Dim s2 As System.IO.StreamWriter = System.IO.File.AppendText(target)
                            ' AutoFlush writes each line straight through to the file.
                            s2.AutoFlush = True
                            tts._target = s2
                            files.Add(target)
                        Else
                            Log("This target file is already added: '" & target & "'", cLog.severity.warning)
                            Exit Sub
                        End If
                End Select
            Case Else
                tts._target = target
        End Select
        SyncLock targets
            ' Dictionary.Add throws on a name already registered, and the exception reaches the
            ' caller.
            targets.Add(name, tts)
        End SyncLock
        Log("Added new target: " & name & "  [" & target.GetType.ToString & "]", severity.debug)
    End Sub

    ''' <summary>This overloaded method is the same as addTarget(string, object, severity) but its more practical to use from other languages,e.g. VB.Net supports optional parameters while C# doesn't</summary>
    Public Overloads Sub addTarget(ByVal name As String, ByVal type As targetType, ByVal target As Object, Optional ByRef minimalSeverity As severity = severity.info)
        addTarget(name, target, minimalSeverity)
    End Sub

    ''' <summary>Removes a registered target from the log class, cleaning up resources. Removing is done quiet!</summary>
    Public Sub deleteTarget(ByVal name As String)
        Dim tt As Target
        Try
            ' An unknown name returns without any message.
            If targets.ContainsKey(name) = False Then
                Exit Sub
            End If
            tt = targets(name)
            ' Only EventLog and StreamWriter targets are closed. Other targets are just
            ' unregistered.
            Select Case tt._target.GetType.ToString
                Case "System.Diagnostics.EventLog", "System.IO.StreamWriter"
                    ' The file may be added again.
                    If TypeOf tt._target Is IO.StreamWriter Then files.RemoveAll(Function(f) IO.Path.GetFullPath(f) = IO.Path.GetFullPath(tt._target.BaseStream.Name))
                    'close the file etc
                    tt._target.Close()
            End Select
            SyncLock targets : targets.Remove(name) : End SyncLock
            Log("Target removed: " & name, cLog.severity.debug)
            Console.WriteLine("cLog target removed: " & name)
        Catch ex As Exception
            Log("Could not delete target: " & name & ": " & ex.Message, severity.err)
            Console.WriteLine("cLog could not delete target: " & name & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>This method cancels the log process</summary>
    Public Sub cancel()
        ' Blocks in 10 ms steps until DoWork sets doWhile to 0; once the worker has ended
        ' (doWhile = 0), it does not wait. From here on, Log drops new messages because doWhile is
        ' below 2.
        If doWhile = 2 Then doWhile = 1
        Dim n As DateTime = Now
        Console.WriteLine("cLog cancel detected - will flush all remaining messages (" & queue.Count & ")")
        While doWhile > 0
            Threading.Thread.Sleep(10)
        End While
        ' Milliseconds become seconds rounded to two places. For example, 1234 ms prints 1.23s.
        Console.WriteLine("cLog messages flushed in " & (Math.Round(Now.Subtract(n).TotalMilliseconds / 1000, 2)) & "s, will cleanup targets (" & targets.Count & ")")
        n = Now
        ' The keys are copied first because deleteTarget removes entries from the dictionary,
        ' which cannot change while it is being enumerated.
        Dim l As New List(Of String)
        For Each t As KeyValuePair(Of String, Target) In targets
            l.Add(t.Key)
        Next
        For i As Integer = l.Count - 1 To 0 Step -1
            deleteTarget(l(i))
            l.Remove(l(i))
        Next
        Console.WriteLine("cLog targets cleaned in " & Math.Round(Now.Subtract(n).TotalMilliseconds / 1000, 2) & "s")
    End Sub

#End Region

#Region "PROPERTIES"
    ''' <summary>Flag to enable Console logging. This is used by the Log class itself and mostly handy for "barebones" applications (think TRay)</summary>
    Shared Property enableConsole As Boolean = False

#End Region

#Region "INTERNALS"

    ''' <summary>The "queue" itself</summary>
    Private Shared WithEvents queue As New Queue(Of Message)

    ''' <summary>
    ''' Each instance sets doWhile to 2 and starts its own worker on construction, so a cancel
    ''' before DoWork has started still waits for the worker's flush.
    ''' </summary>
    Public Sub New()
        doWhile = 2
        QueueWorker = New System.ComponentModel.BackgroundWorker
        QueueWorker.WorkerReportsProgress = True
        QueueWorker.WorkerSupportsCancellation = True
        QueueWorker.RunWorkerAsync()
    End Sub

    ''' <summary>Queue worker is where the Queue polling works</summary>
    Private WithEvents QueueWorker As System.ComponentModel.BackgroundWorker
    Shared messageCounter As Integer = 0
    ''' <summary>Worker/QueueWorker continuation flag: 2 = running, 1 = flush remaining messages and stop, 0 = stopped</summary>
    Shared doWhile As Integer = 0
    ''' <summary>Lowest severity of messages to be logged [short circuiting]</summary>
    Shared minimalSeverity As severity = severity.emergency
    Public Shared enableDebug As Boolean = True

    ''' <summary>List of files to be logged to (sanity check)</summary>
    Private files As New List(Of String)

    ''' <summary>Dictionary of targets to be logged to</summary>
    Private targets As New Dictionary(Of String, Target)

    ''' <summary>
    ''' Runs on a worker thread. Output to targets goes through ReportProgress, which
    ''' BackgroundWorker raises on the context that created it, so RichTextBox writes happen there
    ''' when created on the UI thread.
    ''' </summary>
    Private Sub DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles QueueWorker.DoWork
        Dim msg As Message
        Try
            While doWhile > 0
                If queue.Count > 0 Then
                    'lock message queue and pop message
                    ' Another instance's worker may have taken the last message since Count.
                    SyncLock queue
                        If queue.Count = 0 Then Continue While
                        msg = queue.Dequeue
                    End SyncLock
                    If enableConsole Then

                        Console.ForegroundColor = SeverityToConsoleColor(msg._severity)
                        Console.WriteLine(msg.getStamp & msg._message)
                    End If
                    ' While cancel flushes (doWhile = 1) the message is written here, before cancel
                    ' removes the targets; RichTextBox targets skip it.
                    If doWhile = 1 Then
                        ProgressChanged(Me, New System.ComponentModel.ProgressChangedEventArgs(1, msg))
                    Else
                        QueueWorker.ReportProgress(1, msg)
                    End If

                Else
                    ' With doWhile = 1 the loop ends only once the queue is empty, so every queued
                    ' message is still written before doWhile becomes 0.
                    If doWhile = 1 Then
                        Exit While
                    End If
                    'idle state
                    Threading.Thread.Sleep(100)
                End If
            End While
        Catch ex As Exception
            Console.WriteLine("ERROR while polling message queue: " & ex.Message)
        End Try
        'flag end of worker
        doWhile = 0
    End Sub

    Private Sub ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles QueueWorker.ProgressChanged
        Dim msg As Message = e.UserState
        If msg Is Nothing Then
            Exit Sub
        End If

        Try
            ' A copy, as addTarget and deleteTarget may change targets meanwhile.
            Dim snapshot() As KeyValuePair(Of String, Target)
            SyncLock targets : snapshot = targets.ToArray : End SyncLock
            For Each target As KeyValuePair(Of String, Target) In snapshot
                Dim t As Target = target.Value
                ' A target takes messages at or above its own level. For example, a warning (4)
                ' target gets err (3) but not info (6).
                If t._minSeverity < msg._severity Then
                    Continue For
                End If
                ' An exception from one target is printed and the remaining targets are still
                ' written.
                Try
                    Select Case t._target.GetType.ToString
                        Case "System.Windows.Forms.RichTextBox"
                            ' RichTextBox targets stop receiving messages once cancel begins.
                            ' Files and the console still get the flushed remainder.
                            If doWhile < 2 Then
                                Continue For
                            End If
                            With t._target
                                ' Setting SelectionColor before AppendText makes the appended text
                                ' use the severity color.
                                .SelectionColor = SeverityToColor(msg._severity)
                                .AppendText(msg.getStamp & msg._message & Environment.NewLine)
                                .ScrollToCaret()
                            End With
                        Case "System.Diagnostics.EventLog"
                            t._target.WriteEntry(msg.getStamp & msg._message, SyslogSeverityToEventLogSeverity(msg._severity))
                        Case "System.IO.StreamWriter"
                            t._target.WriteLine(msg.getStamp & msg._message)
                            t._target.Flush()
                        ' A string target other than "#CONSOLE#" writes nothing.
                        Case "System.String"
                            Select Case t._target
                                Case "#CONSOLE#"
                                    Console.ForegroundColor = SeverityToConsoleColor(msg._severity)
                                    Console.WriteLine(msg.getStamp & msg._message)
                            End Select
                        Case Else
                            Console.WriteLine("Unknown target type: " & t._target.GetType.ToString)
                    End Select
                Catch ex As Exception
                    Console.WriteLine("ERROR while writing to target [TARGET='" & t._target.ToString & "' TYPE='" & t._target.GetType.ToString & "'  DW=" & doWhile & "]: " & ex.Message)
                End Try
            Next
        Catch ex As Exception
            Console.WriteLine("ERROR while writing to targets: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Support"
    ''' <summary>Convert a severity level to a color string</summary>
    Public Shared Function SeverityToColor(ByRef level As severity) As System.Drawing.Color
        Select Case level
            Case severity.emergency, severity.alert, severity.critical
                Return System.Drawing.Color.Red
            Case severity.err
                Return System.Drawing.Color.DeepPink
            Case severity.warning
                Return System.Drawing.Color.Orange
            Case severity.notice
                Return System.Drawing.Color.DarkGreen
            Case severity.info
                Return System.Drawing.Color.Black
            Case severity.debug
                Return System.Drawing.Color.DarkGray
            Case Else
                Return System.Drawing.Color.Black
        End Select
    End Function

    ''' <summary>Convert a severity level to a Console.ConsoleColor</summary>
    Public Shared Function SeverityToConsoleColor(ByRef level As severity) As System.ConsoleColor
        Select Case level
            Case severity.emergency, severity.alert, severity.critical
                Return ConsoleColor.Red
            Case severity.err
                Return ConsoleColor.Yellow
            Case severity.warning
                Return ConsoleColor.Cyan
            Case severity.notice
                Return ConsoleColor.Green
            Case severity.info
                Return ConsoleColor.White
            Case severity.debug
                Return ConsoleColor.DarkGray
            Case Else
                Return ConsoleColor.White
        End Select
    End Function

    ''' <summary>
    ''' Levels 0 to 3 map to Error, 4 maps to Warning, and everything else maps to Information.
    ''' </summary>
    Public Shared Function SyslogSeverityToEventLogSeverity(ByVal severity As cLog.severity) As System.Diagnostics.EventLogEntryType
        Select Case severity
            Case cLog.severity.alert, cLog.severity.critical, cLog.severity.emergency, cLog.severity.err
                Return System.Diagnostics.EventLogEntryType.Error
            Case cLog.severity.warning
                Return System.Diagnostics.EventLogEntryType.Warning
            Case Else
                Return System.Diagnostics.EventLogEntryType.Information
        End Select
    End Function
#End Region

#Region "Public types"
    ''' <summary>
    ''' Syslog numbering. The threshold comparisons depend on this order, where a lower value is
    ''' more severe.
    ''' </summary>
    Enum severity As Integer
        emergency = 0
        alert = 1
        critical = 2
        err = 3
        warning = 4
        notice = 5
        info = 6
        debug = 7
    End Enum
    Enum targetType
        filePlaintext = 0
        fileHTML = 1
    End Enum
    Class Message
        Public _message As Object
        Public _severity As severity
        ''' <summary>
        ''' Set when Log creates the message, not when a target writes it.
        ''' </summary>
        Public _timestamp As DateTime = Date.Now
        Public source As String = "SYS"
        Public Function getStamp() As String
            ' The severity prints as its number, e.g. "%AF-CONNECTION-6:  " for info. MMM follows
            ' the current culture.
            Return _timestamp.ToString("MMM dd HH:mm:ss.fff") & ": %" & source & "-" & _severity & ":  "
        End Function
    End Class

    Private Class Target
        Public _target As Object
        Public _minSeverity As severity

    End Class
#End Region

End Class
