''' <summary>
''' An air source for the tests on a loopback port: it accepts every connection, sends text to all
''' of them and reads what the newest one sent.
''' </summary>
Public Class TestSource
    Implements IDisposable

    Private ReadOnly listener As Net.Sockets.TcpListener
    Private ReadOnly clients As New List(Of Net.Sockets.TcpClient)

    Public Sub New(port As Integer)
        listener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        listener.Server.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReuseAddress, True)
        listener.Start()
        Threading.Tasks.Task.Run(
            Sub()
                Try
                    Do
                        Dim client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                        SyncLock clients : clients.Add(client) : End SyncLock
                    Loop
                Catch ex As Net.Sockets.SocketException
                    ' The listener was stopped.
                End Try
            End Sub)
    End Sub

    Public ReadOnly Property Connections As Integer
        Get
            SyncLock clients : Return clients.Count : End SyncLock
        End Get
    End Property

    Public Function WaitForConnections(count As Integer) As Boolean
        Return WaitUntil(Function() Connections >= count)
    End Function

    Public Sub Send(message As String)
        Dim data() As Byte = Text.Encoding.ASCII.GetBytes(message)
        SyncLock clients
            For Each client In clients
                Try
                    client.GetStream().Write(data, 0, data.Length)
                Catch ex As Exception
                    ' A connection closed by this source or its peer.
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>Closes every accepted connection, as a source that goes away does.</summary>
    Public Sub CloseConnections()
        SyncLock clients
            For Each client In clients
                client.Close()
            Next
        End SyncLock
    End Sub

    Public Function ReceiveFromNewest(length As Integer) As String
        Dim client As Net.Sockets.TcpClient
        SyncLock clients : client = clients(clients.Count - 1) : End SyncLock
        Return ReadText(client, length)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
        CloseConnections()
    End Sub

    ''' <summary>Reads until length characters arrived, the peer closed or 10 s passed.</summary>
    Public Shared Function ReadText(client As Net.Sockets.TcpClient, length As Integer) As String
        client.ReceiveTimeout = 10000
        Dim received As New Text.StringBuilder
        Dim buffer(1023) As Byte
        Try
            Do While received.Length < length
                Dim count As Integer = client.GetStream().Read(buffer, 0, buffer.Length)
                If count = 0 Then Exit Do
                received.Append(Text.Encoding.ASCII.GetString(buffer, 0, count))
            Loop
        Catch ex As IO.IOException
            ' Timed out: the text so far is returned.
        End Try
        Return received.ToString
    End Function

    Public Shared Function WaitUntil(condition As Func(Of Boolean), Optional milliseconds As Integer = 15000) As Boolean
        Dim deadline As DateTime = Now.AddMilliseconds(milliseconds)
        Do Until condition()
            If Now > deadline Then Return False
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function
End Class
