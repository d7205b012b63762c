''' <summary>
''' Reads config.xml into a set of AirFunnelConnection sources keyed by endpoint, collects the text
''' lines they raise in a shared queue, and forwards those lines to one TCP client that a background
''' worker accepts on serverPort. The worker reports progress 1 when a client connects and 0 when it
''' leaves, and the progress handler turns queue intake and the performance timer on or off to
''' match. A file watcher calls reloadConfig when config.xml is written. Reloads only add endpoints
''' that are not already present, and they start the worker only if it is not running. cancel stops
''' each source, empties the dictionary and asks the worker to stop.
''' </summary>
Public Class AirFunnel
    Public Const defaultTCPport As Integer = 10002
    Public Const defaultServerPort = 10000
    Public Const configFile As String = "config.xml"

    ''' <summary>
    ''' Time of the last reload that went ahead. It starts at DateTime.MinValue, so the first call
    ''' from the constructor always passes the two-second check.
    ''' </summary>
    Dim lastChange As DateTime

    Private WithEvents watcher As IO.FileSystemWatcher

    Private WithEvents bwTCPserver As New ComponentModel.BackgroundWorker
    Private WithEvents tPerf As New Timers.Timer

    Dim inQueue As New Queue(Of String)
    Dim acceptInQueue As Boolean = False
    ''' <summary>
    ''' msgsOut counts lines written since the last timer tick, and msgsMiss counts lines dropped
    ''' because the queue was full.
    ''' </summary>
    Dim msgsOut As Integer = 0, msgsMiss As Integer = 0

    ''' <summary>
    ''' IPEndPoint compares address and port by value, so a source listed twice is added only once.
    ''' </summary>
    Private listeners As New Dictionary(Of Net.IPEndPoint, AirFunnelConnection)
    Private serverPort As Integer = defaultServerPort

    Public Sub New()
        bwTCPserver.WorkerReportsProgress = True
        bwTCPserver.WorkerSupportsCancellation = True

        ' tPerf_tick divides msgsOut by 10 to get a per-second rate, so this 10000 ms interval and
        ' that divisor must change together.
        tPerf.Interval = 10000

        Try
            watcher = New IO.FileSystemWatcher(AppDomain.CurrentDomain.BaseDirectory)

            watcher.Filter = configFile
            watcher.NotifyFilter = IO.NotifyFilters.LastWrite

            ' An error in a reload is logged, as it would otherwise end the process.
            AddHandler watcher.Changed, Sub()
                                            Try
                                                reloadConfig()
                                            Catch ex As Exception
                                                Log("Could not reload the config file: " & ex.Message, cLog.severity.err)
                                            End Try
                                        End Sub
            watcher.EnableRaisingEvents = True
        Catch ex As Exception
            Log("Could not set up FSWatcher, on-the-fly reload of the config file will be disabled: " & ex.Message, cLog.severity.warning)
        End Try

        ' Unlike a reload from the watcher, this first load has no handler, so a missing file or
        ' bad XML throws out of New.
        reloadConfig()
    End Sub

    Public Sub reloadConfig()
        ' Changed can fire several times for one save. With a reload at 12:00:00, a call at
        ' 12:00:01.5 is skipped because 12:00:02 >= Now.
        If lastChange.AddSeconds(2) >= Now Then
            Exit Sub
        End If

        Log("Configuration file has been changed!", cLog.severity.notice)
        lastChange = Now
        Threading.Thread.Sleep(500)

        Dim xml As Xml.XmlDocument = New Xml.XmlDocument

        xml.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, configFile))

        ' If the root element is not AirFunnel, SelectSingleNode returns Nothing and this line
        ' throws. The attribute text is converted to Integer implicitly, so a non-numeric value
        ' also throws.
        Dim xServerPort As Xml.XmlAttribute = xml.SelectSingleNode("/AirFunnel").Attributes("serverPort")
        If Not xServerPort Is Nothing Then serverPort = xServerPort.Value

        Dim xAirSources As Xml.XmlNodeList = xml.SelectNodes("/AirFunnel/airSources/source")

        If xAirSources.Count > 0 Then
            For Each xSource As Xml.XmlNode In xAirSources
                Dim thisPort As Integer = defaultTCPport
                If Not xSource.Attributes("port") Is Nothing Then thisPort = xSource.Attributes("port").Value

                ' IPAddress.Parse accepts only IP literals. A bad entry throws and stops the loop,
                ' but sources added before it stay in the dictionary.
                Dim ep As New Net.IPEndPoint(Net.IPAddress.Parse(xSource.InnerText), thisPort)

                If listeners.ContainsKey(ep) Then
                    Log("Air source '" & ep.ToString & "' already in list...", cLog.severity.info)
                Else
                    Log("Air source '" & ep.ToString & "' added to connection list", cLog.severity.info)

                    Dim thisConnection As New AirFunnelConnection(ep)

                    listeners.Add(ep, thisConnection)

                    AddHandler thisConnection.handleRx, AddressOf handleRxData
                End If
            Next

            ' A running server and its client go on; the worker is started only when it isn't running.
            Try
                ' serverPort is read when DoWork starts, so a port changed while a worker is
                ' running does not take effect.
                If Not bwTCPserver.IsBusy Then bwTCPserver.RunWorkerAsync()
            Catch ex As Exception
                Log("Could not start server: " & ex.Message, cLog.severity.info)
            End Try
        Else
            Log("Config file has no AirSources!", cLog.severity.err)
        End If
    End Sub

    Private Sub handleRxData(Data As String)
        ' Lines that arrive while no client is connected are discarded and are not counted as
        ' missed.
        If acceptInQueue = False Then
            Exit Sub
        End If

        ' Once the queue holds more than 5000 lines, each new line is dropped and counted, and the
        ' next tick reports the count.
        If inQueue.Count > 5000 Then
            msgsMiss += 1
            Exit Sub
        End If

        SyncLock inQueue
            inQueue.Enqueue(Data)
        End SyncLock
    End Sub

    Private Sub tPerf_tick() Handles tPerf.Elapsed
        Log("Messages in queue: " & inQueue.Count, cLog.severity.info)
        ' This is Double division, so 25 lines in 10 seconds gives 2.5/s.
        Log("Outgoing performance: " & (msgsOut / 10) & "/s", cLog.severity.info)

        If msgsMiss > 0 Then
            Log("WARNING: Missed " & msgsMiss & " messages to prevent overflow, check client application!", cLog.severity.warning)
            msgsMiss = 0
        End If

        msgsOut = 0
    End Sub

    Private Sub bwTCPserver_progressChg(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles bwTCPserver.ProgressChanged
        ' 0 means no client is connected and 1 means a client is connected. Both branches log only
        ' when the state changes, so repeated reports are silent.
        Select Case e.ProgressPercentage
            Case 0
                If acceptInQueue Then Log("Client disconnected, will disable queue...", cLog.severity.warning)
                acceptInQueue = False
                tPerf.Enabled = False
            Case 1
                If Not acceptInQueue Then Log("Client connected, will enable data processing!", cLog.severity.notice)
                acceptInQueue = True
                tPerf.Enabled = True
        End Select
    End Sub

    Private Sub bwTCPserver_doWork(s As Object, e As System.ComponentModel.DoWorkEventArgs) Handles bwTCPserver.DoWork
        With New Net.Sockets.TcpListener(serverPort)
            .Start()

            Do Until bwTCPserver.CancellationPending
                Try
                    ' AcceptTcpClient blocks until a client arrives. Because of this,
                    ' CancellationPending is checked only between clients, and only one client is
                    ' served at a time.
                    Dim client As Net.Sockets.TcpClient = .AcceptTcpClient

                    bwTCPserver.ReportProgress(1)

                    Log("Client connected: " & client.Client.RemoteEndPoint.ToString, cLog.severity.info)

                    Dim ns As Net.Sockets.NetworkStream = client.GetStream

                    Do While Not bwTCPserver.CancellationPending And client.Connected And ns.CanWrite
                        Try
                            ' An empty queue is polled every 100 ms.
                            If inQueue.Count = 0 Then
                                Threading.Thread.Sleep(100)
                                Continue Do
                            End If

                            Dim l As New List(Of String)
                            Dim ls As String = ""

                            ' The queue is copied and cleared under the lock, so handleRxData can
                            ' keep adding lines while the batch is joined with CRLF and sent.
                            SyncLock inQueue
                                l.AddRange(inQueue)
                                inQueue.Clear()
                            End SyncLock

                            For Each li As String In l
                                ls &= li & vbCrLf
                                msgsOut += 1
                            Next

                            ' ASCII encoding replaces any non-ASCII character with '?'.
                            Dim sb() As Byte = Text.Encoding.ASCII.GetBytes(ls)

                            ns.Write(sb, 0, sb.Length)
                            ns.Flush()
                        Catch ex As Exception
                            Log("Could not send data: " & ex.Message, cLog.severity.err)
                        End Try
                    Loop

                    ns.Close()

                    bwTCPserver.ReportProgress(0)
                Catch ex As Exception
                    Log("Error in handling server connection: " & ex.Message, cLog.severity.err)
                End Try

                bwTCPserver.ReportProgress(0)
            Loop
            .Stop()
        End With
    End Sub

    ''' <summary>
    ''' A failure in one source is logged and the loop moves on to the next. Clearing the dictionary
    ''' lets a later reloadConfig add every source again.
    ''' </summary>
    Public Sub cancel()
        Log("Called cancel; will terminate", cLog.severity.info)

        For Each kvp In listeners
            Try
                kvp.Value.cancel()
            Catch ex As Exception
                Log("Could not stop listener '" & kvp.Key.ToString & "': " & ex.Message, cLog.severity.warning)
            End Try
        Next

        listeners.Clear()

        ' The worker sees the request only after its current client disconnects, because the
        ' accept call blocks.
        If bwTCPserver.IsBusy Then bwTCPserver.CancelAsync()
    End Sub

    Private Sub Log(message As String, Optional severity As cLog.severity = cLog.severity.info)
        ' Every message from this class is tagged AF-MAIN.
        cLog.Log(message, severity, "AF-MAIN")
    End Sub
End Class
