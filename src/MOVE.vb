''' <summary>
''' Move text and the fixed moves. Moves are written in coordinate notation, the from-square then
''' the target square, as xboard reads and sends them: e2e4, e1g1 for a castle and e7e8q for a
''' promotion.
''' </summary>
Friend NotInheritable Class MOVE
    ''' <summary>
    ''' The all-zero move, used as "no move" for killers and hash moves.
    ''' </summary>
    Friend Shared Empty As ChessMove
    ''' <summary>
    ''' The four castling moves, as the king's move. STARTSUB.Main fills them, types 5 to 8.
    ''' </summary>
    Friend Shared Wc00_Move As ChessMove, Wc000_Move As ChessMove, Bc00_Move As ChessMove, Bc000_Move As ChessMove

    ' ## SQUARE NAME
    Friend Shared Function SANBoard(ByVal Square As Byte) As String
        ' Square 0 is a1 and 63 is h8.
        Return Chr(96 + BOARD.PieceFile(Square)) & BOARD.PieceRank(Square)
    End Function

    ' ## MOVE TO TEXT
    Friend Shared Function toSAN(ByVal tMove As ChessMove) As String
        Dim lStr As String = SANBoard(tMove.From) & SANBoard(tMove.Target)
        ' Each promotion type names its piece, whether it captures or not and for both colors.
        Select Case tMove.Type
            Case 3, 4, 9, 10
                lStr &= "q"
            Case 21, 22, 27, 28
                lStr &= "r"
            Case 23, 24, 29, 30
                lStr &= "b"
            Case 25, 26, 31, 32
                lStr &= "n"
        End Select
        Return lStr
    End Function

    ' ## TEXT TO MOVE
    Friend Shared Function ToCAN(ByVal sMove As String) As ChessMove
        ' The move is taken from the position's own generated moves, so its Capture and Type are
        ' right for PlayMove. Text that names no generated move gives Empty.
        Dim Moves(BOARD.MaxMoves) As ChessMove, NumMoves As Integer, I As Integer
        Call BOARD.GenerateMoves(Moves, NumMoves)
        For I = 0 To NumMoves - 1
            If toSAN(Moves(I)) = sMove Then Return Moves(I)
        Next
        Return Empty
    End Function
End Class
