' Stand-in for an air source, the receiving device that AirFunnel connects to, which cannot be had
' here: it listens on a loopback port (first argument, default 10002) and sends each line of its
' standard input, CRLF-terminated, to every connected client.
Module AirSource
    Private clients As New List(Of Net.Sockets.TcpClient)

    Sub Main(args As String())
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 10002))
        listener.Start()

        Dim acceptor As New Threading.Thread(
            Sub()
                Do
                    Dim client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                    SyncLock clients : clients.Add(client) : End SyncLock
                Loop
            End Sub)
        acceptor.IsBackground = True
        acceptor.Start()

        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            Dim data() As Byte = Text.Encoding.ASCII.GetBytes(line & vbCrLf)
            SyncLock clients
                For Each client In clients.ToArray()
                    Try
                        client.GetStream().Write(data, 0, data.Length)
                    Catch ex As Exception
                        clients.Remove(client)
                    End Try
                Next
            End SyncLock
            line = Console.ReadLine()
        Loop
    End Sub
End Module
