''' <summary>
''' Positions in Forsyth-Edwards notation (FEN): loading one onto the board, writing the current one
''' out, and saving it to a file in the engine's folder.
''' </summary>
Friend NotInheritable Class EPD
    ' A piece letter's place in PieceLetters is its code's place in PieceCodes.
    Private Const PieceLetters As String = "KQRBNPkqrbnp"
    Private Shared PieceCodes() As Byte = {BOARD.WKing, BOARD.WQueen, BOARD.WRook, BOARD.WBishop, BOARD.WKnight, BOARD.WPawn, BOARD.BKing, BOARD.BQueen, BOARD.BRook, BOARD.BBishop, BOARD.BKnight, BOARD.BPawn}
    ' The four castling rights, in FEN order, with the king's and the rook's start squares.
    Private Const CastleLetters As String = "KQkq"
    Private Shared CastleKing() As Byte = {BOARD.E1, BOARD.E1, BOARD.E8, BOARD.E8}
    Private Shared CastleRook() As Byte = {BOARD.H1, BOARD.A1, BOARD.H8, BOARD.A8}

    ' ## LOAD A FEN
    Friend Shared Sub SetPosition(ByVal Fen As String)
        ' Fields: placement, side to move, castling rights, en passant square. The move counters
        ' after them are not kept.
        Dim Fields() As String = Split(Trim(Fen), " ")
        Dim lSq As Integer = BOARD.A8, I As Integer, c As Char
        Array.Clear(BOARD.Squares, 0, BOARD.Squares.Length)
        Array.Clear(BOARD.Moved, 0, BOARD.Moved.Length)
        ' The placement runs from a8 along each rank; "/" drops to the next rank's a-file.
        For Each c In Fields(0)
            If c = "/"c Then
                lSq -= 16
            ElseIf Char.IsDigit(c) Then
                lSq += AscW(c) - AscW("0"c)
            Else
                BOARD.Squares(lSq) = PieceCodes(InStr(PieceLetters, c) - 1)
                If c = "K"c Then BOARD.WkingLoc = CByte(lSq)
                If c = "k"c Then BOARD.BkingLoc = CByte(lSq)
                lSq += 1
            End If
        Next
        GAME.WhiteToMove = (Fields(1) = "w")
        ' The generator castles only while Moved reads 0 on the king's and the rook's square, so a
        ' right the FEN lacks is taken away by counting a move from that rook's square.
        For I = 0 To 3
            If InStr(Fields(2), CastleLetters.Chars(I)) = 0 Then BOARD.Moved(CastleRook(I)) = 1
        Next
        BOARD.Ep = 0
        For I = 0 To 63
            If MOVE.SANBoard(CByte(I)) = Fields(3) Then BOARD.Ep = CByte(I)
        Next
    End Sub

    ' ## CURRENT POSITION AS FEN
    Friend Shared Function GetPosition() As String
        Dim Fen As String = Nothing, Rights As String = Nothing
        Dim lRank As Integer, lFile As Integer, lEmpty As Integer, lPc As Byte, I As Integer
        Dim lRook As Byte, lKing As Byte
        For lRank = 7 To 0 Step -1
            lEmpty = 0
            For lFile = 0 To 7
                lPc = BOARD.Squares(lRank * 8 + lFile)
                If lPc = BOARD.EmptySquare Then
                    lEmpty += 1
                Else
                    If lEmpty > 0 Then Fen &= lEmpty
                    lEmpty = 0
                    Fen &= PieceLetters.Chars(Array.IndexOf(PieceCodes, lPc))
                End If
            Next
            If lEmpty > 0 Then Fen &= lEmpty
            If lRank > 0 Then Fen &= "/"
        Next
        Fen &= If(GAME.WhiteToMove, " w ", " b ")
        ' A right stands while its king and rook are on their squares and neither has moved.
        For I = 0 To 3
            lRook = If(I < 2, BOARD.WRook, BOARD.BRook)
            lKing = If(I < 2, BOARD.WKing, BOARD.BKing)
            If BOARD.Squares(CastleRook(I)) = lRook AndAlso BOARD.Squares(CastleKing(I)) = lKing AndAlso BOARD.Moved(CastleRook(I)) = 0 AndAlso BOARD.Moved(CastleKing(I)) = 0 Then Rights &= CastleLetters.Chars(I)
        Next
        If Rights Is Nothing Then Rights = "-"
        Fen &= Rights & " " & If(BOARD.Ep = 0, "-", MOVE.SANBoard(BOARD.Ep)) & " 0 1"
        Return Fen
    End Function

    ' ## SAVE A FEN TO FILE
    Friend Shared Sub SaveToFile(ByVal Fen As String)
        IO.File.WriteAllText(IO.Path.Combine(STARTSUB.MyPath, "NorroNia.fen"), Fen & Environment.NewLine)
    End Sub
End Class
