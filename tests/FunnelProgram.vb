''' <summary>
''' Runs the funnel's console program under Mono in a folder of its own, beside its config.xml, from
''' another working directory, and collects what it prints.
''' </summary>
Public Class FunnelProgram
    Implements IDisposable

    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "airfunnel-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly program As Process
    Private ReadOnly output As New Concurrent.ConcurrentQueue(Of String)

    Public Sub New(config As String)
        IO.Directory.CreateDirectory(folder)
        For Each file In {"AirFunnelStart.exe", "AirFunnelLib.dll"}
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, file), IO.Path.Combine(folder, file))
        Next
        WriteConfig(config)
        program = Process.Start(New ProcessStartInfo("mono", IO.Path.Combine(folder, "AirFunnelStart.exe")) With {
            .WorkingDirectory = IO.Path.GetTempPath(), .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        AddHandler program.OutputDataReceived, Sub(sender, e) output.Enqueue(e.Data)
        program.BeginOutputReadLine()
    End Sub

    ''' <summary>A config.xml with loopback sources on the given ports.</summary>
    Public Shared Function Config(serverPort As Integer, ParamArray sourcePorts() As Integer) As String
        Return "<AirFunnel serverPort=""" & serverPort & """><airSources>" &
            String.Concat(sourcePorts.Select(Function(port) "<source port=""" & port & """>127.0.0.1</source>")) &
            "</airSources></AirFunnel>"
    End Function

    Public Sub WriteConfig(config As String)
        IO.File.WriteAllText(IO.Path.Combine(folder, "config.xml"), config)
    End Sub

    Public ReadOnly Property Printed As String
        Get
            Return String.Join(vbLf, output)
        End Get
    End Property

    Public Function WaitForOutput(text As String) As Boolean
        Return TestSource.WaitUntil(Function() Printed.Contains(text))
    End Function

    ''' <summary>Connects a client to the funnel's server and waits until the funnel takes data for it.</summary>
    Public Function ConnectClient(port As Integer) As Net.Sockets.TcpClient
        Dim client As Net.Sockets.TcpClient = Connect(port)
        Assert.True(WaitForOutput("will enable data processing"))
        Return client
    End Function

    ''' <summary>Connects a client to a server on the port once it listens.</summary>
    Public Shared Function Connect(port As Integer) As Net.Sockets.TcpClient
        Dim client As Net.Sockets.TcpClient = Nothing
        Assert.True(TestSource.WaitUntil(
            Function()
                Try
                    client = New Net.Sockets.TcpClient("127.0.0.1", port)
                    Return True
                Catch ex As Net.Sockets.SocketException
                    Return False
                End Try
            End Function))
        Return client
    End Function

    Public Sub PressEnter()
        program.StandardInput.WriteLine()
    End Sub

    ''' <summary>Waits up to 20 s for the program to end, then for the rest of its output.</summary>
    Public Function WaitForExit() As Boolean
        If Not program.WaitForExit(20000) Then Return False
        program.WaitForExit()
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not program.HasExited Then program.Kill()
        IO.Directory.Delete(folder, True)
    End Sub
End Class
