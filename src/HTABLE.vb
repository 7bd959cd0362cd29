''' <summary>
''' Zobrist keys and the transposition table. A key is the Xor of one random number for each piece
''' on its square, and one more when Black is to move, so the same position gets the same key
''' however it was reached. The table keeps one HashItem per slot, chosen by the key's low bits.
''' </summary>
Friend NotInheritable Class HTABLE
    ' 2 ^ 20 slots; the key And HashMask picks the slot.
    Private Const HashMask As Long = &HFFFFF
    Private Shared Table(CInt(HashMask)) As HashItem
    ' One random number for every square and piece code, and one for Black to move.
    Private Shared PieceKeys(63, BOARD.WPawn) As Long
    Private Shared BlackKey As Long

    ''' <summary>
    ''' Fills the random numbers once, from a fixed seed, so a position keeps its key from one run
    ''' to the next.
    ''' </summary>
    Shared Sub New()
        Dim Rnd As New Random(1234567), lBytes(7) As Byte
        For lSq As Integer = 0 To 63
            For lPc As Integer = 0 To BOARD.WPawn
                Rnd.NextBytes(lBytes)
                PieceKeys(lSq, lPc) = BitConverter.ToInt64(lBytes, 0)
            Next
        Next
        Rnd.NextBytes(lBytes)
        BlackKey = BitConverter.ToInt64(lBytes, 0)
    End Sub

    ' ## KEY OF THE CURRENT POSITION
    Friend Shared Function ZobristKey() As Long
        Dim Key As Long, lSq As Integer, lPc As Byte
        For lSq = 0 To 63
            lPc = BOARD.Squares(lSq)
            If lPc <> BOARD.EmptySquare Then Key = Key Xor PieceKeys(lSq, lPc)
        Next
        If Not GAME.WhiteToMove Then Key = Key Xor BlackKey
        Return Key
    End Function

    ' ## STORE A SEARCH RESULT
    Friend Shared Sub StoreHash(ByVal Depth As Integer, ByVal Key As Long, ByVal Score As Integer, ByVal Flag As Byte, ByVal tMove As ChessMove)
        ' The newest result always takes the slot.
        Dim lIdx As Integer = CInt(Key And HashMask)
        Table(lIdx).Hash = Key
        Table(lIdx).Depth = Depth
        Table(lIdx).Score = Score
        Table(lIdx).Score_Type = Flag
        Table(lIdx).Move = tMove
    End Sub

    ' ## PROBE THE CURRENT POSITION
    Friend Shared Function CheckHash(ByVal Alpha As Integer, ByVal Beta As Integer, ByVal Depth As Integer, ByRef HFlag As Byte, ByRef Bmove As ChessMove) As Integer
        ' HFlag answers what the entry settles for this window: an exact score, a lower bound at or
        ' above Beta, an upper bound at or below Alpha, or HASH_NULL when a null move searched as
        ' deep as Search would search it could not reach Beta. Bmove is the stored move whenever
        ' the key matches.
        Dim Key As Long = ZobristKey()
        Dim Entry As HashItem = Table(CInt(Key And HashMask))
        HFlag = HashFlag.NO_INFO
        Bmove = MOVE.Empty
        If Entry.Hash <> Key Then Return 0

        Bmove = Entry.Move
        If Entry.Depth >= Depth Then
            Select Case Entry.Score_Type
                Case HashFlag.HASH_EXACT
                    HFlag = HashFlag.HASH_EXACT
                    Return Entry.Score
                Case HashFlag.HASH_LOWER
                    If Entry.Score >= Beta Then HFlag = HashFlag.HASH_LOWER : Return Entry.Score
                Case HashFlag.HASH_UPPER
                    If Entry.Score <= Alpha Then HFlag = HashFlag.HASH_UPPER : Return Entry.Score
            End Select
        End If
        If Entry.Score_Type = HashFlag.HASH_UPPER AndAlso Entry.Depth >= Depth - 1 - ENGINE.Null_Red AndAlso Entry.Score < Beta Then HFlag = HashFlag.HASH_NULL
        Return 0
    End Function
End Class
