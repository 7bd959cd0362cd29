''' <summary>
''' Rules that the commands rest on: the generator and the keys in-process, through the engine's
''' own shared classes, and the search through the running engine.
''' </summary>
Public Class RulesTests
    ''' <summary>
    ''' The castling moves are stored in shared fields before any test runs, so every test in the
    ''' class, in any order, sees them already set.
    ''' </summary>
    Shared Sub New()
        ' STARTSUB.Main fills the castling moves before the first command; so does this class.
        MOVE.Wc00_Move = New ChessMove With {.From = 4, .Target = 6, .Type = 5}
        MOVE.Wc000_Move = New ChessMove With {.From = 4, .Target = 2, .Type = 6}
        MOVE.Bc00_Move = New ChessMove With {.From = 60, .Target = 62, .Type = 7}
        MOVE.Bc000_Move = New ChessMove With {.From = 60, .Target = 58, .Type = 8}
    End Sub

    ''' <summary>
    ''' Counts the leaf positions reached by legal move sequences of the given length. Depth 0
    ''' returns 1, so depth 1 is simply the number of legal moves.
    ''' </summary>
    Private Shared Function Perft(ByVal Depth As Integer) As Long
        If Depth = 0 Then Return 1
        ' Each call gets its own move array, so deeper calls cannot overwrite the list that this
        ' level is still walking.
        Dim Moves(BOARD.MaxMoves) As ChessMove, NumMoves As Integer, Nodes As Long
        BOARD.GenerateMoves(Moves, NumMoves)
        For I As Integer = 0 To NumMoves - 1
            BOARD.MakeMove(Moves(I))
            ' Legality is only tested after the move has been made. Only legal moves add to the
            ' count.
            If ENGINE.CheckLegal() Then Nodes += Perft(Depth - 1)
            ' The move is unmade whether or not it was legal, so the board returns to the same
            ' position before the next move is tried.
            BOARD.UnmakeMove(Moves(I))
        Next
        Return Nodes
    End Function

    <Theory>
    <InlineData("rnbqkbnr/pppppppp/8/8/8/8/PPPPPPPP/RNBQKBNR w KQkq - 0 1", 4, 197281)>
    <InlineData("8/2p5/3p4/KP5r/1R3p1k/8/4P1P1/8 w - - 0 1", 4, 43238)>
    <InlineData("r3k2r/Pppp1ppp/1b3nbN/nP6/BBP1P3/q4N2/Pp1P2PP/R2Q1RK1 w kq - 0 1", 3, 9467)>
    <InlineData("r3k2r/p1ppqpb1/bn2pnp1/3PN3/1p2P3/2N2Q1p/PPPBBPPP/R3K2R w KQkq - 0 1", 3, 97862)>
    <InlineData("rnbq1k1r/pp1Pbppp/2p5/8/2B5/8/PPP1NnPP/RNBQK2R w KQ - 1 8", 3, 62379)>
    Public Sub PerftCountsMatchThePublishedOnes(ByVal Fen As String, ByVal Depth As Integer, ByVal Expected As Long)
        ' Each case loads a fresh position from FEN. The count is compared with the known node
        ' total for that position and depth.
        EPD.SetPosition(Fen)
        Assert.Equal(Expected, Perft(Depth))
    End Sub

    <Theory>
    <InlineData("r3k3/1P6/8/8/8/8/8/4K3 b q - 0 1", "e8c8")>
    <InlineData("r3k3/4P3/8/8/8/8/8/4K3 b q - 0 1", "e8c8")>
    <InlineData("4k3/8/8/8/8/8/4p3/R3K3 w Q - 0 1", "e1c1")>
    Public Sub CastlingIsNotGeneratedThroughAPawnAttack(ByVal Fen As String, ByVal Castle As String)
        EPD.SetPosition(Fen)
        Dim Moves(BOARD.MaxMoves) As ChessMove, NumMoves As Integer
        BOARD.GenerateMoves(Moves, NumMoves)
        ' Only the first NumMoves entries are checked, because the rest of the array may still
        ' hold moves from an earlier call.
        Assert.DoesNotContain(Castle, Moves.Take(NumMoves).Select(Function(m) MOVE.toSAN(m)))
    End Sub

    <Fact>
    Public Sub KingMayNotStepIntoAPawnAttack()
        ' The pawn on b2 attacks a3 and c3, which leaves the king six of its eight squares.
        EPD.SetPosition("8/8/8/8/1k6/8/1P6/4K3 b - - 0 1")
        ' Depth 1 with a lone king counts its legal king moves, 6 here.
        Assert.Equal(6L, Perft(1))
    End Sub

    <Fact>
    Public Sub UnmakeMoveRestoresTheEnPassantSquare()
        ' Among White's moves are a quiet one, a double push and the en-passant capture itself.
        EPD.SetPosition("4k3/8/8/3pP3/8/8/3P4/4K3 w - d6 0 1")
        ' The en-passant square is taken from the loaded position, and each make and unmake pair
        ' must give it back unchanged.
        Dim EpSquare As Byte = BOARD.Ep
        Dim Moves(BOARD.MaxMoves) As ChessMove, NumMoves As Integer
        BOARD.GenerateMoves(Moves, NumMoves)
        For I As Integer = 0 To NumMoves - 1
            BOARD.MakeMove(Moves(I))
            BOARD.UnmakeMove(Moves(I))
            Assert.Equal(EpSquare, BOARD.Ep)
        Next
        ' The list is generated again after all the pairs to show that the restored square still
        ' lets the capture on d6 be found.
        BOARD.GenerateMoves(Moves, NumMoves)
        Assert.Contains("e5d6", Moves.Take(NumMoves).Select(Function(m) MOVE.toSAN(m)))
    End Sub

    <Fact>
    Public Sub KeyDependsOnPositionAndSideOnly()
        EPD.SetPosition("rnbqkbnr/pppppppp/8/8/8/8/PPPPPPPP/RNBQKBNR w KQkq - 0 1")
        ' The two move orders transpose into the same position, so the key must match.
        For Each Played As String In {"g1f3", "g8f6", "b1c3"}
            BOARD.PlayMove(MOVE.ToCAN(Played))
        Next
        Dim First As Long = HTABLE.ZobristKey()
        EPD.SetPosition("rnbqkbnr/pppppppp/8/8/8/8/PPPPPPPP/RNBQKBNR w KQkq - 0 1")
        For Each Played As String In {"b1c3", "g8f6", "g1f3"}
            BOARD.PlayMove(MOVE.ToCAN(Played))
        Next
        Assert.Equal(First, HTABLE.ZobristKey())
        ' Flipping only the side to move must change the key.
        GAME.WhiteToMove = Not GAME.WhiteToMove
        Assert.NotEqual(First, HTABLE.ZobristKey())
    End Sub

    <Theory>
    <InlineData("4k3/8/8/3p4/4P3/8/8/4K3 w - - 0 1", "e4d5", "5| -- -- -- wP -- -- -- -- |", "4| -- -- -- -- -- -- -- -- |")>
    <InlineData("r3k2r/8/8/8/8/8/8/R3K2R w KQkq - 0 1", "e1g1", "1| wR -- -- -- -- wR wK -- |", "8| bR -- -- -- bK -- -- bR |")>
    <InlineData("4k3/8/8/3pP3/8/8/8/4K3 w - d6 0 1", "e5d6", "6| -- -- -- wP -- -- -- -- |", "5| -- -- -- -- -- -- -- -- |")>
    <InlineData("4k3/1P6/8/8/8/8/8/4K3 w - - 0 1", "b7b8n", "8| -- wN -- -- bK -- -- -- |", "7| -- -- -- -- -- -- -- -- |")>
    Public Sub UserMoveBecomesTheGeneratedMove(ByVal Fen As String, ByVal Played As String, ByVal Rank As String, ByVal OtherRank As String)
        Using E As New EngineProcess()
            ' The commands are sent in order. With force, the engine plays neither side, so the
            ' next reply is the board after the user's move alone.
            E.Send("setboard " & Fen, "force", "usermove " & Played)
            Dim Out = E.Board()
            ' One rank shows where the moved pieces landed, and the other shows that the square
            ' they left, or the captured pawn's square, is now empty.
            Assert.Contains(Rank, Out)
            Assert.Contains(OtherRank, Out)
            ' After White's move the last line of the board dump must say that Black is to move.
            Assert.Equal("black move", Out.Last())
        End Using
    End Sub

    <Fact>
    Public Sub MissingCastlingRightIsNotCastled()
        Using E As New EngineProcess()
            ' The rights K and q allow only White's short castle and Black's long one, and each
            ' side is checked for both its castle and the one it lacks.
            E.Send("setboard r3k2r/8/8/8/8/8/8/R3K2R w Kq - 0 1", "genm")
            Dim Moves = E.ReadUntil("end of moves")
            Assert.Contains("e1g1", Moves)
            Assert.DoesNotContain("e1c1", Moves)
            Assert.Contains("e8c8", Moves)
            Assert.DoesNotContain("e8g8", Moves)
        End Using
    End Sub

    <Theory>
    <InlineData("4k3/8/8/3q4/8/8/3R4/4K3 w - - 0 1", "^move d2d5$")>
    <InlineData("6k1/5ppp/8/8/8/8/8/R5K1 w - - 0 1", "^move a1a8$")>
    <InlineData("7k/8/8/2PpP3/8/8/8/K7 w - d6 0 1", "^move [ce]5d6$")>
    Public Sub SearchFindsTheWinningMove(ByVal Fen As String, ByVal Expected As String)
        ' A hanging queen, a mate in one, and an en-passant capture that wins.
        Using E As New EngineProcess()
            ' st 1 limits the search time before the position is set and go starts the search.
            E.Send("st 1", "setboard " & Fen, "go")
            ' The last line read must be exactly the expected move. In the third case either c5 or
            ' e5 may make the en-passant capture.
            Assert.Matches(Expected, E.ReadUntil("move ", 5).Last())
        End Using
    End Sub
End Class
