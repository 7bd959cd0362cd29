''' <summary>
''' The static evaluation. Init runs once before a search, Position at every node that needs a
''' score. Scores are in centipawns from the side to move's point of view, as negamax reads them.
''' </summary>
Friend NotInheritable Class EVAL
    ''' <summary>
    ''' The game phase, set by Init from the material on the board. The king hides in the opening
    ''' and walks to the center in the ending.
    ''' </summary>
    Private Shared Phase As Stadia
    ' Below this much material other than pawns and kings, for both sides together, the game is in
    ' its ending.
    Private Const EndingMaterial As Integer = 2600

    ' ## SET UP BEFORE A SEARCH
    Friend Shared Sub Init()
        Dim lSq As Integer, lPc As Byte, Material As Integer
        ' Both colors of a piece share the value of its Piece member.
        BOARD.PieceValues(BOARD.WPawn) = Piece.Pawn : BOARD.PieceValues(BOARD.BPawn) = Piece.Pawn
        BOARD.PieceValues(BOARD.WKnight) = Piece.Knight : BOARD.PieceValues(BOARD.BKnight) = Piece.Knight
        BOARD.PieceValues(BOARD.WBishop) = Piece.Bishop : BOARD.PieceValues(BOARD.BBishop) = Piece.Bishop
        BOARD.PieceValues(BOARD.WRook) = Piece.Rook : BOARD.PieceValues(BOARD.BRook) = Piece.Rook
        BOARD.PieceValues(BOARD.WQueen) = Piece.Queen : BOARD.PieceValues(BOARD.BQueen) = Piece.Queen
        BOARD.PieceValues(BOARD.WKing) = Piece.King : BOARD.PieceValues(BOARD.BKing) = Piece.King

        BOARD.NumberPieces = 0
        For lSq = 0 To 63
            lPc = BOARD.Squares(lSq)
            If lPc <> BOARD.EmptySquare Then
                BOARD.NumberPieces += 1
                If BOARD.PieceValues(lPc) <> Piece.Pawn AndAlso BOARD.PieceValues(lPc) <> Piece.King Then Material += BOARD.PieceValues(lPc)
            End If
        Next
        Phase = If(Material < EndingMaterial, Stadia.Ending, Stadia.Opening)
    End Sub

    ' ## SCORE THE POSITION
    Friend Shared Function Position() As Integer
        ' Material plus a few positional terms, counted for White and then turned to the side to
        ' move. Center runs from 0 on a corner to 12 on the four middle squares.
        Dim lSq As Integer, lPc As Byte, Score As Integer, Center As Integer, Advance As Integer
        Dim White As Boolean, Value As Integer
        For lSq = 0 To 63
            lPc = BOARD.Squares(lSq)
            If lPc = BOARD.EmptySquare Then Continue For
            Center = 14 - Math.Abs(2 * BOARD.PieceFile(lSq) - 9) - Math.Abs(2 * BOARD.PieceRank(lSq) - 9)
            ' White's codes, 129 to 134, lie above every black one. Advance counts the ranks a
            ' piece stands from its own back rank, 0 to 7.
            White = lPc >= BOARD.WKing
            Advance = If(White, BOARD.PieceRank(lSq) - 1, 8 - BOARD.PieceRank(lSq))
            Value = BOARD.PieceValues(lPc)
            Select Case lPc
                Case BOARD.WPawn, BOARD.BPawn
                    ' A pawn gains as it nears promotion, and more in the ending.
                    Value += Advance * If(Phase = Stadia.Ending, 10, 4) + Center
                Case BOARD.WKnight, BOARD.BKnight, BOARD.WBishop, BOARD.BBishop
                    Value += Center * 3
                Case BOARD.WQueen, BOARD.BQueen
                    Value += Center
                Case BOARD.WKing, BOARD.BKing
                    ' The king belongs behind its pawns in the opening and in the center in the
                    ' ending.
                    If Phase = Stadia.Ending Then Value += Center * 4 Else Value -= Center * 3 + Advance * 10
            End Select
            If White Then Score += Value Else Score -= Value
        Next
        If GAME.WhiteToMove Then Return Score
        Return -Score
    End Function
End Class
