''' <summary>
''' Keeps the entire chess position in shared fields and edits it in place: a 64-entry array of
''' piece codes, both king squares, the en-passant square, a per-square count of departures, and two
''' castling flags. GenerateMoves and GenerateCaptures read that state together with
''' GAME.WhiteToMove and fill a caller's ChessMove array from the ray and jump lists in TABLE,
''' asking CheckCastle before they add a castling move. MakeMove applies a move and records the
''' en-passant square in it, UnmakeMove reverses the move from that record, and PlayMove applies a
''' move without the record. All three flip GAME.WhiteToMove, so made moves must be unmade newest
''' first. Print and ListMoves write the board and a move list through ConsoleIO.
''' </summary>
Friend NotInheritable Class BOARD
    ' ## CONSTANTS
    ' Piece Codes
    Friend Const EmptySquare As Byte = 0
    ''' <summary>
    ''' The six kind numbers stay private; other code refers to pieces through the combined
    ''' colour-and-kind codes declared below.
    ''' </summary>
    Private Const King As Byte = 1
    Private Const Queen As Byte = 2
    Private Const Rook As Byte = 3
    Private Const Bishop As Byte = 4
    Private Const Knight As Byte = 5
    Private Const Pawn As Byte = 6
    ''' <summary>
    ''' Colour is a single flag bit added to the kind: 64 for Black and 128 for White. WRook is 128
    ''' + 3 = 131 and BRook is 64 + 3 = 67, so the two share the kind bits and differ only in the
    ''' flag.
    ''' </summary>
    Private Const CBlack As Byte = 64
    Private Const CWhite As Byte = 128
    ''' <summary>
    ''' CColor is 64 + 128 = 192, the mask the generators apply. EmptySquare has neither bit set,
    ''' so its color is 0.
    ''' </summary>
    Friend Const CColor As Byte = CBlack + CWhite
    ''' <summary>
    ''' Masking a code with 7 keeps the three kind bits and drops the colour: 131 And 7 and 67 And 7
    ''' both give 3, the rook kind.
    ''' </summary>
    Friend Const CPiece As Byte = 7
    ''' <summary>
    ''' White codes run from 129 to 134 and Black codes from 65 to 70. None is 0, so EmptySquare is
    ''' never mistaken for a piece. Each code carries exactly one colour flag, which is what the
    ''' colour tests against CBlack and CWhite rely on.
    ''' </summary>
    Friend Const WKing As Byte = CWhite + King
    Friend Const BKing As Byte = CBlack + King
    Friend Const WQueen As Byte = CWhite + Queen
    Friend Const BQueen As Byte = CBlack + Queen
    Friend Const WRook As Byte = CWhite + Rook
    Friend Const BRook As Byte = CBlack + Rook
    Friend Const WBishop As Byte = CWhite + Bishop
    Friend Const BBishop As Byte = CBlack + Bishop
    Friend Const WKnight As Byte = CWhite + Knight
    Friend Const BKnight As Byte = CBlack + Knight
    Friend Const WPawn As Byte = CWhite + Pawn
    Friend Const BPawn As Byte = CBlack + Pawn
    ' Squares
    Friend Const A1 As Byte = 0
    ''' <summary>
    ''' Squares are numbered from A1 = 0 along the first rank to H1 = 7 and then upward eight per
    ''' rank, so a square is (rank - 1) * 8 + (file - 1). E4 is 3 * 8 + 4 = 28. One rank up adds 8
    ''' and one file right adds 1, which is where the pawn offsets 8, 16, 7 and 9 come from.
    ''' </summary>
    Friend Const B1 As Byte = 1
    Friend Const C1 As Byte = 2
    Friend Const D1 As Byte = 3
    Friend Const E1 As Byte = 4
    Friend Const F1 As Byte = 5
    Friend Const G1 As Byte = 6
    Friend Const H1 As Byte = 7
    ''' <summary>
    ''' Rank 8 starts at 7 * 8 = 56, so each square on it is its rank-1 partner plus 56: E8 is 4 +
    ''' 56 = 60 and H8 is 63, the last index of Squares.
    ''' </summary>
    Friend Const A8 As Byte = 56
    Friend Const B8 As Byte = 57
    Friend Const C8 As Byte = 58
    Friend Const D8 As Byte = 59
    Friend Const E8 As Byte = 60
    Friend Const F8 As Byte = 61
    Friend Const G8 As Byte = 62
    Friend Const H8 As Byte = 63

    ' ## BOARD DEFS
    Friend Const MaxMoves As Integer = 79 'Max amount of moves in 1 position
    ''' <summary>
    ''' The highest square index. VB array bounds are inclusive, so Squares(MaxBoard) and
    ''' Moved(MaxBoard) each have 64 entries, 0 to 63.
    ''' </summary>
    Private Const MaxBoard As Byte = 63
    ''' <summary>
    ''' Set True by the castling branches of MakeMove and PlayMove and back to False by the castling
    ''' branches of UnmakeMove. The generators here test Moved, not these flags, when deciding
    ''' whether castling is offered.
    ''' </summary>
    Friend Shared WCastle As Boolean, BCastle As Boolean
    Friend Shared NumberPieces As Integer
    ''' <summary>
    ''' The square a pawn could land on by capturing en passant, or 0 when there is none. MakeMove
    ''' and PlayMove clear it before every move and set it again only for a double push, so it lasts
    ''' for one reply. Using 0 for none works because no pawn diagonal compared with Ep can reach
    ''' square 0: the lowest such target is 8, a black pawn on B3 (17) going down 9.
    ''' </summary>
    Friend Shared Ep As Byte
    ''' <summary>
    ''' Hold the square each king stands on. Every branch that moves a king updates them: types 1
    ''' and 2 when the from-square holds a king, and the castling types, which set fixed squares
    ''' such as G1 or C8.
    ''' </summary>
    Friend Shared WkingLoc As Byte, BkingLoc As Byte
    ''' <summary>
    ''' One piece code per square, indexed by the square numbers above; EmptySquare (0) marks an
    ''' empty square. The generators, the make and unmake routines and CheckCastle all read and
    ''' write this one shared array.
    ''' </summary>
    Friend Shared Squares(MaxBoard) As Byte
    ''' <summary>
    ''' This is indexed directly by piece code. WPawn (128 + 6) is the largest code, so every piece
    ''' code is a valid index.
    ''' </summary>
    Friend Shared PieceValues(WPawn) As Integer
    ''' <summary>
    ''' The array has 500 entries, indices 0 to 499.
    ''' </summary>
    Friend Shared FiftyMove(499) As Integer
    ''' <summary>
    ''' Counts departures from each square, not from each piece. Types 1, 2 and the castling types
    ''' add one for their from-square and UnmakeMove takes it off again; double pushes, promotions
    ''' and en passant leave it alone. The generators offer castling only while Moved of the king's
    ''' home square and of the rook's corner are still 0.
    ''' </summary>
    Friend Shared Moved(MaxBoard) As Integer
    ''' <summary>
    ''' Rank 1 to 8 for each square, the same as index \ 8 + 1: square 28 (E4) gives 4. The pawn
    ''' generators use it to pick the start-rank, promotion-rank and middle-rank branches.
    ''' </summary>
    Friend Shared PieceRank() As Byte = { _
    1, 1, 1, 1, 1, 1, 1, 1, _
    2, 2, 2, 2, 2, 2, 2, 2, _
    3, 3, 3, 3, 3, 3, 3, 3, _
    4, 4, 4, 4, 4, 4, 4, 4, _
    5, 5, 5, 5, 5, 5, 5, 5, _
    6, 6, 6, 6, 6, 6, 6, 6, _
    7, 7, 7, 7, 7, 7, 7, 7, _
    8, 8, 8, 8, 8, 8, 8, 8}
    ''' <summary>
    ''' File 1 to 8 for each square, the same as index Mod 8 + 1: square 28 gives 5, the e-file.
    ''' Pawn generation checks it for 1 and 8 so that a diagonal step never wraps onto the opposite
    ''' edge.
    ''' </summary>
    Friend Shared PieceFile() As Byte = { _
    1, 2, 3, 4, 5, 6, 7, 8, _
    1, 2, 3, 4, 5, 6, 7, 8, _
    1, 2, 3, 4, 5, 6, 7, 8, _
    1, 2, 3, 4, 5, 6, 7, 8, _
    1, 2, 3, 4, 5, 6, 7, 8, _
    1, 2, 3, 4, 5, 6, 7, 8, _
    1, 2, 3, 4, 5, 6, 7, 8, _
    1, 2, 3, 4, 5, 6, 7, 8}
    ''' <summary>
    ''' Scratch values for the pawn cases, shared by both generators and every call. Each pawn case
    ''' writes both before reading them, so no earlier value leaks into a later pawn.
    ''' </summary>
    Private Shared RankPawn As Byte, FilePawn As Byte

    ' ## GENERATE MOVES
    'Generates All Moves for the position
    Friend Shared Sub GenerateMoves(ByRef Moves() As ChessMove, ByRef NumMoves As Integer)
        ' Scans all 64 squares and, for each piece of the side to move, appends moves to Moves
        ' from index 0, returning the count in NumMoves. Resetting the count here is what empties
        ' the list; old entries stay in the array past NumMoves. Types written: 1 quiet, 2
        ' capture, 13 and 14 double push, 11 and 12 en passant, 3, 21, 23, 25 quiet promotion and
        ' 9, 27, 29, 31 capturing promotion for White, with Black's promotion codes one higher,
        ' plus the castling moves from MOVE.
        NumMoves = 0
        ' lMove is one working record reused for all moves: From is set once when a piece is
        ' found, and Target, Type and Capture are set before each append. OldEp is not touched
        ' here; MakeMove fills it when the move is made.
        Dim lSq As Byte, lIdx As Integer, lTo As Byte, lColor As Byte, lMove As ChessMove
        ' The side to move picks one of two mirror-image halves. Black's half swaps CBlack and
        ' CWhite in every colour test and reverses the pawn offsets, moving down with -8 and -16
        ' and capturing with -7 and -9.
        If GAME.WhiteToMove Then
            For lSq = 0 To MaxBoard
                ' Only white piece codes have cases in this half, so empty squares and black
                ' pieces fall through the Select without adding anything.
                Select Case Squares(lSq)
                    Case WKing
                        'KING
                        lMove.From = lSq
                        ' Walks the king table, then looks at castling. Castling needs Moved(E1)
                        ' and the corner's Moved to be 0, a white rook still on the corner, the
                        ' squares between empty, and CheckCastle to pass. Squares(H1) = WRook is
                        ' tested as well because a rook captured on its corner never leaves it, so
                        ' Moved there stays 0. CheckCastle comes last in each AndAlso chain, so
                        ' its scans run only when the cheaper tests have passed.
                        For lIdx = 0 To 7
                            lTo = TABLE.King(lSq, lIdx)
                            ' EndTable ends a square's entries in TABLE.King, so the loop stops
                            ' there instead of always reading eight targets. Masking with CColor
                            ' keeps only the two color bits. BRook is 67, and 67 And 192 gives 64,
                            ' which is CBlack; an empty square gives 0, which equals EmptySquare.
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            ' The masked colour decides: 0 gives a quiet move, CBlack a capture,
                            ' and CWhite, a white piece on the target, matches neither test and
                            ' adds nothing. The king loop has no Exit For on a piece, because each
                            ' neighbour stands alone.
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                ' Type 1 is a plain relocation; MakeMove copies the from-square's
                                ' code to the target and empties the from-square. Capture is reset
                                ' to EmptySquare so a value left in lMove by an earlier capture
                                ' does not travel with this move.
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                ' Capture keeps the full code of the piece taken, for example 67
                                ' for a black rook; UnmakeMove writes exactly this value back onto
                                ' the target.
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            End If
                        Next
                        'CASTLING
                        If Moved(E1) = 0 Then
                            ' White KingSide Castle
                            If Moved(H1) = 0 AndAlso Squares(H1) = WRook AndAlso Squares(F1) = EmptySquare AndAlso Squares(G1) = EmptySquare AndAlso CheckCastle(MOVE.Wc00_Move) Then Moves(NumMoves) = MOVE.Wc00_Move : NumMoves += 1
                            ' White QueenSide Castle
                            If Moved(A1) = 0 AndAlso Squares(A1) = WRook AndAlso Squares(D1) = EmptySquare AndAlso Squares(C1) = EmptySquare AndAlso Squares(B1) = EmptySquare AndAlso CheckCastle(MOVE.Wc000_Move) Then Moves(NumMoves) = MOVE.Wc000_Move : NumMoves += 1
                        End If

                    ' The queen runs the four rook rays and then the four bishop rays, the same
                    ' eight loops that the rook and bishop cases each run half of.
                    Case WQueen
                        'QUEEN
                        lMove.From = lSq
                        ' TABLE.Rook holds four rays of seven entries for each square, at indices
                        ' 0-6, 7-13, 14-20 and 21-27, one per direction. A ray shorter than seven
                        ' squares is ended early by EndTable, so From A1 the westward ray ends at
                        ' its first entry.
                        For lIdx = 0 To 6
                            'RounkNorth
                            lTo = TABLE.Rook(lSq, lIdx)
                            ' The table entry is tested for EndTable before Squares is read, so
                            ' the marker itself is never used as a square index.
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            ' Inside a ray an empty square adds a move and the scan goes on; the
                            ' first piece ends the ray, with a capture when that piece is black.
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                ' Exit For after the capture stops the ray at the first enemy
                                ' piece, so squares behind it are never offered.
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        ' Each loop starts at the first index of its own seven-entry block, so
                        ' stopping one ray has no effect on the next.
                        For lIdx = 7 To 13
                            'RounkEast
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        ' Example, a queen on D4 (27) with a white pawn on D5 (35): the ray that
                        ' reaches 35 stops there with no move, because 134 And 192 is 128, while
                        ' the ray through an empty D3 (19) adds a type 1 move and carries on.
                        For lIdx = 14 To 20
                            'RounkSouth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkWest
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        ' TABLE.Bishop is read with the same four index blocks and the same stop
                        ' rules as TABLE.Rook.
                        For lIdx = 0 To 6
                            'RountNorthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        ' A black piece ends a diagonal after its capture is added: a black
                        ' bishop, code 68, masks to 64, which is CBlack.
                        For lIdx = 7 To 13
                            'RountNorthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RountSouthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RountSouthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next

                    ' The rook case is the first half of the queen case: the four TABLE.Rook rays
                    ' with the same stop rules.
                    Case WRook
                        'ROOK
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RounkEast
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkWest
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next

                    ' The bishop case is the second half of the queen case: the four TABLE.Bishop
                    ' rays with the same stop rules.
                    Case WBishop
                        'BISHOP
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RounkNorthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkSouthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next

                    Case WKnight
                        'KNIGHT
                        lMove.From = lSq
                        ' Unlike the sliders, the knight loop does not stop at an occupied square.
                        ' Each of up to eight targets stands on its own, and only EndTable ends the
                        ' list early.
                        For lIdx = 0 To 7
                            lTo = TABLE.Knight(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CBlack Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            End If
                        Next

                    ' Pawn moves come from fixed offsets rather than a table: +8 one rank up, +16
                    ' two ranks, +7 and +9 the two diagonals. The file is tested first because on
                    ' file 1 the +7 diagonal and on file 8 the +9 diagonal would wrap onto the
                    ' other edge of the board.
                    Case WPawn
                        'PAWN
                        lMove.From = lSq 'Pawn has no "slide table" so no loop
                        ' Looks up rank and file once per pawn; a pawn on E2 (12) gives rank 2 and
                        ' file 5. These two values choose which file branch and which rank branch
                        ' run.
                        RankPawn = PieceRank(lSq)
                        FilePawn = PieceFile(lSq)
                        ' On file 1 only the +9 diagonal exists. From A2 (8), +7 would give 15,
                        ' which is H2 on the other edge, so that offset is never tried in this
                        ' branch.
                        If FilePawn = 1 Then
                            ' Rank 2 is White's start rank. The double push is nested inside the
                            ' test for an empty single-push square, so a piece directly ahead
                            ' blocks both steps.
                            If RankPawn = 2 Then
                                'MOVE NORTH
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    'MOVE 2X NORTH
                                    lTo = lSq + 16
                                    lColor = Squares(lTo) And CColor
                                    If lColor = EmptySquare Then
                                        ' Type 13 marks the double push; MakeMove and PlayMove set
                                        ' Ep to the skipped square, so A2 (8) to A4 (24) leaves Ep
                                        ' = 16, A3.
                                        lMove.Type = 13
                                        lMove.Capture = EmptySquare
                                        lMove.Target = lTo
                                        Moves(NumMoves) = lMove
                                        NumMoves += 1
                                    End If
                                End If
                                'CAPTURE NORTH EAST
                                lTo = lSq + 9
                                ' From A2 (8), +9 is 17, B3. On the start rank only a black piece
                                ' there makes a move; the en-passant comparison appears only in
                                ' the middle-rank branch.
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn = 7 Then
                                ' A pawn on rank 7 steps onto rank 8 and is listed four times with
                                ' the same target, as types 3, 21, 23 and 25, which MakeMove turns
                                ' into a queen, rook, bishop and knight. No type 1 move is listed
                                ' from rank 7.
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 3
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 21
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 23
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 25
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                ' Captures onto rank 8 are also listed four times, with types 9,
                                ' 27, 29 and 31, each keeping the captured code. From A7 (48), +9
                                ' is 57, B8.
                                lTo = lSq + 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 9
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 27
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 29
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 31
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 AndAlso RankPawn < 7 Then
                                ' Ranks 3 to 6 give one push and the diagonal. A pawn on rank 1 or
                                ' 8 matches none of the rank tests and adds nothing.
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                ' The diagonal is a capture when a black piece stands on it.
                                ' Otherwise, if the target equals Ep, it is an en-passant capture;
                                ' an empty target that is not Ep adds nothing.
                                lTo = lSq + 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                ElseIf lTo = Ep Then
                                    ' Type 11 records BPawn as the capture although the target is
                                    ' empty, because the pawn taken stands one rank lower.
                                    ' Example: a white pawn on A5 (32); Black plays B7 (49) to B5
                                    ' (33), so Ep = 41; 32 + 9 = 41 matches, and making the move
                                    ' clears 41 - 8 = 33.
                                    lMove.Type = 11
                                    lMove.Capture = BPawn
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            End If

                        ElseIf FilePawn = 8 Then
                            ' On file 8 only the +7 diagonal exists. From H2 (15), +7 gives 22
                            ' (G3), while +9 would give 24, which is A4 on the other edge.
                            If RankPawn = 2 Then
                                'MOVE NORTH
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    'MOVE 2X NORTH
                                    lTo = lSq + 16
                                    ' H2 (15) + 16 is 31, H4. As on file 1, this is reached only
                                    ' when H3 was empty.
                                    lColor = Squares(lTo) And CColor
                                    If lColor = EmptySquare Then
                                        lMove.Type = 13
                                        lMove.Capture = EmptySquare
                                        lMove.Target = lTo
                                        Moves(NumMoves) = lMove
                                        NumMoves += 1
                                    End If
                                End If
                                'CAPTURE NORTH WEST
                                lTo = lSq + 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn = 7 Then
                                ' Same four promotion entries as on file 1; the capture below uses
                                ' +7, so from H7 (55) it looks at 62, G8.
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 3
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 21
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 23
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 25
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                lTo = lSq + 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 9
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 27
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 29
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 31
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 AndAlso RankPawn < 7 Then
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                ' From H5 (39), +7 is 46 (G6). If Black has just played G7 (54) to
                                ' G5 (38), Ep is 38 + 8 = 46 and the en-passant branch matches.
                                lTo = lSq + 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                ElseIf lTo = Ep Then
                                    lMove.Type = 11
                                    lMove.Capture = BPawn
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            End If

                        ElseIf FilePawn > 1 AndAlso FilePawn < 8 Then
                            ' Files 2 to 7 have both diagonals, +7 and +9, each tested for a black
                            ' piece on its own, and in the middle ranks each may also be an
                            ' en-passant capture.
                            If RankPawn = 2 Then
                                'MOVE NORTH 1
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    'MOVE NORTH 2X
                                    lTo = lSq + 16
                                    lColor = Squares(lTo) And CColor
                                    If lColor = EmptySquare Then
                                        lMove.Type = 13
                                        lMove.Capture = EmptySquare
                                        lMove.Target = lTo
                                        Moves(NumMoves) = lMove
                                        NumMoves += 1
                                    End If
                                End If
                                'CAPTURE NORTH WEST
                                lTo = lSq + 7
                                ' From E2 (12) the diagonals are 19 (D3) and 21 (F3). They are
                                ' tested separately, so both captures can be listed for one pawn.
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE NORTH EAST
                                lTo = lSq + 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If

                            ElseIf RankPawn = 7 Then
                                'MOVE NORTH
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 3
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 21
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 23
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 25
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE NORTH WEST
                                lTo = lSq + 7
                                ' On rank 7 each diagonal capture adds its own four promotion
                                ' entries, so a pawn with a free push and two captures adds twelve
                                ' moves.
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 9
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 27
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 29
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 31
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE NORTH EAST
                                lTo = lSq + 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 9
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 27
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 29
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 31
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 AndAlso RankPawn < 7 Then
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                ' Each diagonal compares with Ep by itself. Ep is a single square,
                                ' so at most one of the two can match.
                                lTo = lSq + 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                ElseIf lTo = Ep Then
                                    lMove.Type = 11
                                    lMove.Capture = BPawn
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                ' From E5 (36), +9 is 45 (F6). A black push from F7 (53) to F5
                                ' (37) sets Ep to 37 + 8 = 45, and this branch lists the type 11
                                ' move.
                                lTo = lSq + 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                ElseIf lTo = Ep Then
                                    lMove.Type = 11
                                    lMove.Capture = BPawn
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            End If
                        End If
                End Select
            Next
        Else
            ' Black's half follows the same pattern with the colours swapped: CWhite is the
            ' capture colour and CBlack blocks. Pawns start on rank 7, move with -8 and -16,
            ' capture with -7 and -9, and promote from rank 2.
            For lSq = 0 To MaxBoard
                Select Case Squares(lSq)
                    Case BKing
                        'KING
                        lMove.From = lSq
                        ' Black's king also walks its table first. Castling then looks at
                        ' Moved(E8), the corner's Moved, a black rook on H8 or A8, the empty
                        ' squares between, and CheckCastle with the black castling moves from
                        ' MOVE, again with CheckCastle last.
                        For lIdx = 0 To 7
                            lTo = TABLE.King(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            End If
                        Next
                        'CASTLING
                        If Moved(E8) = 0 Then
                            ' Black KingSide Castle
                            If Moved(H8) = 0 AndAlso Squares(H8) = BRook AndAlso Squares(F8) = EmptySquare AndAlso Squares(G8) = EmptySquare AndAlso CheckCastle(MOVE.Bc00_Move) Then Moves(NumMoves) = MOVE.Bc00_Move : NumMoves += 1
                            ' Black QueenSide Castle
                            If Moved(A8) = 0 AndAlso Squares(A8) = BRook AndAlso Squares(D8) = EmptySquare AndAlso Squares(C8) = EmptySquare AndAlso Squares(B8) = EmptySquare AndAlso CheckCastle(MOVE.Bc000_Move) Then Moves(NumMoves) = MOVE.Bc000_Move : NumMoves += 1
                        End If

                    ' As for White, the queen runs the rook rays and then the bishop rays.
                    Case BQueen
                        'QUEEN
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                ' A white piece ends the ray after its capture; its code, for
                                ' example 131 for a rook, is kept in Capture.
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        ' Stop rules mirror White's: a white piece is captured and ends the ray, a
                        ' black piece ends it with no move.
                        For lIdx = 7 To 13
                            'RounkEast
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkWest
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 0 To 6
                            'RountNorthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RountNorthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RountSouthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RountSouthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next

                    ' Black's rook case, the same four TABLE.Rook rays as the first half of the
                    ' queen case.
                    Case BRook
                        'ROOK
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RounkEast
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkWest
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next

                    ' Black's bishop case, the four TABLE.Bishop rays.
                    Case BBishop
                        'BISHOP
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RounkNorthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkSouthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next

                    ' As for White, knight targets are independent, and only EndTable ends the
                    ' list.
                    Case BKnight
                        'KNIGHT
                        lMove.From = lSq
                        For lIdx = 0 To 7
                            lTo = TABLE.Knight(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = EmptySquare Then
                                'Regular Move
                                lMove.Target = lTo
                                lMove.Type = 1
                                lMove.Capture = EmptySquare
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            ElseIf lColor = CWhite Then
                                'Capture
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            End If
                        Next

                    ' Black pawns use negative offsets: -8 one rank down, -16 two ranks, -7 and -9
                    ' the diagonals. As for White the file is tested first so a diagonal cannot
                    ' wrap onto the other edge.
                    Case BPawn
                        'PAWN
                        lMove.From = lSq 'Pawn has no "slide table" so no loop
                        ' A pawn on E7 (52) gives rank 7 and file 5; rank 7 is Black's start rank.
                        RankPawn = PieceRank(lSq)
                        FilePawn = PieceFile(lSq)
                        ' On file 1 only -7 is tried. From A7 (48) that is 41 (B6), while -9 would
                        ' give 39, which is H5.
                        If FilePawn = 1 Then
                            If RankPawn = 7 Then
                                'MOVE SOUTH
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    'MOVE 2X SOUTH
                                    lTo = lSq - 16
                                    ' A7 (48) - 16 is 32, A5. The test sits inside the empty
                                    ' single-push test, so A6 must be empty too.
                                    lColor = Squares(lTo) And CColor
                                    If lColor = EmptySquare Then
                                        ' Type 14 is Black's double push; making it sets Ep to
                                        ' target + 8, so A7 to A5 gives Ep = 40, A6.
                                        lMove.Type = 14
                                        lMove.Capture = EmptySquare
                                        lMove.Target = lTo
                                        Moves(NumMoves) = lMove
                                        NumMoves += 1
                                    End If
                                End If
                                'CAPTURE SOUTH EAST
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If

                            ElseIf RankPawn = 2 Then
                                ' On rank 2 a black pawn steps onto rank 1 and is listed four
                                ' times, as types 4, 22, 24 and 26: black queen, rook, bishop and
                                ' knight.
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 4
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 22
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 24
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 26
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                ' Capturing promotions onto rank 1 use 10, 28, 30 and 32. From A2
                                ' (8), -7 gives 1, B1.
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 10
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 28
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 30
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 32
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 AndAlso RankPawn < 7 Then
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                ElseIf lTo = Ep Then
                                    ' Type 12 stores WPawn as the capture; the white pawn sits at
                                    ' target + 8. From A4 (24), -7 is 17 (B3), which is Ep after
                                    ' White's B2 (9) to B4 (25), since 25 - 8 = 17.
                                    lMove.Type = 12
                                    lMove.Capture = WPawn
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            End If
                        ElseIf FilePawn = 8 Then
                            ' File 8 uses only -9. From H7 (55) that gives 46 (G6), while -7 would
                            ' give 48, which is A7.
                            If RankPawn = 7 Then
                                'MOVE SOUTH
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    'MOVE 2X SOUTH
                                    lTo = lSq - 16
                                    ' H7 (55) - 16 is 39, H5, tried only when H6 was empty.
                                    lColor = Squares(lTo) And CColor
                                    If lColor = EmptySquare Then
                                        lMove.Type = 14
                                        lMove.Capture = EmptySquare
                                        lMove.Target = lTo
                                        Moves(NumMoves) = lMove
                                        NumMoves += 1
                                    End If
                                End If
                                'CAPTURE SOUTH WEST
                                lTo = lSq - 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn = 2 Then
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor

                                If lColor = EmptySquare Then
                                    lMove.Type = 4
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 22
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 24
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 26
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                ' From H2 (15), -9 gives 6, G1.
                                lTo = lSq - 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 10
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 28
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 30
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 32
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 AndAlso RankPawn < 7 Then
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                lTo = lSq - 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                ElseIf lTo = Ep Then
                                    ' From H4 (31), -9 is 22 (G3), which is Ep after White's G2
                                    ' (14) to G4 (30), since 30 - 8 = 22.
                                    lMove.Type = 12
                                    lMove.Capture = WPawn
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If

                            End If
                        ElseIf FilePawn > 1 AndAlso FilePawn < 8 Then
                            ' Files 2 to 7 test both -7 and -9, each on its own.
                            If RankPawn = 7 Then
                                'Move1S
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    'MOVE2S
                                    lTo = lSq - 16
                                    lColor = Squares(lTo) And CColor
                                    If lColor = EmptySquare Then
                                        lMove.Type = 14
                                        lMove.Capture = EmptySquare
                                        lMove.Target = lTo
                                        Moves(NumMoves) = lMove
                                        NumMoves += 1
                                    End If
                                End If
                                'CAPTURE SOUTH WEST
                                lTo = lSq - 9
                                ' From E7 (52) the diagonals are 43 (D6) with -9 and 45 (F6) with
                                ' -7.
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE SOUTH EAST
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn = 2 Then
                                'Move1S
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 4
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 22
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 24
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 26
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE SOUTH WEST
                                lTo = lSq - 9
                                ' Each diagonal on rank 2 adds four promotion captures, so with a
                                ' free push a pawn here can add twelve moves.
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 10
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 28
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 30
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 32
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 10
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 28
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 30
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 32
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 And RankPawn < 7 Then
                                ' This rank test uses And where the others use AndAlso; for two
                                ' Boolean comparisons both forms give the same result.
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 1
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                ElseIf lTo = Ep Then
                                    ' Black en passant from E4 (28): -7 is 21 (F3), which is Ep
                                    ' after White's F2 (13) to F4 (29), since 29 - 8 = 21.
                                    lMove.Type = 12
                                    lMove.Capture = WPawn
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                lTo = lSq - 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                ElseIf lTo = Ep Then
                                    lMove.Type = 12
                                    lMove.Capture = WPawn
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            End If
                        End If
                End Select
            Next
        End If
    End Sub

    ' ## GENERATE CAPTURES
    Friend Shared Sub GenerateCaptures(ByRef Moves() As ChessMove, ByRef NumMoves As Integer)
        ' Same scan and move records as GenerateMoves, kept to moves that take a piece, plus the
        ' four non-capturing promotions of a pawn one step from its last rank. Plain pushes,
        ' double pushes, castling and en passant (types 11 and 12) are not produced. NumMoves is
        ' reset first, so the result starts at index 0.
        NumMoves = 0
        Dim lSq As Byte, lIdx As Integer, lTo As Byte, lColor As Byte, lMove As ChessMove
        ' The same two mirror-image halves, chosen by GAME.WhiteToMove.
        If GAME.WhiteToMove Then
            For lSq = 0 To MaxBoard
                Select Case Squares(lSq)
                    Case WKing
                        'KING
                        lMove.From = lSq
                        ' The king keeps only neighbours holding a black piece; empty and white
                        ' targets add nothing.
                        For lIdx = 0 To 7
                            lTo = TABLE.King(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            End If
                        Next
                    Case WQueen
                        'QUEEN
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            ' An empty square adds nothing and does not stop the scan, so a ray is
                            ' walked until its first piece or EndTable. Only that first piece can
                            ' be captured, and only when it is black.
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RounkEast
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkWest
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        ' The bishop rays follow with the same rule: skip empty squares, take the
                        ' first black piece, stop at the first white one.
                        For lIdx = 0 To 6
                            'RountNorthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RountNorthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RountSouthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RountSouthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next

                    ' The rook and bishop cases repeat the two halves of the queen case under the
                    ' capture-only rule.
                    Case WRook
                        'ROOK
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RounkEast
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkWest
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next

                    Case WBishop
                        'BISHOP
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RounkNorthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkSouthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CWhite Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next

                    ' Knight targets are independent; each black piece on a knight target gives
                    ' one capture.
                    Case WKnight
                        'KNIGHT
                        lMove.From = lSq
                        For lIdx = 0 To 7
                            lTo = TABLE.Knight(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CBlack Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            End If
                        Next

                    ' Pawn captures use the same file and rank branches and diagonal offsets as
                    ' GenerateMoves, with pushes left out except the promotions from rank 7.
                    Case WPawn
                        'PAWN
                        lMove.From = lSq 'Pawn has no "slide table" so no loop
                        RankPawn = PieceRank(lSq)
                        FilePawn = PieceFile(lSq)
                        If FilePawn = 1 Then
                            ' From A2 (8) only +9 = 17 is checked, and only for a black piece.
                            If RankPawn = 2 Then
                                'CAPTURE NORTH EAST
                                lTo = lSq + 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn = 7 Then
                                'PROMOTE
                                lTo = lSq + 8
                                ' A pawn on rank 7 still lists its four quiet promotions here when
                                ' the square ahead is empty, so this list holds more than
                                ' captures.
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 3
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 21
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 23
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 25
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE + PROMOTE
                                lTo = lSq + 9
                                ' From A7 (48), +9 is 57 (B8); a black piece there gives types 9,
                                ' 27, 29 and 31.
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 9
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 27
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 29
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 31
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 AndAlso RankPawn < 7 Then
                                ' In the middle ranks only a black piece on the diagonal counts;
                                ' the Ep comparison made in GenerateMoves is absent here.
                                lTo = lSq + 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            End If

                        ElseIf FilePawn = 8 Then
                            ' On file 8 only +7; from H2 (15) that is 22, G3.
                            If RankPawn = 2 Then
                                'CAPTURE NORTH WEST
                                lTo = lSq + 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn = 7 Then
                                'PROMOTE
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 3
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 21
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 23
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 25
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE + PROMOTE
                                lTo = lSq + 7
                                ' From H7 (55), +7 is 62 (G8).
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 9
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 27
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 29
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 31
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 AndAlso RankPawn < 7 Then
                                lTo = lSq + 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            End If

                        ElseIf FilePawn > 1 AndAlso FilePawn < 8 Then
                            ' Files 2 to 7 check both diagonals, each on its own.
                            If RankPawn = 2 Then
                                'CAPTURE NORTH WEST
                                lTo = lSq + 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE NORTH EAST
                                lTo = lSq + 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn = 7 Then
                                'MOVE NORTH
                                lTo = lSq + 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 3
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 21
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 23
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 25
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE NORTH WEST
                                lTo = lSq + 7
                                ' Each rank-7 diagonal capture adds four promotion entries, as in
                                ' GenerateMoves.
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 9
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 27
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 29
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 31
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE NORTH EAST
                                lTo = lSq + 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 9
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 27
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 29
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 31
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 And RankPawn < 7 Then

                                ' Middle ranks: both diagonals, a black piece only. From D4 (27)
                                ' these are 34 (C5) and 36 (E5).
                                lTo = lSq + 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                lTo = lSq + 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CBlack Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            End If
                        End If
                End Select
            Next
        Else
            ' Black's capture half mirrors White's, with CWhite as the capture colour and the pawn
            ' offsets negated.
            For lSq = 0 To MaxBoard
                Select Case Squares(lSq)
                    Case BKing
                        'KING
                        lMove.From = lSq
                        ' The black king keeps only neighbours holding a white piece.
                        For lIdx = 0 To 7
                            lTo = TABLE.King(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            End If
                        Next
                    Case BQueen
                        'QUEEN
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            ' The first white piece on the ray is captured and ends it; a black
                            ' piece ends it with nothing added.
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RounkEast
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkWest
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 0 To 6
                            'RountNorthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RountNorthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RountSouthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RountSouthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next

                    ' Black rook: the four rook rays under the capture-only rule.
                    Case BRook
                        'ROOK
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RounkEast
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouth
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkWest
                            lTo = TABLE.Rook(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                    ' Black bishop: the four bishop rays under the capture-only rule.
                    Case BBishop
                        'BISHOP
                        lMove.From = lSq
                        For lIdx = 0 To 6
                            'RounkNorthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 7 To 13
                            'RounkNorthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 14 To 20
                            'RounkSouthWest
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                        For lIdx = 21 To 27
                            'RounkSouthEast
                            lTo = TABLE.Bishop(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                                Exit For
                            ElseIf lColor = CBlack Then
                                'Occupied by own piece
                                Exit For
                            End If
                        Next
                    ' Black knight: one capture per white piece on a knight target.
                    Case BKnight
                        'KNIGHT
                        lMove.From = lSq
                        For lIdx = 0 To 7
                            lTo = TABLE.Knight(lSq, lIdx)
                            If lTo = TABLE.EndTable Then Exit For Else lColor = Squares(lTo) And CColor
                            If lColor = CWhite Then
                                lMove.Target = lTo
                                lMove.Type = 2
                                lMove.Capture = Squares(lTo)
                                Moves(NumMoves) = lMove
                                NumMoves += 1
                            End If
                        Next
                    ' Black pawn captures use -7 and -9, tested by file so neither wraps, and list
                    ' the quiet promotions from rank 2.
                    Case BPawn
                        'PAWN
                        lMove.From = lSq 'Pawn has no "slide table" so no loop
                        RankPawn = PieceRank(lSq)
                        FilePawn = PieceFile(lSq)
                        If FilePawn = 1 Then
                            ' From A7 (48), -7 is 41, B6.
                            If RankPawn = 7 Then
                                'CAPTURE SOUTH EAST
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn = 2 Then
                                'PROMOTE
                                lTo = lSq - 8
                                ' A pawn on rank 2 lists types 4, 22, 24 and 26 when the square
                                ' below is empty, though nothing is captured.
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 4
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 22
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 24
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 26
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE + PROMOTE
                                lTo = lSq - 7
                                ' From A2 (8), -7 is 1 (B1); a white piece there gives types 10,
                                ' 28, 30 and 32.
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 10
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 28
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 30
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 32
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 AndAlso RankPawn < 7 Then
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            End If
                        ElseIf FilePawn = 8 Then
                            ' On file 8 only -9: from H7 (55) that is 46, G6.
                            If RankPawn = 7 Then
                                lTo = lSq - 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn = 2 Then
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor

                                If lColor = EmptySquare Then
                                    lMove.Type = 4
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 22
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 24
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 26
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                ' From H2 (15), -9 is 6 (G1).
                                lTo = lSq - 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 10
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 28
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 30
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 32
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 AndAlso RankPawn < 7 Then
                                lTo = lSq - 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If

                            End If
                        ElseIf FilePawn > 1 AndAlso FilePawn < 8 Then
                            ' Files 2 to 7 check both diagonals; from E7 (52) they are 43 (D6) and
                            ' 45 (F6).
                            If RankPawn = 7 Then

                                'CAPTURE SOUTH WEST
                                lTo = lSq - 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE SOUTH EAST
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn = 2 Then

                                'Move1S
                                lTo = lSq - 8
                                lColor = Squares(lTo) And CColor
                                If lColor = EmptySquare Then
                                    lMove.Type = 4
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 22
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 24
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 26
                                    lMove.Capture = EmptySquare
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                'CAPTURE SOUTH WEST
                                lTo = lSq - 9
                                ' Each diagonal capture onto rank 1 adds four promotion entries.
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 10
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 28
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 30
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 32
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 10
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 28
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 30
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                    lMove.Type = 32
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            ElseIf RankPawn > 2 AndAlso RankPawn < 7 Then
                                ' Middle ranks: a white piece on either diagonal. From E5 (36), -7
                                ' is 29 (F4) and -9 is 27 (D4).
                                lTo = lSq - 7
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                                lTo = lSq - 9
                                lColor = Squares(lTo) And CColor
                                If lColor = CWhite Then
                                    lMove.Type = 2
                                    lMove.Capture = Squares(lTo)
                                    lMove.Target = lTo
                                    Moves(NumMoves) = lMove
                                    NumMoves += 1
                                End If
                            End If
                        End If
                End Select
            Next
        End If
    End Sub

    ' ## PLAYMOVE IGNORES TRAPPED KINGS: PLAYS THE GAME'S MOVES FOR ENGINE AND STARTSUB
    Friend Shared Sub PlayMove(ByVal tMove As ChessMove)
        ' Applies a move to the shared board the same way MakeMove does, but tMove is ByVal and no
        ' en-passant square is recorded in it, so UnmakeMove would get no recorded Ep for a move
        ' played here. The Static locals keep their storage between calls but are all reassigned
        ' from tMove on entry.
        Static lFrom As Byte, lTarget As Byte, lCapture As Byte, lType As Byte
        lFrom = tMove.From : lTarget = tMove.Target : lCapture = tMove.Capture : lType = tMove.Type
        ' Ep is cleared before the branch, so any move except a double push ends the chance to
        ' capture en passant.
        Ep = 0
        ' Type selects the branch. A type that matches none leaves the squares alone, while Ep is
        ' still cleared and the turn still passes.
        If lType = 1 Then
            ' The king square is looked up before the move, while the king still stands on lFrom.
            If Squares(lFrom) = WKing Then
                WkingLoc = lTarget
            ElseIf Squares(lFrom) = BKing Then
                BkingLoc = lTarget
            End If
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Moved counts the departure from lFrom. A king or rook moved off E1, H1 or A1 this
            ' way makes the generator stop offering the matching castling.
            Moved(lFrom) += 1
        ElseIf lType = 2 Then
            If Squares(lFrom) = WKing Then
                WkingLoc = lTarget
            ElseIf Squares(lFrom) = BKing Then
                BkingLoc = lTarget
            End If
            ' For a capture the piece taken is removed simply by being overwritten; nothing else
            ' records it here.
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            Moved(lFrom) += 1
        ElseIf lType = 13 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Ep becomes the square the pawn passed over: E2 (12) to E4 (28) gives 28 - 8 = 20,
            ' E3.
            Ep = lTarget - 8
        ElseIf lType = 14 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Black's passed-over square is above the target: E7 (52) to E5 (36) gives 36 + 8 =
            ' 44, E6.
            Ep = lTarget + 8
        ElseIf lType = 3 Then
            ' A promotion writes the new piece directly; the pawn code on lFrom is not read.
            Squares(lTarget) = WQueen
            Squares(lFrom) = EmptySquare
        ElseIf lType = 4 Then
            Squares(lTarget) = BQueen
            Squares(lFrom) = EmptySquare
        ElseIf lType = 9 Then
            ' Capturing promotions need no extra step, since writing the new piece replaces the
            ' captured one.
            Squares(lTarget) = WQueen
            Squares(lFrom) = EmptySquare
        ElseIf lType = 10 Then
            Squares(lTarget) = BQueen
            Squares(lFrom) = EmptySquare
        ElseIf lType = 21 Then
            ' For promotion types, odd numbers place a white piece and even numbers a black one:
            ' 21 and 27 give a white rook, 22 and 28 a black rook.
            Squares(lTarget) = WRook
            Squares(lFrom) = EmptySquare
        ElseIf lType = 22 Then
            Squares(lTarget) = BRook
            Squares(lFrom) = EmptySquare
        ElseIf lType = 27 Then
            Squares(lTarget) = WRook
            Squares(lFrom) = EmptySquare
        ElseIf lType = 28 Then
            Squares(lTarget) = BRook
            Squares(lFrom) = EmptySquare
        ElseIf lType = 23 Then
            Squares(lTarget) = WBishop
            Squares(lFrom) = EmptySquare
        ElseIf lType = 24 Then
            Squares(lTarget) = BBishop
            Squares(lFrom) = EmptySquare
        ElseIf lType = 29 Then
            Squares(lTarget) = WBishop
            Squares(lFrom) = EmptySquare
        ElseIf lType = 30 Then
            Squares(lTarget) = BBishop
            Squares(lFrom) = EmptySquare
        ElseIf lType = 25 Then
            Squares(lTarget) = WKnight
            Squares(lFrom) = EmptySquare
        ElseIf lType = 26 Then
            Squares(lTarget) = BKnight
            Squares(lFrom) = EmptySquare
        ElseIf lType = 31 Then
            Squares(lTarget) = WKnight
            Squares(lFrom) = EmptySquare
        ElseIf lType = 32 Then
            Squares(lTarget) = BKnight
            Squares(lFrom) = EmptySquare
        ElseIf lType = 11 Then
            ' The pawn taken en passant stands behind the target: target 43 (D6) clears 43 - 8 =
            ' 35, D5.
            Squares(lTarget) = WPawn
            Squares(lFrom) = EmptySquare
            Squares(lTarget - 8) = EmptySquare
        ElseIf lType = 12 Then
            Squares(lTarget) = BPawn
            Squares(lFrom) = EmptySquare
            ' Black's en-passant capture clears target + 8: target 20 (E3) clears 28, E4.
            Squares(lTarget + 8) = EmptySquare
        ElseIf lType = 5 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' The king goes from lFrom to lTarget as given, while the rook squares and WkingLoc
            ' are fixed. The move must therefore carry E1 and G1, or the king's square and
            ' WkingLoc disagree.
            Squares(H1) = EmptySquare : Squares(F1) = WRook : WkingLoc = G1
            WCastle = True
            ' lFrom is the king's square, so Moved(E1) rises and castling is no longer offered;
            ' Moved(H1) is left as it was.
            Moved(lFrom) += 1
        ElseIf lType = 6 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Queen side: A1 is emptied, D1 receives the rook and the king is recorded on C1 (2).
            Squares(A1) = EmptySquare : Squares(D1) = WRook : WkingLoc = C1
            WCastle = True
            Moved(lFrom) += 1
        ElseIf lType = 7 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Black king side: H8 (63) is emptied, F8 (61) receives the rook and the king is
            ' recorded on G8 (62).
            Squares(H8) = EmptySquare : Squares(F8) = BRook : BkingLoc = G8
            BCastle = True
            Moved(lFrom) += 1
        ElseIf lType = 8 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Black queen side: A8 (56) is emptied, D8 (59) receives the rook and the king is
            ' recorded on C8 (58).
            Squares(A8) = EmptySquare : Squares(D8) = BRook : BkingLoc = C8
            BCastle = True
            Moved(lFrom) += 1
        End If
        ' The side to move flips last, so the next generator call works for the opponent.
        GAME.WhiteToMove = Not GAME.WhiteToMove
    End Sub

    ' ## MAKE MOVE
    Friend Shared Sub MakeMove(ByRef tMove As ChessMove)
        ' This does the same board update as PlayMove, branch for branch, except that it takes the
        ' move ByRef and keeps the en-passant square in it for UnmakeMove. A change to any branch
        ' here has to be copied into PlayMove, and UnmakeMove has to undo it, or make and unmake
        ' will drift apart.
        Static lFrom As Byte, lTarget As Byte, lCapture As Byte, lType As Byte
        ' The four fields are read once into the Static locals; the only write back into the
        ' caller's move is OldEp.
        lFrom = tMove.From : lTarget = tMove.Target : lCapture = tMove.Capture : lType = tMove.Type
        ' Because tMove is ByRef, this lands in the caller's variable, so the caller has to hand
        ' UnmakeMove the very variable passed here.
        tMove.OldEp = Ep
        ' Clearing after saving lets a double push inside this call set a fresh Ep while the old
        ' value survives in tMove.
        Ep = 0
        If lType = 1 Then
            If Squares(lFrom) = WKing Then
                ' WkingLoc and BkingLoc follow the king on types 1 and 2; the test reads lFrom
                ' before the squares change.
                WkingLoc = lTarget
            ElseIf Squares(lFrom) = BKing Then
                BkingLoc = lTarget
            End If
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Moved is keyed by square: a king stepping from E1 (4) to E2 (12) raises Moved(4) to
            ' 1, which turns off both white castling offers until UnmakeMove lowers it back to 0.
            Moved(lFrom) += 1
        ElseIf lType = 2 Then
            If Squares(lFrom) = WKing Then
                WkingLoc = lTarget
            ElseIf Squares(lFrom) = BKing Then
                BkingLoc = lTarget
            End If
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' The captured piece is overwritten here; the move's Capture field is what lets
            ' UnmakeMove put it back.
            Moved(lFrom) += 1
        ElseIf lType = 13 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Example: D2 (11) to D4 (27) sets Ep = 19, D3. The next move made clears it again
            ' before its own branch runs.
            Ep = lTarget - 8
        ElseIf lType = 14 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Example: C7 (50) to C5 (34) sets Ep = 42, C6.
            Ep = lTarget + 8
        ElseIf lType = 3 Then
            ' Types 3 and 4 are quiet queen promotions; the target was empty when the move was
            ' generated.
            Squares(lTarget) = WQueen
            Squares(lFrom) = EmptySquare
        ElseIf lType = 4 Then
            Squares(lTarget) = BQueen
            Squares(lFrom) = EmptySquare
        ElseIf lType = 9 Then
            ' Types 9 and 10 promote to a queen while capturing; the captured code stays in
            ' tMove.Capture for UnmakeMove.
            Squares(lTarget) = WQueen
            Squares(lFrom) = EmptySquare
        ElseIf lType = 10 Then
            Squares(lTarget) = BQueen
            Squares(lFrom) = EmptySquare
        ElseIf lType = 21 Then
            ' Types 21 to 26 promote to rook, bishop or knight on an empty square; 27 to 32 do so
            ' while capturing.
            Squares(lTarget) = WRook
            Squares(lFrom) = EmptySquare
        ElseIf lType = 22 Then
            Squares(lTarget) = BRook
            Squares(lFrom) = EmptySquare
        ElseIf lType = 27 Then
            Squares(lTarget) = WRook
            Squares(lFrom) = EmptySquare
        ElseIf lType = 28 Then
            Squares(lTarget) = BRook
            Squares(lFrom) = EmptySquare
        ElseIf lType = 23 Then
            Squares(lTarget) = WBishop
            Squares(lFrom) = EmptySquare
        ElseIf lType = 24 Then
            Squares(lTarget) = BBishop
            Squares(lFrom) = EmptySquare
        ElseIf lType = 29 Then
            Squares(lTarget) = WBishop
            Squares(lFrom) = EmptySquare
        ElseIf lType = 30 Then
            Squares(lTarget) = BBishop
            Squares(lFrom) = EmptySquare
        ElseIf lType = 25 Then
            Squares(lTarget) = WKnight
            Squares(lFrom) = EmptySquare
        ElseIf lType = 26 Then
            Squares(lTarget) = BKnight
            Squares(lFrom) = EmptySquare
        ElseIf lType = 31 Then
            Squares(lTarget) = WKnight
            Squares(lFrom) = EmptySquare
        ElseIf lType = 32 Then
            Squares(lTarget) = BKnight
            Squares(lFrom) = EmptySquare
        ElseIf lType = 11 Then
            Squares(lTarget) = WPawn
            Squares(lFrom) = EmptySquare
            ' Target 43 (D6) clears 35 (D5), the black pawn that made the double push.
            Squares(lTarget - 8) = EmptySquare
        ElseIf lType = 12 Then
            Squares(lTarget) = BPawn
            Squares(lFrom) = EmptySquare
            ' Target 20 (E3) clears 28 (E4), the white pawn that made the double push.
            Squares(lTarget + 8) = EmptySquare
        ElseIf lType = 5 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' After E1 to G1, squares 4 and 7 are empty, F1 (5) holds WRook (131), G1 (6) holds
            ' the king, and WCastle is True.
            Squares(H1) = EmptySquare : Squares(F1) = WRook : WkingLoc = G1
            WCastle = True
            Moved(lFrom) += 1
        ElseIf lType = 6 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' After E1 to C1, A1 and E1 are empty, D1 (3) holds WRook and C1 (2) holds the king.
            Squares(A1) = EmptySquare : Squares(D1) = WRook : WkingLoc = C1
            WCastle = True
            Moved(lFrom) += 1
        ElseIf lType = 7 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Black's king side uses H8 (63) and F8 (61) and puts BkingLoc on G8 (62).
            Squares(H8) = EmptySquare : Squares(F8) = BRook : BkingLoc = G8
            BCastle = True
            Moved(lFrom) += 1
        ElseIf lType = 8 Then
            Squares(lTarget) = Squares(lFrom)
            Squares(lFrom) = EmptySquare
            ' Black's queen side uses A8 (56) and D8 (59) and puts BkingLoc on C8 (58).
            Squares(A8) = EmptySquare : Squares(D8) = BRook : BkingLoc = C8
            BCastle = True
            Moved(lFrom) += 1
        End If
        ' Flipping the side last is what keeps MakeMove and UnmakeMove paired: unmaking flips it
        ' back.
        GAME.WhiteToMove = Not GAME.WhiteToMove
    End Sub

    ' ## UNMAKE MOVE
    Friend Shared Sub UnmakeMove(ByRef tMove As ChessMove)
        ' Reverses a move made by MakeMove, reading the same record. It has to run in reverse
        ' order of the makes, because each branch assumes the board is exactly as that move left
        ' it: the mover on lTarget and, for castling, the rook on its fixed new square.
        Static lFrom As Byte, lTarget As Byte, lCapture As Byte, lType As Byte
        lFrom = tMove.From : lTarget = tMove.Target : lCapture = tMove.Capture : lType = tMove.Type
        ' The en-passant square goes back to the one MakeMove kept in the move.
        Ep = tMove.OldEp
        ' Types 1 and 2 move the piece back; the king is looked for on lTarget because the move
        ' has already been made.
        If lType = 1 Then
            If Squares(lTarget) = WKing Then
                WkingLoc = lFrom
            ElseIf Squares(lTarget) = BKing Then
                BkingLoc = lFrom
            End If
            ' A plain move leaves the target empty again.
            Squares(lFrom) = Squares(lTarget)
            Squares(lTarget) = EmptySquare
            ' Taking one off Moved(lFrom) undoes MakeMove's increment, so once every made move is
            ' unmade, each count is back where it started.
            Moved(lFrom) -= 1
        ElseIf lType = 2 Then
            If Squares(lTarget) = WKing Then
                WkingLoc = lFrom
            ElseIf Squares(lTarget) = BKing Then
                BkingLoc = lFrom
            End If
            Squares(lFrom) = Squares(lTarget)
            ' Writes back the code saved at generation, for example 67 for a black rook.
            Squares(lTarget) = lCapture
            Moved(lFrom) -= 1
        ElseIf lType = 13 Then
            ' Double pushes never changed Moved, so none is taken off; Ep has already been set
            ' from OldEp.
            Squares(lFrom) = Squares(lTarget)
            Squares(lTarget) = EmptySquare
        ElseIf lType = 14 Then
            Squares(lFrom) = Squares(lTarget)
            Squares(lTarget) = EmptySquare
        ElseIf lType = 3 Then
            ' Promotion undo writes a pawn of the mover's colour onto lFrom rather than reading
            ' the promoted piece, which is why each colour has its own type codes.
            Squares(lFrom) = WPawn
            Squares(lTarget) = EmptySquare
        ElseIf lType = 4 Then
            Squares(lFrom) = BPawn
            Squares(lTarget) = EmptySquare
        ElseIf lType = 21 Then
            ' Types 21 to 26 undo the same way as 3 and 4: a pawn back on lFrom and an empty
            ' target.
            Squares(lFrom) = WPawn
            Squares(lTarget) = EmptySquare
        ElseIf lType = 22 Then
            Squares(lFrom) = BPawn
            Squares(lTarget) = EmptySquare
        ElseIf lType = 23 Then
            Squares(lFrom) = WPawn
            Squares(lTarget) = EmptySquare
        ElseIf lType = 24 Then
            Squares(lFrom) = BPawn
            Squares(lTarget) = EmptySquare
        ElseIf lType = 25 Then
            Squares(lFrom) = WPawn
            Squares(lTarget) = EmptySquare
        ElseIf lType = 26 Then
            Squares(lFrom) = BPawn
            Squares(lTarget) = EmptySquare
        ElseIf lType = 9 Then
            ' Capturing promotions put the pawn back and restore the captured code on the target.
            Squares(lFrom) = WPawn
            Squares(lTarget) = lCapture
        ElseIf lType = 10 Then
            Squares(lFrom) = BPawn
            Squares(lTarget) = lCapture
        ElseIf lType = 27 Then
            Squares(lFrom) = WPawn
            Squares(lTarget) = lCapture
        ElseIf lType = 28 Then
            Squares(lFrom) = BPawn
            Squares(lTarget) = lCapture
        ElseIf lType = 29 Then
            Squares(lFrom) = WPawn
            Squares(lTarget) = lCapture
        ElseIf lType = 30 Then
            Squares(lFrom) = BPawn
            Squares(lTarget) = lCapture
        ElseIf lType = 31 Then
            Squares(lFrom) = WPawn
            Squares(lTarget) = lCapture
        ElseIf lType = 32 Then
            Squares(lFrom) = BPawn
            Squares(lTarget) = lCapture
        ElseIf lType = 11 Then
            ' The capturing pawn on lTarget returns to lFrom, and a black pawn goes back one rank
            ' behind the target: target 43 (D6) refills 35 (D5).
            Squares(lFrom) = Squares(lTarget)
            Squares(lTarget) = EmptySquare
            Squares(lTarget - 8) = BPawn
            ' For a move taken from the generator this equals the OldEp restored above, because
            ' the en-passant move was listed only when its target equalled Ep.
            Ep = lTarget
        ElseIf lType = 12 Then
            Squares(lFrom) = Squares(lTarget)
            Squares(lTarget) = EmptySquare
            ' Black's en passant refills target + 8 with a white pawn: target 20 (E3) refills 28
            ' (E4).
            Squares(lTarget + 8) = WPawn
            Ep = lTarget
        ElseIf lType = 5 Then
            Squares(lFrom) = Squares(lTarget)
            Squares(lTarget) = EmptySquare
            ' Undoes the fixed rook move, F1 back to H1, and puts WkingLoc on E1 (4).
            Squares(F1) = EmptySquare : Squares(H1) = WRook : WkingLoc = E1
            ' Moved(E1) goes back down, so castling can be offered again if it was 0 before the
            ' castle.
            Moved(lFrom) -= 1
            ' WCastle returns to False once the castle is taken back.
            WCastle = False
        ElseIf lType = 6 Then
            Squares(lFrom) = Squares(lTarget)
            Squares(lTarget) = EmptySquare
            ' Queen side: D1 is emptied, A1 gets the rook back, and the king is recorded on E1.
            Squares(D1) = EmptySquare : Squares(A1) = WRook : WkingLoc = E1
            Moved(lFrom) -= 1
            WCastle = False
        ElseIf lType = 7 Then
            Squares(lFrom) = Squares(lTarget)
            Squares(lTarget) = EmptySquare
            ' Black king side: F8 (61) is emptied, H8 (63) gets the rook back, and BkingLoc
            ' returns to E8 (60).
            Squares(F8) = EmptySquare : Squares(H8) = BRook : BkingLoc = E8
            Moved(lFrom) -= 1
            BCastle = False
        ElseIf lType = 8 Then
            Squares(lFrom) = Squares(lTarget)
            Squares(lTarget) = EmptySquare
            ' Black queen side: D8 (59) is emptied, A8 (56) gets the rook back, and BkingLoc
            ' returns to E8.
            Squares(D8) = EmptySquare : Squares(A8) = BRook : BkingLoc = E8
            Moved(lFrom) -= 1
            BCastle = False
        End If
        ' Flips the side to move back, matching the flip in MakeMove.
        GAME.WhiteToMove = Not GAME.WhiteToMove
    End Sub

    ' ## CHECKS IF BOARD CONTAINS LEGAL CASTLING MOVE; USED FOR MOVE GENERATION
    Friend Shared Function CheckCastle(ByVal tMove As ChessMove) As Boolean
        ' Tests whether any listed enemy piece reaches the squares the castling king stands on and
        ' crosses. Sliders are found by scanning spans of the TABLE.Rook and TABLE.Bishop rays,
        ' knights by reading knight-table entries, and pawns and a few adjacent pieces by single
        ' squares. The generator calls it before the move is made, so it reads the board as it
        ' stands.
        Dim i As Integer, lSq As Byte, lPc As Byte
        ' The move's Type picks the case, following the case comments: 5 White king side, 6 White
        ' queen side, 7 Black king side, 8 Black queen side. Any other Type runs no test and falls
        ' through to True.
        Select Case tMove.Type
            Case 5
                ' White King Side Castle
                'E1
                For i = 7 To 13 'Rook Down
                    ' Each scan walks a span of one ray from E1 and returns False at the first
                    ' enemy rook or queen. The span is the part of the ray tested: 7 To 13 is the
                    ' whole second block and 14 To 17 the first four entries of the third.
                    lSq = TABLE.Rook(E1, i)
                    lPc = Squares(lSq)
                    ' In VB, Not applies after the comparison, so this reads Not (lPc =
                    ' EmptySquare): the square holds some piece.
                    If Not lPc = EmptySquare Then
                        ' A scan ends at the first piece that cannot attack along it, of either
                        ' colour, which shields everything behind it. An empty square lets the
                        ' scan go on.
                        If lPc <> BRook And lPc <> BQueen Then
                            Exit For
                        Else
                            ' An enemy rook or queen is the first piece on this span of the ray,
                            ' with only empty squares between it and the king.
                            Return False
                        End If
                    End If
                Next
                For i = 14 To 17 'Rook Up
                    lSq = TABLE.Rook(E1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BRook And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                ' The bishop scans read TABLE.Bishop the same way; 0 To 3 is the first four
                ' entries of its first block from E1.
                For i = 0 To 3 'Bishop Down
                    lSq = TABLE.Bishop(E1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BBishop And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 7 To 9 'Bishop Up
                    lSq = TABLE.Bishop(E1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BBishop And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                ' 0 To 2 reads the first three entries of the first rook block from E1.
                For i = 0 To 2 'Rook Left
                    lSq = TABLE.Rook(E1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BRook And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 3 'Knight Left
                    ' Knights need no scan: a black knight on any of the first four knight-table
                    ' entries for E1 returns False at once.
                    lSq = TABLE.Knight(E1, i)
                    lPc = Squares(lSq)
                    If lPc = BKnight Then Return False
                Next
                ' Black pawns capture downward with -7 and -9, as in the generator, so a pawn on
                ' D2 (11) or F2 (13) reaches E1 (4): 11 - 7 = 4 and 13 - 9 = 4.
                lPc = Squares(11) : If lPc = BPawn Then Return False 'D2 Pawn
                lPc = Squares(13) : If lPc = BPawn Then Return False 'F2 Pawn

                'F1 and G1
                For i = 7 To 13 'Rook Down
                    ' The same kinds of scan are repeated from F1 (5), the square the king
                    ' crosses, and G1 (6), where it lands.
                    lSq = TABLE.Rook(F1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BRook And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 7 To 13 'Rook Up
                    lSq = TABLE.Rook(G1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BRook And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                ' 0 To 4 from F1 and 0 To 5 from G1 read the first five and six entries of the
                ' first bishop block for those squares.
                For i = 0 To 4 'Bishop Down
                    lSq = TABLE.Bishop(F1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BBishop And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 5 'Bishop Up
                    lSq = TABLE.Bishop(G1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BBishop And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                ' The first four knight entries of F1 and the first three of G1 are checked for a
                ' black knight.
                For i = 0 To 3 'Knight Left
                    lSq = TABLE.Knight(F1, i)
                    lPc = Squares(lSq)
                    If lPc = BKnight Then Return False
                Next
                For i = 0 To 2 'Knight Up
                    lSq = TABLE.Knight(G1, i)
                    lPc = Squares(lSq)
                    If lPc = BKnight Then Return False
                Next
                ' G2 (14) touches both F1 and G1: a black pawn there reaches F1 with 14 - 9 = 5, a
                ' rook reaches G1 straight below it, and a bishop or queen reaches F1 diagonally.
                lPc = Squares(14) : If lPc = BBishop Or lPc = BQueen Or lPc = BPawn Or lPc = BRook Then Return False 'G2 no check
                lPc = Squares(11) : If lPc = BPawn Then Return False 'D2 no Pawn
                ' A black pawn on E2 (12) reaches F1 with 12 - 7 = 5.
                lPc = Squares(12) : If lPc = BPawn Then Return False 'E2 no Pawn
                ' A black bishop or queen on H3 is a separate single-square test; the scans from
                ' F1 and G1 do not reach it here. It reaches F1 only across an empty G2.
                lPc = Squares(23) : If Squares(14) = EmptySquare And (lPc = BBishop Or lPc = BQueen) Then Return False 'H3 no check
            Case 6
                'White Queen-Side Castle
                'E1
                For i = 7 To 13 'Rook Down
                    ' The queen side repeats the E1 tests of case 5 unchanged.
                    lSq = TABLE.Rook(E1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BRook And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 14 To 17 'Rook Up
                    lSq = TABLE.Rook(E1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BRook And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 3 'Bishop Down
                    lSq = TABLE.Bishop(E1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BBishop And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 7 To 9 'Bishop Up
                    lSq = TABLE.Bishop(E1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BBishop And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 2 'Rook Left
                    lSq = TABLE.Rook(E1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BRook And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 3 'Knight Left
                    lSq = TABLE.Knight(E1, i)
                    lPc = Squares(lSq)
                    If lPc = BKnight Then Return False
                Next
                lPc = Squares(11) : If lPc = BPawn Then Return False 'D2 Pawn
                lPc = Squares(13) : If lPc = BPawn Then Return False 'F2 Pawn

                'C1 and D1
                For i = 7 To 13 'Rook Down
                    ' The king crosses D1 (3) and lands on C1 (2), so the further scans start from
                    ' those two. B1 only has to be empty, which the generator checks before
                    ' calling.
                    lSq = TABLE.Rook(C1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BRook And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 7 To 13 'Rook Up
                    lSq = TABLE.Rook(D1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BRook And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                ' Bishop spans here are 7 To 11 from C1 and 7 To 10 from D1 in the second block,
                ' then 0 To 1 and 0 To 2 in the first.
                For i = 7 To 11 'Bishop Down
                    lSq = TABLE.Bishop(C1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BBishop And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 7 To 10 'Bishop Up
                    lSq = TABLE.Bishop(D1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BBishop And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 1 'Bishop Left
                    lSq = TABLE.Bishop(C1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BBishop And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 2 'Bishop Right
                    lSq = TABLE.Bishop(D1, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> BBishop And lPc <> BQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                ' The first four knight entries of both C1 and D1 are checked for a black knight.
                For i = 0 To 3 'Knight Left
                    lSq = TABLE.Knight(C1, i)
                    lPc = Squares(lSq)
                    If lPc = BKnight Then Return False
                Next
                For i = 0 To 3 'Knight Up
                    lSq = TABLE.Knight(D1, i)
                    lPc = Squares(lSq)
                    If lPc = BKnight Then Return False
                Next
                ' Square 9 is B2, 10 is C2 and 12 is E2: a pawn there attacks C1 or D1, the
                ' squares the king uses here. D2 is tested above.
                lPc = Squares(9) : If lPc = BPawn Then Return False 'B2 no Pawn
                ' C2 (10) minus 7 is 3, D1.
                lPc = Squares(10) : If lPc = BPawn Then Return False 'C2 no Pawn
                ' E2 (12) minus 9 is 3, D1.
                lPc = Squares(12) : If lPc = BPawn Then Return False 'E2 no Pawn
            ' Black's king side mirrors case 5 with white attackers. White pawns capture upward
            ' with +7 and +9, so D7 (51) and F7 (53) reach E8 (60): 51 + 9 and 53 + 7.
            Case 7
                ' Black King Side Castle
                'E8
                For i = 14 To 20 'Rook Down
                    lSq = TABLE.Rook(E8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WRook And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                ' Black's rook spans from E8 are 14 To 20 and 7 To 10, where White's from E1 were
                ' 7 To 13 and 14 To 17; the bishop spans and the 0 To 2 span match White's.
                For i = 7 To 10 'Rook Up
                    lSq = TABLE.Rook(E8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WRook And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 3 'Bishop Down
                    lSq = TABLE.Bishop(E8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WBishop And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 7 To 9 'Bishop Up
                    lSq = TABLE.Bishop(E8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WBishop And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 2 'Rook Left
                    lSq = TABLE.Rook(E8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WRook And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 3 'Knight Left
                    lSq = TABLE.Knight(E8, i)
                    lPc = Squares(lSq)
                    If lPc = WKnight Then Return False
                Next
                lPc = Squares(51) : If lPc = WPawn Then Return False 'D7 no Pawn
                lPc = Squares(53) : If lPc = WPawn Then Return False 'F7 no Pawn

                'F8 and G8
                For i = 14 To 20 'Rook Down
                    ' The scans are repeated from F8 (61), the square crossed, and G8 (62), the
                    ' landing square.
                    lSq = TABLE.Rook(F8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WRook And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 14 To 20 'Rook Down
                    lSq = TABLE.Rook(G8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WRook And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 4 'Bishop Down
                    lSq = TABLE.Bishop(F8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WBishop And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 5 'Bishop Down
                    lSq = TABLE.Bishop(G8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WBishop And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 3 'Knight Left
                    lSq = TABLE.Knight(F8, i)
                    lPc = Squares(lSq)
                    If lPc = WKnight Then Return False
                Next
                ' The first three knight entries of G8 are checked, as White checks three for G1.
                For i = 0 To 2 'Knight Down
                    lSq = TABLE.Knight(G8, i)
                    lPc = Squares(lSq)
                    If lPc = WKnight Then Return False
                Next
                ' G7 (54) mirrors G2: a white pawn there reaches F8 with 54 + 7 = 61 and H8 with
                ' 54 + 9 = 63, a rook reaches G8, and a bishop or queen reaches F8.
                lPc = Squares(54) : If lPc = WBishop Or lPc = WQueen Or lPc = WPawn Or lPc = WRook Then Return False 'G7 no check
                ' A white pawn on E7 (52) reaches F8 with 52 + 9 = 61.
                lPc = Squares(52) : If lPc = WPawn Then Return False 'E7 no Pawn
                lPc = Squares(51) : If lPc = WPawn Then Return False 'D7 no Pawn
                ' H6 (47) + 7 is 54 (G7) and 54 + 7 is 61 (F8), so a white bishop or queen on H6
                ' reaches F8 only across an empty G7.
                lPc = Squares(47) : If Squares(54) = EmptySquare And (lPc = WBishop Or lPc = WQueen) Then Return False 'H6 no check
            ' Black's queen side repeats the E8 tests and then scans from C8 (58) and D8 (59).
            Case 8
                'Black Queen-Side Castle
                'E8
                For i = 14 To 20 'Rook Down
                    lSq = TABLE.Rook(E8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WRook And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 7 To 10 'Rook Up
                    lSq = TABLE.Rook(E8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WRook And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 3 'Bishop Down
                    lSq = TABLE.Bishop(E8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WBishop And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 7 To 9 'Bishop Up
                    lSq = TABLE.Bishop(E8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WBishop And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 2 'Rook Left
                    lSq = TABLE.Rook(E8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WRook And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 3 'Knight Left
                    lSq = TABLE.Knight(E8, i)
                    lPc = Squares(lSq)
                    If lPc = WKnight Then Return False
                Next
                lPc = Squares(51) : If lPc = WPawn Then Return False 'D7 no Pawn
                lPc = Squares(53) : If lPc = WPawn Then Return False 'F7 no Pawn

                'C8 and D8
                For i = 14 To 20 'Rook Down
                    ' Rook spans from C8 and D8 are 14 To 20, the same span used from E8, F8 and
                    ' G8.
                    lSq = TABLE.Rook(C8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WRook And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 14 To 20 'Rook Down
                    lSq = TABLE.Rook(D8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WRook And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 7 To 11 'Bishop Down
                    lSq = TABLE.Bishop(C8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WBishop And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 7 To 10 'Bishop Down
                    lSq = TABLE.Bishop(D8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WBishop And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                ' 0 To 1 from C8 and 0 To 2 from D8 mirror White's spans from C1 and D1.
                For i = 0 To 1 'Bishop Left
                    lSq = TABLE.Bishop(C8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WBishop And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 2 'Bishop Right
                    lSq = TABLE.Bishop(D8, i)
                    lPc = Squares(lSq)
                    If Not lPc = EmptySquare Then
                        If lPc <> WBishop And lPc <> WQueen Then
                            Exit For
                        Else
                            Return False
                        End If
                    End If
                Next
                For i = 0 To 3 'Knight Left
                    lSq = TABLE.Knight(C8, i)
                    lPc = Squares(lSq)
                    If lPc = WKnight Then Return False
                Next
                For i = 0 To 3 'Knight Down
                    lSq = TABLE.Knight(D8, i)
                    lPc = Squares(lSq)
                    If lPc = WKnight Then Return False
                Next
                ' Square 49 is B7, 50 is C7 and 52 is E7, mirroring B2, C2 and E2 for White.
                lPc = Squares(49) : If lPc = WPawn Then Return False 'B7 no Pawn
                ' C7 (50) plus 9 is 59, D8.
                lPc = Squares(50) : If lPc = WPawn Then Return False 'C7 no Pawn
                ' E7 (52) plus 7 is 59, D8, the square the king crosses.
                lPc = Squares(52) : If lPc = WPawn Then Return False 'E7 no Pawn
        End Select
        ' Reaching here means no scan and no single-square test found a listed enemy piece.
        Return True
    End Function

    ' ## PRINTOUT BOARD
    Friend Shared Sub Print()
        ' Prints the board as text through ConsoleIO, rank 8 at the top and the a-file on the
        ' left, followed by the side to move.
        Dim i As Integer, j As Integer, tstr As String = Nothing, tP As Byte, lRank As Integer = 8
        ConsoleIO.SendCommand("----------------------------")
        ' i runs 63, 55, down to 7, and the inner loop covers i - 7 to i, so the first row is 56
        ' to 63 (A8 to H8) and the last is 0 to 7 (A1 to H1).
        For i = 63 To 0 Step -8
            ' tstr is reset for each rank. VB concatenation treats Nothing as an empty string, so
            ' += builds the row from scratch.
            tstr = Nothing
            For j = i - 7 To i
                tP = Squares(j)
                ' Each known code adds a three-character cell; a code matching no case adds
                ' nothing and leaves the row short.
                Select Case tP
                    Case EmptySquare
                        tstr += "-- "
                    Case WPawn
                        tstr += "wP "
                    Case WKnight
                        tstr += "wN "
                    Case WBishop
                        tstr += "wB "
                    Case WRook
                        tstr += "wR "
                    Case WQueen
                        tstr += "wQ "
                    Case WKing
                        tstr += "wK "
                    Case BPawn
                        tstr += "bP "
                    Case BKnight
                        tstr += "bN "
                    Case BBishop
                        tstr += "bB "
                    Case BRook
                        tstr += "bR "
                    Case BQueen
                        tstr += "bQ "
                    Case BKing
                        tstr += "bK "
                End Select
            Next
            ' lRank counts down from 8 in step with i, labelling each row with its rank.
            ConsoleIO.SendCommand(lRank & "| " & tstr & "|")
            lRank -= 1
        Next
        ConsoleIO.SendCommand("----------------------------")
        ' The footer places the file letters under the three-character cells.
        ConsoleIO.SendCommand("~~~a~~b~~c~~d~~e~~f~~g~~h~~~")
        If GAME.WhiteToMove Then
            ConsoleIO.SendCommand("white move")
        Else
            ConsoleIO.SendCommand("black move")
        End If
    End Sub

    ' ## DISPLAY LIST OF MOVES
    Friend Shared Sub ListMoves(ByVal tMoves() As ChessMove, ByVal tNm As Integer)
        Dim i As Integer
        ' Prints the first tNm entries, one per line, in array order; with tNm = 0 the loop runs
        ' from 0 to -1 and prints nothing.
        For i = 0 To tNm - 1
            ' MOVE.toSAN turns each record into text; entries past tNm are not read.
            ConsoleIO.SendCommand(MOVE.toSAN(tMoves(i)))
        Next
    End Sub
End Class
