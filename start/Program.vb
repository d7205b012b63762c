''' <summary>
''' Starts the funnel with console logging and runs it until Enter or the end of the input.
''' </summary>
Module Program
    Sub Main()
        Dim log As New cLog
        log.addTarget("console", "#CONSOLE#")

        Dim funnel As New AirFunnel
        Console.ReadLine()

        funnel.cancel()
        log.cancel()
    End Sub
End Module
