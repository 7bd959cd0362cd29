<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the built engine under Mono and talks to it as xboard does: lines to its standard input,
''' lines back from its standard output.
''' </summary>
Friend NotInheritable Class EngineProcess
    Implements IDisposable

    Private ReadOnly Proc As Process
    Private ReadOnly Lines As New System.Collections.Concurrent.BlockingCollection(Of String)

    Friend Sub New()
        Dim Info As New ProcessStartInfo("mono", """" & GetType(BOARD).Assembly.Location & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Proc = Process.Start(Info)
        AddHandler Proc.OutputDataReceived,
            Sub(sender, e)
                If e.Data Is Nothing Then Lines.CompleteAdding() Else Lines.Add(e.Data)
            End Sub
        Proc.BeginOutputReadLine()
    End Sub

    Friend Sub Send(ParamArray Commands() As String)
        For Each Command As String In Commands
            Proc.StandardInput.WriteLine(Command)
        Next
        Proc.StandardInput.Flush()
    End Sub

    ''' <summary>
    ''' The lines printed up to and including the first one that Last accepts; fails when none
    ''' comes within the given seconds.
    ''' </summary>
    Friend Function ReadUntil(ByVal Last As Func(Of String, Boolean), Optional ByVal Seconds As Double = 10) As List(Of String)
        Dim Read As New List(Of String), Line As String = Nothing
        Dim Deadline As Date = Date.Now.AddSeconds(Seconds)
        Do
            Dim Left As Integer = CInt(Math.Max(0, (Deadline - Date.Now).TotalMilliseconds))
            If Not Lines.TryTake(Line, Left) Then
                Assert.Fail("no awaited line within " & Seconds & " s; read:" & vbLf & String.Join(vbLf, Read))
            End If
            Read.Add(Line)
        Loop Until Last(Line)
        Return Read
    End Function

    Friend Function ReadUntil(ByVal Prefix As String, Optional ByVal Seconds As Double = 10) As List(Of String)
        Return ReadUntil(Function(l) l.StartsWith(Prefix), Seconds)
    End Function

    ''' <summary>
    ''' The next line, or Nothing when none comes within the given seconds.
    ''' </summary>
    Friend Function NextLine(ByVal Seconds As Double) As String
        Dim Line As String = Nothing
        Lines.TryTake(Line, CInt(Seconds * 1000))
        Return Line
    End Function

    ''' <summary>
    ''' Sends "print" and answers the eight ranks, rank 8 first, and the side-to-move line, with
    ''' every line printed before the board ahead of them.
    ''' </summary>
    Friend Function Board() As List(Of String)
        Send("print")
        Return ReadUntil(Function(l) l = "white move" OrElse l = "black move")
    End Function

    Friend Sub CloseInput()
        Proc.StandardInput.Close()
    End Sub

    Friend Function Exited(ByVal Seconds As Double) As Boolean
        Return Proc.WaitForExit(CInt(Seconds * 1000))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Proc.HasExited Then Proc.Kill()
        Proc.Dispose()
    End Sub
End Class
