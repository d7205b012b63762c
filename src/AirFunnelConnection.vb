''' <summary>
''' Forwards each received line starting with "@" as "address&gt;line" and logs the message rate
''' every 10 seconds.
''' </summary>
Public Class AirFunnelConnection

    Dim target As Net.IPEndPoint
    Public Event handleRx(ByVal data As String)

    Private WithEvents connection As TCPlistener

    Sub New(ByVal target As Net.IPEndPoint)
        Me.target = target

        connection = New TCPlistener(True, 5000)
        connection.connect(target, False, 5000)
        tPerf.Interval = 10000
    End Sub

    Private WithEvents tPerf As New Timers.Timer
    Private Sub tPerf_tick() Handles tPerf.Elapsed
        ' The count covers the 10 s interval, so it is divided by 10. For example, 37 messages
        ' gives 3.7/s.
        Log("Performance: " & (msgsIn / 10) & "/s", cLog.severity.info)
        msgsIn = 0
    End Sub

    Private msgsIn As Integer = 0
    ''' <summary>The text after the last CR received, completed by the next chunk.</summary>
    Private rxRest As String = ""

    Sub cancel()
        Log("Disconnect requested!")
        connection.disconnect()
    End Sub

    Private Sub handle_RX(ByVal data As Byte()) Handles connection.dataRx
        ' Splits on CR only. Trim removes a leftover LF and any spaces, so CRLF input still
        ' matches "@". A line is taken once its CR has arrived; a line split across two chunks
        ' waits in rxRest for its end.
        Dim text As String = rxRest & System.Text.Encoding.ASCII.GetString(data)
        rxRest = text.Substring(text.LastIndexOf(vbCr) + 1)
        For Each line As String In text.Substring(0, text.Length - rxRest.Length).Split(vbCr)
            If Not line.Trim.StartsWith("@") Then
                Continue For
            End If
            msgsIn += 1
            RaiseEvent handleRx(target.Address.ToString & ">" & line.Trim)
        Next
    End Sub

    Private Sub connectionStateChanged(ByVal oldState As TCPlistener.state, ByVal newState As TCPlistener.state) Handles connection.connectionStateChanged
        Log("Connection state changed          [" & oldState.ToString & "->" & newState.ToString & "]", cLog.severity.notice)
        Select Case newState
            Case TCPlistener.state.Connected
                ' The rate timer starts only on the Connecting to Connected transition. Entering
                ' Disconnected stops it without resetting the count.
                If oldState = TCPlistener.state.Connecting Then
                    tPerf.Enabled = True
                End If
            Case TCPlistener.state.Disconnected
                tPerf.Enabled = False
                rxRest = ""
            Case Else

        End Select
    End Sub
    Private Sub Log(ByVal message As String, Optional ByVal severity As cLog.severity = cLog.severity.info)
        cLog.Log("<" & target.ToString & "> " & message, severity, "AF-CONNECTION")
    End Sub

End Class
