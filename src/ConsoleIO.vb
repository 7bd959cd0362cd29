''' <summary>
''' The engine's standard input and output. xboard talks to the engine through pipes, so every line
''' is flushed as it is written. Input is read on a background thread and queued for the command
''' loop, so a line can arrive while Think runs on the main thread; each line that arrives sets
''' ENGINE.TimeExit, which ends a search under way, and is then handled by the loop as usual.
''' </summary>
Friend NotInheritable Class ConsoleIO
    ' Lines read from standard input and not yet taken by ReadCommand.
    Private Shared Lines As New System.Collections.Concurrent.BlockingCollection(Of String)

    ''' <summary>
    ''' Starts the reader thread on the first use of the class. It is a background thread, so it
    ''' does not keep the process alive once Main returns.
    ''' </summary>
    Shared Sub New()
        Dim Reader As New System.Threading.Thread(AddressOf ReadInput)
        Reader.IsBackground = True
        Reader.Start()
    End Sub

    ' ## SEND ONE LINE TO THE GUI
    Friend Shared Sub SendCommand(ByVal Cmd As String)
        Console.Out.WriteLine(Cmd)
        Console.Out.Flush()
    End Sub

    ' ## NEXT INPUT LINE
    Friend Shared Function ReadCommand() As String
        ' Waits for the next line. Once standard input has ended and every line is taken, each
        ' call answers "quit" at once, so the command loop ends.
        Dim s As String = Nothing
        If Lines.TryTake(s, System.Threading.Timeout.Infinite) Then Return s
        Return "quit"
    End Function

    Private Shared Sub ReadInput()
        Dim s As String = Console.In.ReadLine()
        Do Until s Is Nothing
            ' Any new input stops thinking, as the "?" and "analyze" commands expect.
            ENGINE.TimeExit = True
            Lines.Add(s)
            s = Console.In.ReadLine()
        Loop
        ENGINE.TimeExit = True
        Lines.CompleteAdding()
    End Sub
End Class
