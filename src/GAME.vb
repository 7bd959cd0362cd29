''' <summary>
''' The state of the game around the board: whose turn it is, force mode, the record of the moves
''' played and the log. Every member is Shared, like BOARD, so there is one game per process.
''' </summary>
Friend NotInheritable Class GAME
    Private Const StartPosition As String = "rnbqkbnr/pppppppp/8/8/8/8/PPPPPPPP/RNBQKBNR w KQkq - 0 1"
    ''' <summary>
    ''' True when White is to move. PlayMove, MakeMove and UnmakeMove flip it on every call.
    ''' </summary>
    Friend Shared WhiteToMove As Boolean
    ''' <summary>
    ''' Set by "force": moves are only recorded and Think does nothing until "go".
    ''' </summary>
    Friend Shared ForceMode As Boolean
    ''' <summary>
    ''' While True, SaveToLog appends its lines to NorroNia.log in the engine's folder.
    ''' </summary>
    Friend Shared LogOn As Boolean
    ''' <summary>
    ''' How often the position after the last user move has occurred in this game.
    ''' </summary>
    Friend Shared RepValue As Integer
    ' Every move played in this game, by either side, in order.
    Private Shared GameMoves As New List(Of ChessMove)

    ' ## RECORD A PLAYED MOVE
    Friend Shared Sub MoveAdd(ByVal tMove As ChessMove)
        GameMoves.Add(tMove)
    End Sub

    ' ## WRITE A LINE TO THE LOG
    Friend Shared Sub SaveToLog(ByVal Text As String)
        If LogOn Then IO.File.AppendAllText(IO.Path.Combine(STARTSUB.MyPath, "NorroNia.log"), Text & Environment.NewLine)
    End Sub

    ' ## START A NEW GAME
    Friend Shared Sub NewGame()
        ' The start position comes in through the same FEN loader as "setboard".
        EPD.SetPosition(StartPosition)
        GameMoves.Clear()
        STARTSUB.BoardHistory.Clear()
        RepValue = 0
        ForceMode = False
    End Sub
End Class
