''' <summary>
''' The program's start: creates the console window, starts its server on port.console and runs
''' the window until it closes.
''' </summary>
Public Module main
    Friend form As console

    Public Sub Main()
        form = New console()
        form.server.start()
        Windows.Forms.Application.Run(form)
        form.server.stop()
    End Sub

    ''' <summary>
    ''' Stops the server and ends the program; cserver calls it when the server cannot start.
    ''' </summary>
    Public Sub unload()
        If form IsNot Nothing Then form.server.stop()
        Windows.Forms.Application.Exit()
    End Sub
End Module
