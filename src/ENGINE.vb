' Picks and plays the engine's move by iterative deepening alpha-beta search over the shared BOARD
' and GAME state. Think sets the time budget with AllocTime, clears the heuristics and runs
' SearchRoot at depths 1 to MaxDepth. SearchRoot calls Search, which recurses with hash probes,
' extensions, null moves and razoring, and hands off to QSearch for captures once depth runs out.
' All search state lives in Shared fields: the triangular PV table, the killer and history tables,
' Ply, Nodes and the TimeExit flag that unwinds every level once the clock runs out. Every
' MakeMove is paired with an UnmakeMove and a matching Ply change, so each node sees its own
' position again before trying the next move.
Imports System.DateTime

Friend NotInheritable Class ENGINE

    Friend Const MaxDepth As Integer = 40
    Friend Const MaxPv As Integer = 99
    Private Const Max_Ply As Integer = 70

    ''' <summary>
    ''' Major and minor parts of the application's assembly version, joined with a dot.
    ''' </summary>
    Friend Shared Version As String = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor

    ''' <summary>
    ''' Triangular principal-variation table: row p holds the best line found from ply p, with its
    ''' first move in column p.
    ''' </summary>
    Friend Shared PV(MaxPv, MaxPv) As ChessMove
    ''' <summary>
    ''' One past the last filled column of each PV row; it equals the row index when that row's line
    ''' is empty.
    ''' </summary>
    Friend Shared PVlength(MaxPv)

    ' TIme Allocation
    Friend Shared MoveTime As Double
    ''' <summary>
    ''' Seconds added per move; AllocTime may add it to the share.
    ''' </summary>
    Friend Shared Inc As Double
    ''' <summary>
    ''' Remaining clock in seconds, read by AllocTime.
    ''' </summary>
    Friend Shared Time As Double
    ''' <summary>
    ''' 0 means sudden death; otherwise the number of moves until the next time control.
    ''' </summary>
    Friend Shared MovesToGo As Integer

    ' Game configuration
    Friend Shared ColorPlay As Boolean
    Friend Shared Ponder As Boolean
    ''' <summary>
    ''' When set, Think prints one line per completed iteration from depth 4 on.
    ''' </summary>
    Friend Shared Post As Boolean

    ''' <summary>
    ''' Seconds since Think started, refreshed after every iteration.
    ''' </summary>
    Friend Shared TimeUsed As Double

    ' Search Status Info
    Private Shared BestMove As ChessMove
    ''' <summary>
    ''' Index in the sorted root list of the move that last raised Alpha; RootOrderMoves gives that
    ''' index the top score at the next depth.
    ''' </summary>
    Private Shared BestInd As Integer
    Friend Shared BestScore As Integer
    ''' <summary>
    ''' Counts legal moves searched in Search and QSearch; it is reported in the Post line.
    ''' </summary>
    Private Shared Nodes As Integer
    ''' <summary>
    ''' Distance from the root, starting at 1; every MakeMove in the search is paired with Ply += 1,
    ''' and every UnmakeMove with Ply -= 1.
    ''' </summary>
    Friend Shared Ply As Integer
    Private Shared Depth As Integer
    ''' <summary>
    ''' Search start in seconds, taken from UtcNow ticks.
    ''' </summary>
    Private Shared Tstart As Double

    ''' <summary>
    ''' Bonus indexed by from-square and target-square, raised by Depth at each beta cutoff and
    ''' added to move scores in OrderMoves.
    ''' </summary>
    Private Shared HistoryH(63, 63) As Integer
    ''' <summary>
    ''' Latest quiet move that caused a beta cutoff at each ply; Killer2 holds the one it displaced.
    ''' </summary>
    Private Shared Killer1(MaxPv) As ChessMove
    Private Shared Killer2(MaxPv) As ChessMove
    Private Shared RootVal(MaxPv) As Integer

    ''' <summary>
    ''' Set by Search once MoveTime has passed; every Search level then returns, and Think stops
    ''' deepening.
    ''' </summary>
    Friend Shared TimeExit As Boolean
    ''' <summary>
    ''' Set by SearchRoot when exactly one legal root move exists, so Think stops after that depth.
    ''' </summary>
    Private Shared OnlyMove As Boolean

    ''' <summary>
    ''' Bound for the alpha-beta windows; mate scores are Infinity minus the ply, so they lie beyond
    ''' Infinity - Max_Ply = 99930.
    ''' </summary>
    Friend Shared Infinity As Integer = 100000

    ''' <summary>
    ''' Score for repetitions and stalemate, also returned by Search when time runs out.
    ''' </summary>
    Private Shared Draw As Integer = -10
    ''' <summary>
    ''' Extra depth taken off the null-move search.
    ''' </summary>
    Friend Shared Null_Red As Integer = 2
    ''' <summary>
    ''' Smallest remaining depth at which a null move is tried.
    ''' </summary>
    Private Shared Null_Depth As Integer = 2

    'Razoring Margins
    Private Shared R_Margin As Integer = 900

#Region "Control"

    ''' <summary>
    ''' Runs iterative deepening and plays the best move of the last completed depth on the board,
    ''' in the game record and on the console. In force mode it does nothing.
    ''' </summary>
    Friend Shared Sub Think()
        If GAME.ForceMode Then
            Exit Sub
        End If

        ' Per-search state is reset; ReDim reallocates the history, PV and root tables, which
        ' zeroes them.
        Nodes = 0
        BestInd = 0

        BestScore = -Infinity
        ReDim HistoryH(63, 63)

        ReDim PV(MaxPv, MaxPv)
        ReDim RootVal(MaxPv)

        Dim Mst As String

        ' RootEPD maps each root move in SAN to the hash of the position after it; it is cleared
        ' because a new position has new root moves.
        STARTSUB.RootEPD.Clear()
        ' Search measures MoveTime against this start time.
        Tstart = UtcNow.Ticks / TimeSpan.TicksPerSecond

        MoveTime = AllocTime()

        EVAL.Init()

        Dim EP As Byte

        ' Killers from an earlier search would refer to another position.
        For nloop As Integer = 0 To MaxPv
            Killer1(nloop) = MOVE.Empty
            Killer2(nloop) = MOVE.Empty
        Next

        OnlyMove = False
        TimeExit = False

        ' The root is ply 1, so PV row 1 holds the line to be played.
        Ply = 1
        ' The en passant square at the start is saved so it can be put back after each iteration.
        If BOARD.EP <> 0 Then EP = BOARD.EP

        Dim dep As Integer
        For dep = 1 To MaxDepth

            Dim Score As Integer = SearchRoot(-Infinity, Infinity, dep)
            If BOARD.EP <> 0 Then BOARD.EP = EP

            TimeUsed = UtcNow.Ticks / TimeSpan.TicksPerSecond - Tstart

            If TimeExit = False Or dep = 1 Then

                ' Only a completed iteration updates BestScore and BestMove, so a timed-out depth
                ' leaves the previous depth's score and move. The first depth has no previous one, and
                ' its root loop always scores a legal move before time can stop it.
                BestScore = Score
                BestMove = PV(1, 1)
                'ENGINE Post

                If dep > 3 And Post Then

                    Dim StrPv As String = Nothing
                    Dim pvl As Integer

                    For pvl = 1 To ENGINE.PVlength(1) - 1
                        StrPv = StrPv & " " & MOVE.toSAN(ENGINE.PV(1, pvl))
                    Next

                    Dim Cmd As String = dep.ToString & " " & BestScore.ToString & " " & (CInt(TimeUsed) * 100).ToString & " " & Nodes.ToString
                    Call ConsoleIO.SendCommand(Cmd & StrPv)

                End If


            End If


            ' Killers are also cleared between depths, so each iteration builds its own.
            For nloop As Integer = 0 To MaxPv
                Killer1(nloop) = MOVE.Empty
                Killer2(nloop) = MOVE.Empty
            Next

            ' With a single legal move, a deeper search cannot change the choice.
            If OnlyMove = True Then
                OnlyMove = False
                Exit For
            End If

            ' A score above 99930 is a forced mate for the engine, so deepening stops. From depth
            ' 5 on, a score below -1000 makes the engine resign for the color that ColorPlay
            ' names, and it returns without playing a move.
            If BestScore > Infinity - Max_Ply Then
                Exit For
            ElseIf BestScore < -1000 And dep > 4 Then


                If ENGINE.ColorPlay = True Then
                    Call ConsoleIO.SendCommand("0-1 {White Resigns}")
                Else
                    Call ConsoleIO.SendCommand("1-0 {Black Resigns}")
                End If

                Exit Sub

            End If

            If TimeExit = True Then Exit For


        Next

        ' SAN is taken before PlayMove, while the board still shows the position the move was
        ' generated from.
        Mst = MOVE.toSAN(BestMove)
        BOARD.PlayMove(BestMove)

        GAME.MoveAdd(BestMove)
        ' Counting the new position in BoardHistory makes later root searches score a return to it
        ' as Draw.
        STARTSUB.HashKey = HTABLE.ZobristKey()
        STARTSUB.BoardHistory(STARTSUB.HashKey) += 1

        Call ConsoleIO.SendCommand("move " & Mst)

    End Sub

    ''' <summary>
    ''' Sudden death above 60 s: 600 s gives 600/40 = 15 s, and 1200 s gives 1200/30 = 40 s.
    ''' Increment is added only if at least 1 s would remain. With MovesToGo 20 and 300 s: 300/20 -
    ''' 1 = 14 s, but never less than half the share: 15 s for 20 moves gives 0.375 s. One move to
    ''' go spends all of Time.
    ''' </summary>
    Private Shared Function AllocTime() As Double
        Dim Atime As Double
        ' The default share is a thirtieth of the clock.
        Dim MovesLeft As Integer = 30, myInc As Double = Inc

        If MovesToGo = 0 Then

            If Time > 60 Then

                If Time < 900 Then MovesLeft = 40
                Atime = Time / MovesLeft

                ' A large share with an increment above 5 s uses only half of it: Inc 7.5 rounds
                ' with CLng to 8, then 8 \ 2 = 4.
                If Atime > 30 And myInc > 5 Then myInc = CLng(myInc) \ 2

                'buffer(1sec)
                If Time - Atime - myInc > 1 Then Atime += myInc

            Else 'Time<60 Sec
                ' At 60 s or less, the share is a flat 1 s. With Time 30 and Inc 2, 30 - 1 - 2 =
                ' 27 > 1, so the result is 3 s.
                Atime = 1
                If Time - Atime - myInc > 1 Then Atime += myInc
            End If
        ElseIf MovesToGo = 1 Then
            Atime = Time
        Else
            Atime = Math.Max(Time / MovesToGo - 1, Time / MovesToGo / 2)
        End If

        Return Atime

    End Function

#End Region

    ' Search Functin ******
    Public Shared Function SearchRoot(ByVal Alpha As Integer, ByVal Beta As Integer, ByVal Depth As Integer) As Integer
        ' Searches every legal root move and returns the best score from the side to move's view;
        ' it fills PV row 1, BestInd and OnlyMove for Think.
        Dim I As Integer, STmove As String, cmove As ChessMove
        Dim Pvl As Integer, Pvlegal As Boolean
        Dim Score As Integer

        Dim Moves(79) As ChessMove

        ' When the side to move is in check at the root, the search goes one ply deeper.
        If IsCheck() Then Depth += 1

        ' Row 1's line starts empty and grows only when a legal move raises Alpha.
        PVlength(Ply) = Ply
        Dim RootMoves As Integer
        Call BOARD.GenerateMoves(Moves, RootMoves)
        RootOrderMoves(Moves, RootMoves, BestInd)

        Dim legalmove As Integer

        For I = 0 To RootMoves - 1
            cmove = Moves(I)


            BOARD.MakeMove(cmove)


            Ply += 1
            Pvlegal = False

            If CheckLegal() Then
                Pvlegal = True
                STmove = MOVE.toSAN(cmove)

                ' The hash of the position after each root move is computed once per search and
                ' reused by later depths.
                If STARTSUB.RootEPD.ContainsKey(STmove) = False Then
                    STARTSUB.HashKey = HTABLE.ZobristKey()
                    STARTSUB.RootEPD(STmove) = STARTSUB.HashKey
                End If

                ' If the position after this move has already occurred in the game, it scores Draw
                ' without being searched.
                If STARTSUB.BoardHistory(STARTSUB.RootEPD(STmove)) >= 1 Then
                    Score = Draw

                ElseIf I = 1 Then
                    Score = -Search(-Beta, -Alpha, Depth - 1, True, cmove)
                Else
                    ' The other moves first get a zero-width window at Alpha; a move that beats it
                    ' is searched again with the full window for an exact score.
                    Score = -Search(-Alpha - 1, -Alpha, Depth - 1, True, cmove)
                    If Score > Alpha Then
                        Score = -Search(-Beta, -Alpha, Depth - 1, True, cmove)
                    End If
                End If

                legalmove += 1

            End If
            ' Ply and board are restored before the PV update, so PV(Ply, ...) below addresses row
            ' 1.
            Ply -= 1
            Call BOARD.UnmakeMove(cmove)


            ' Triangular PV update. For example, if child row 2 holds moves in columns 2 to 4 with
            ' PVlength(2) = 5, row 1 gets this move in column 1, those moves in columns 2 to 4,
            ' and PVlength(1) = 5.
            If Score > Alpha Then
                If Pvlegal Then
                    Alpha = Score
                    PV(Ply, Ply) = cmove
                    For Pvl = Ply + 1 To PVlength(Ply + 1) - 1
                        PV(Ply, Pvl) = PV(Ply + 1, Pvl)
                    Next
                    PVlength(Ply) = PVlength(Ply + 1)

                    BestInd = I
                End If
            End If

            ' Once time is up, the loop ends, but only after at least one legal move has been
            ' searched.
            If TimeExit And legalmove > 0 Then

                Exit For
            End If

        Next

        If legalmove = 1 And TimeExit = False Then
            OnlyMove = True
        End If

        Return Alpha

    End Function

    ''' <summary>
    ''' Negamax alpha-beta search at the current Ply. It returns a score from the side to move's
    ''' view: Beta on a fail-high, otherwise Alpha. cmove is the move that led here, and Do_Null
    ''' False forbids a null move at this node.
    ''' </summary>
    Friend Shared Function Search(ByVal Alpha As Integer, ByVal Beta As Integer, ByVal Depth As Integer, ByVal Do_Null As Boolean, ByVal cmove As ChessMove) As Integer
        Dim I As Integer
        Dim Score As Integer, Legal As Boolean

        Dim Val As Integer
        Dim HFlag As Byte
        Dim tmove, Bmove As ChessMove
        Dim Moves(79) As ChessMove

        ' check time
        If ((Nodes And 4096) = 0) Then
            If MoveTime - (UtcNow.Ticks / TimeSpan.TicksPerSecond - Tstart) < 0 Then
                TimeExit = True
                Return Draw
            End If
        End If

        ' The line from this ply starts empty, also when only captures are searched below.
        PVlength(Ply) = Ply

        ' Quiescence takes over at the horizon.
        If Depth <= 0 Then Return QSearch(Alpha, Beta)

        ' Hash table
        Val = HTABLE.CheckHash(Alpha, Beta, Depth, HFlag, Bmove)

        ' NO_INFO means no usable entry. HASH_LOWER and HASH_UPPER return the stored value.
        ' HASH_NULL only forbids the null move here. HASH_EXACT returns unless the value is a
        ' mate-range score.
        Select Case HFlag
            Case HashFlag.NO_INFO

            Case HashFlag.HASH_EXACT
                ' A mate-range value is shifted by Ply and not returned, so the node is searched
                ' anyway.
                If Val >= 99930 Then
                    Val -= Ply
                ElseIf Val <= -99930 Then
                    Val += Ply
                Else
                    Return Val
                End If
            Case HashFlag.HASH_LOWER : Return Val
            Case HashFlag.HASH_UPPER : Return Val
            Case HashFlag.HASH_NULL : Do_Null = False
        End Select

        Dim Num_Moves As Integer
        Dim Bestval As Integer = Alpha
        ' Saved so the null move can clear en passant and then restore it.
        Dim OldEP As Byte = BOARD.EP

        ' Role of Extension
        If prank7(cmove) Then Depth += 1
        ' A pawn that cmove placed one step before promotion has already extended the depth by
        ' one. Being in check adds another ply and rules out the null move.
        If IsCheck() Then
            Depth += 1
        Else
            'Do Null Move
            If (Do_Null And Depth >= Null_Depth And BOARD.NumberPieces > 5) Then

                ' Null move: the side to move passes, Ply advances and en passant is cleared. A
                ' zero-width search around Beta then runs at Depth - 1 - Null_Red, so depth 5
                ' gives 2. Do_Null False in that search stops two passes in a row, and no null
                ' move is tried when NumberPieces is 5 or fewer.
                GAME.WhiteToMove = Not GAME.WhiteToMove
                Ply += 1

                BOARD.EP = 0

                Val = -Search(-Beta, -Beta + 1, Depth - 1 - ENGINE.Null_Red, False, cmove)

                GAME.WhiteToMove = Not GAME.WhiteToMove
                BOARD.EP = OldEP
                Ply -= 1

                ' If passing still reaches Beta, the node fails high. If passing gets the side
                ' mated, the threat extends the search by one ply.
                If Val >= Beta Then
                    Return Beta
                ElseIf Val < -99930 Then
                    'MMATE
                    Depth += 1
                End If

            End If
        End If

        ' Razoring
        If Depth = 2 Then

            ' At depth 2, a static score more than 900 below Alpha cuts the depth to 1, so the
            ' children go straight to QSearch. For example, Position 100 and Alpha 1100 give 1000
            ' < 1100.
            If EVAL.Position + R_Margin < Alpha Then
                Depth = 1
            End If

        End If

        Call BOARD.GenerateMoves(Moves, Num_Moves)
        ' Bmove from the hash probe is ordered first.
        OrderMoves(Moves, Num_Moves, Bmove)

        For I = 0 To Num_Moves - 1
            tmove = Moves(I)
            BOARD.MakeMove(tmove)

            Ply += 1
            ' Make move and check legality

            If CheckLegal() Then
                Nodes += 1
                Legal = True

                Score = -Search(-Beta, -Alpha, Depth - 1, True, tmove)

            End If
            Ply -= 1
            Call BOARD.UnmakeMove(tmove)


            'search end before all branches seached
            If TimeExit Then
                ' Returning here skips the hash store, so a partial result is never stored.
                Return Draw
            End If

            If Score > Alpha Then
                ' legal move and CheckLegal exixt
                If Legal Then

                    If ((Score >= Beta)) Then

                        ' Only quiet moves become killers at this ply; the older killer moves to
                        ' the second slot.
                        If tmove.Capture = 0 Then
                            Killer2(Ply) = Killer1(Ply)
                            Killer1(Ply) = tmove

                        End If

                        ' History gains Depth, so cutoffs far from the leaves weigh more. The hash
                        ' gets a lower bound with this move.
                        HistoryH(tmove.From, tmove.Target) += Depth
                        Call HTABLE.StoreHash(Depth, HTABLE.ZobristKey(), Score, HashFlag.HASH_LOWER, tmove)

                        Return Beta

                    End If


                    Alpha = Score
                    ' Same triangular copy as in SearchRoot, from the child row into this ply's
                    ' row.
                    PV(Ply, Ply) = tmove

                    'Copy Sub Branchs Moves
                    For pvl As Integer = Ply + 1 To PVlength(Ply + 1) - 1
                        PV(Ply, pvl) = PV(Ply + 1, pvl)
                    Next
                    PVlength(Ply) = PVlength(Ply + 1)


                End If
            End If
        Next

        ' No legal move means mate or stalemate. Mate scores Ply - Infinity, for example -99997 at
        ' ply 3, so a later mate scores higher for the loser and an earlier one higher for the
        ' winner. Stalemate scores Draw.
        If Legal = False Then

            If IsCheck() Then
                Return Ply - Infinity
            Else
                Return Draw
            End If

        End If

        'Transposition table
        If Alpha > Bestval Then
            ' Bestval holds the Alpha this node was entered with. An improved Alpha stores the PV
            ' move as HASH_EXACT, otherwise HASH_UPPER with an empty move. Beta cutoffs stored
            ' HASH_LOWER earlier.
            Call HTABLE.StoreHash(Depth, HTABLE.ZobristKey(), Alpha, HashFlag.HASH_EXACT, PV(Ply, Ply))
        Else
            Call HTABLE.StoreHash(Depth, HTABLE.ZobristKey(), Alpha, HashFlag.HASH_UPPER, MOVE.Empty)
        End If

        Return Alpha

    End Function

    ''' <summary>
    ''' Captures-only fail-hard search from the current Ply. The static score stands for the option
    ''' of making no capture.
    ''' </summary>
    Friend Shared Function QSearch(ByVal Alpha As Integer, ByVal Beta As Integer) As Integer
        Dim I As Integer
        Dim tmove As ChessMove

        Dim Moves(79) As ChessMove, Num_Capts As Integer
        Dim Legal As Boolean, Score As Integer

        Dim BestVal As Integer = EVAL.Position

        If BestVal > Alpha Then Alpha = BestVal
        If BestVal >= Beta Then Return Beta
        ' At ply 69 (Max_Ply - 1) it stops with the static bound.
        If Ply >= Max_Ply - 1 Then Return Alpha

        BOARD.GenerateCaptures(Moves, Num_Capts)
        QOrderMoves(Moves, Num_Capts)

        For I = 0 To Num_Capts - 1

            Legal = False
            tmove = Moves(I)
            BOARD.MakeMove(tmove)

            Ply += 1
            ' check legality
            If CheckLegal() Then
                Nodes += 1
                Legal = True
                ' Each legal capture is searched with the window negated and swapped.
                Score = -QSearch(-Beta, -Alpha)
            End If
            Ply -= 1
            Call BOARD.UnmakeMove(tmove)

            If Score > Alpha Then

                If Legal Then
                    Alpha = Score
                    If Score >= Beta Then
                        Return Beta
                    End If
                End If
            End If
        Next

        Return Alpha
    End Function

#Region "Orderings"

    ''' <summary>
    ''' Scores root moves: captures get victim value minus attacker value, quiet moves get -500, and
    ''' the entry at index BestInd gets Infinity. The list is then sorted in place, highest score
    ''' first.
    ''' </summary>
    Public Shared Sub RootOrderMoves(ByRef tMoves() As ChessMove, ByRef Nm As Integer, ByVal BestInd As Integer)
        Dim From, Capture As Byte, I As Integer
        Dim Score(Nm) As Integer

        For I = 0 To Nm - 1

            From = tMoves(I).From
            Capture = tMoves(I).Capture

            If Capture <> 0 Then
                Score(I) = BOARD.PieceValues(Capture) - BOARD.PieceValues(BOARD.Squares(From))
            Else
                Score(I) = -500
            End If
        Next

        Score(BestInd) = Infinity

        Call ENGINE.QSortMoves(tMoves, Score, 0, Nm - 1)

    End Sub

    ''' <summary>
    ''' Scores moves for Search. Captures get victim minus attacker plus 1800, and quiet moves start
    ''' at 0. A move that matches HashMove by From, Target and Type gets Infinity added. Every other
    ''' move adds HistoryH, plus 1000 if it matches Killer1 or 500 if it matches Killer2 at the
    ''' current Ply. The list is sorted highest first.
    ''' </summary>
    Public Shared Sub OrderMoves(ByRef tMoves() As ChessMove, ByRef Nm As Integer, ByRef HashMove As ChessMove)
        Dim From, Capture, Targ, Tp As Byte, I As Integer
        Dim Score(Nm) As Integer

        For I = 0 To Nm - 1
            From = tMoves(I).From
            Targ = tMoves(I).Target
            Tp = tMoves(I).Type

            'MVV-LVA
            Capture = tMoves(I).Capture
            If Capture <> 0 Then
                Score(I) = BOARD.PieceValues(Capture) - BOARD.PieceValues(BOARD.Squares(From)) + 1800
            Else
                Score(I) = 0
            End If

            ' Hash Table Search;
            If From = HashMove.From AndAlso Targ = HashMove.Target AndAlso Tp = HashMove.Type Then
                Score(I) += Infinity
            Else

                'Killer and History Heuristics
                Score(I) += HistoryH(From, Targ)

                If From = Killer1(Ply).From AndAlso Targ = Killer1(Ply).Target AndAlso Tp = Killer1(Ply).Type Then
                    Score(I) += 1000
                ElseIf From = Killer2(Ply).From AndAlso Targ = Killer2(Ply).Target AndAlso Tp = Killer2(Ply).Type Then
                    Score(I) += 500
                End If

            End If
        Next

        Call ENGINE.QSortMoves(tMoves, Score, 0, Nm - 1)
    End Sub

    ''' <summary>
    ''' Orders captures for QSearch by victim value minus attacker value only.
    ''' </summary>
    Public Shared Sub QOrderMoves(ByRef tMoves() As ChessMove, ByRef Nm As Integer)
        Dim From, Capture As Byte, I As Integer
        Dim Score(Nm) As Integer

        For I = 0 To Nm - 1
            From = tMoves(I).From

            Capture = tMoves(I).Capture
            Score(I) = BOARD.PieceValues(Capture) - BOARD.PieceValues(BOARD.Squares(From))
        Next

        Call ENGINE.QSortMoves(tMoves, Score, 0, Nm - 1)
    End Sub

    ''' <summary>
    ''' Quicksort of the range iStart to iEnd into descending Values, moving each ChessMove together
    ''' with its score. A range of one element or none ends the recursion.
    ''' </summary>
    Public Shared Sub QSortMoves(ByRef Moves() As ChessMove, ByRef Values() As Integer, ByVal iStart As Integer, ByVal iEnd As Integer)
        If iEnd > iStart Then
            Dim Left As Integer = iStart
            Dim right As Integer = iEnd

            Dim Pivot As Integer = Values((Left + right) \ 2)

            Do While (Left <= right)

                ' Values equal to the middle pivot stop both scans, which keeps Left and right
                ' inside the range.
                While Values(Left) > Pivot
                    Left += 1
                End While

                While Values(right) < Pivot
                    right -= 1
                End While

                If Left <= right Then
                    Dim tempValue As Integer = Values(Left)
                    Values(Left) = Values(right)
                    Values(right) = tempValue

                    Dim tempMove As ChessMove = Moves(Left)
                    Moves(Left) = Moves(right)
                    Moves(right) = tempMove

                    Left += 1
                    right -= 1
                End If

            Loop

            Call ENGINE.QSortMoves(Moves, Values, Left, iEnd)
            Call ENGINE.QSortMoves(Moves, Values, iStart, right)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' IsAttacked(Color.White) tests the white king, IsAttacked(Color.Black) the black king.
    ''' </summary>
    Friend Shared Function IsCheck() As Boolean
        ' Tests the king of the side to move.
        If GAME.WhiteToMove Then
            Return IsAttacked(Color.White) 'black attacks the white king

        Else
            Return IsAttacked(Color.Black)
        End If
    End Function

    ''' <summary>
    ''' Each ray in TABLE holds up to 7 squares ending with EndTable, in blocks 0-6, 7-13, 14-20
    ''' and 21-27. A slider scan stops at the first occupied square.
    ''' </summary>
    Public Shared Function IsAttacked(ByVal KingColor As Color) As Boolean
        Dim I As Integer
        Dim Targ As Byte, Pie As Byte

        'the white king, attacked by black
        If KingColor = Color.White Then

            'Knight
            For I = 0 To 7
                ' Knight squares around the king; a black knight on one of them gives check.
                Targ = TABLE.Knight(BOARD.WkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.BKnight Then Return True
            Next
            'Rook
            For I = 0 To 6
                ' Along each rank and file ray, the first occupied square decides: a black rook or
                ' queen attacks, and any other piece blocks.
                Targ = TABLE.Rook(BOARD.WkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.BRook Or Pie = BOARD.BQueen Then Return True Else Exit For
                End If
            Next
            For I = 7 To 13
                Targ = TABLE.Rook(BOARD.WkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.BRook Or Pie = BOARD.BQueen Then Return True Else Exit For
                End If
            Next
            For I = 14 To 20
                Targ = TABLE.Rook(BOARD.WkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.BRook Or Pie = BOARD.BQueen Then Return True Else Exit For
                End If
            Next
            For I = 21 To 27
                Targ = TABLE.Rook(BOARD.WkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.BRook Or Pie = BOARD.BQueen Then Return True Else Exit For
                End If
            Next

            'Bishop
            For I = 0 To 6
                ' Same scan on the diagonals, with a black bishop or queen as the attacker.
                Targ = TABLE.Bishop(BOARD.WkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.BBishop Or Pie = BOARD.BQueen Then Return True Else Exit For
                End If
            Next
            For I = 7 To 13
                Targ = TABLE.Bishop(BOARD.WkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.BBishop Or Pie = BOARD.BQueen Then Return True Else Exit For
                End If
            Next
            For I = 14 To 20
                Targ = TABLE.Bishop(BOARD.WkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.BBishop Or Pie = BOARD.BQueen Then Return True Else Exit For
                End If
            Next
            For I = 21 To 27
                Targ = TABLE.Bishop(BOARD.WkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.BBishop Or Pie = BOARD.BQueen Then Return True Else Exit For
                End If
            Next
            'King
            For I = 0 To 7
                ' A black king on a neighboring square also counts as an attack.
                Targ = TABLE.King(BOARD.WkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.BKing Then Return True
            Next
            'Pawn
            If BOARD.WkingLoc < 48 Then
                If BOARD.PieceFile(BOARD.WkingLoc) = 1 Then
                    If BOARD.Squares(BOARD.WkingLoc + 9) = BOARD.BPawn Then Return True
                ElseIf BOARD.PieceFile(BOARD.WkingLoc) = 8 Then
                    If BOARD.Squares(BOARD.WkingLoc + 7) = BOARD.BPawn Then Return True
                Else
                    If BOARD.Squares(BOARD.WkingLoc + 9) = BOARD.BPawn Then Return True
                    If BOARD.Squares(BOARD.WkingLoc + 7) = BOARD.BPawn Then Return True
                End If
            End If

            Return False
        Else 'black attack

            ' Knights
            For I = 0 To 7
                ' Mirror of the white branch: white pieces attacking the black king.
                Targ = TABLE.Knight(BOARD.BkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.WKnight Then Return True
            Next
            ' Rooks + Queens
            For I = 0 To 6
                Targ = TABLE.Rook(BOARD.BkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.WRook Or Pie = BOARD.WQueen Then Return True Else Exit For
                End If
            Next
            For I = 7 To 13
                Targ = TABLE.Rook(BOARD.BkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.WRook Or Pie = BOARD.WQueen Then Return True Else Exit For
                End If
            Next
            For I = 14 To 20
                Targ = TABLE.Rook(BOARD.BkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.WRook Or Pie = BOARD.WQueen Then Return True Else Exit For
                End If
            Next
            For I = 21 To 27
                Targ = TABLE.Rook(BOARD.BkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.WRook Or Pie = BOARD.WQueen Then Return True Else Exit For
                End If
            Next

            ' Bishops + Queens
            For I = 0 To 6
                Targ = TABLE.Bishop(BOARD.BkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.WBishop Or Pie = BOARD.WQueen Then Return True Else Exit For
                End If
            Next
            For I = 7 To 13
                Targ = TABLE.Bishop(BOARD.BkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.WBishop Or Pie = BOARD.WQueen Then Return True Else Exit For
                End If
            Next
            For I = 14 To 20
                Targ = TABLE.Bishop(BOARD.BkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.WBishop Or Pie = BOARD.WQueen Then Return True Else Exit For
                End If
            Next
            For I = 21 To 27
                Targ = TABLE.Bishop(BOARD.BkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.EmptySquare Then
                Else
                    If Pie = BOARD.WBishop Or Pie = BOARD.WQueen Then Return True Else Exit For
                End If
            Next

            ' Kings
            For I = 0 To 7
                Targ = TABLE.King(BOARD.BkingLoc, I)
                If Targ = TABLE.EndTable Then Exit For
                Pie = BOARD.Squares(Targ)
                If Pie = BOARD.WKing Then Return True
            Next

            ' Pawns
            If BOARD.BkingLoc > 15 Then
                If BOARD.PieceFile(BOARD.BkingLoc) = 1 Then
                    If BOARD.Squares(BOARD.BkingLoc - 7) = BOARD.WPawn Then Return True
                ElseIf BOARD.PieceFile(BOARD.BkingLoc) = 8 Then
                    If BOARD.Squares(BOARD.BkingLoc - 9) = BOARD.WPawn Then Return True
                Else
                    If BOARD.Squares(BOARD.BkingLoc - 9) = BOARD.WPawn Then Return True
                    If BOARD.Squares(BOARD.BkingLoc - 7) = BOARD.WPawn Then Return True
                End If
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Tests the king of the side not to move. Search, QSearch and SearchRoot call it right after
    ''' MakeMove and skip the move when it returns False.
    ''' </summary>
    Friend Shared Function CheckLegal() As Boolean
        'move did not include king being in check

        If Not GAME.WhiteToMove Then

            If IsAttacked(Color.White) Then Return False

        Else

            If IsAttacked(Color.Black) Then Return False

        End If

        Return True
    End Function

    ''' <summary>
    ''' True when a pawn stands on the move's target on rank 7 for White or rank 2 for Black. Search
    ''' calls it after cmove has been made, so the board shows that pawn.
    ''' </summary>
    Friend Shared Function prank7(ByRef tmove As ChessMove) As Boolean
        If BOARD.Squares(tmove.Target) = BOARD.WPawn Then
            If BOARD.PieceRank(tmove.Target) = 7 Then
                Return True
            End If
        ElseIf BOARD.Squares(tmove.Target) = BOARD.BPawn Then
            If BOARD.PieceRank(tmove.Target) = 2 Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' True only when both moves capture and their Capture values match; every other case reaches
    ''' End Function and returns False.
    ''' </summary>
    Friend Shared Function Recapture(ByRef tmove As ChessMove, ByRef cmove As ChessMove) As Boolean

        'Create a Recapture Extension
        If tmove.Capture = 0 Then Return False
        If cmove.Capture = 0 Then Return False

        If tmove.Capture = cmove.Capture Then Return True

    End Function

    ''' <summary>
    ''' Times the generator alone from the current position. It counts generated moves until the
    ''' total passes 80 million, then prints the count, the seconds taken and the moves per second.
    ''' </summary>
    Friend Shared Sub Perft()
        Dim CTt, CTs As Double, Tmoves As Integer = 0
        Dim Moves(79) As ChessMove
        Dim NumMoves As Integer
        ConsoleIO.SendCommand("Generate 80.000.000 Moves...")

        GAME.WhiteToMove = True
        CTs = Date.Now.TimeOfDay.TotalMilliseconds
        Do
            Call BOARD.GenerateMoves(Moves, NumMoves)
            Tmoves += NumMoves
        Loop Until Tmoves > 80000000
        CTt = Date.Now.TimeOfDay.TotalMilliseconds

        ConsoleIO.SendCommand(Tmoves & " Moves In " & (CTt - CTs) / 1000 & " Second")
        ConsoleIO.SendCommand(CLng(Tmoves / ((CTt - CTs) / 1000)) & " Moves In 1 Sec.")

    End Sub

    ''' <summary>
    ''' Same timing, but each generated move is also made and unmade, counting one per pair.
    ''' </summary>
    Friend Shared Sub Perftm()
        Dim CTt, CTs As Double, Tmoves As Integer = 0
        Dim n As Integer
        Dim Moves(99) As ChessMove, Num_Moves As Integer

        ConsoleIO.SendCommand("Generate 80.000.000 Moves...")

        GAME.WhiteToMove = True
        CTs = Date.Now.TimeOfDay.TotalMilliseconds
        Do
            Call BOARD.GenerateMoves(Moves, Num_Moves)

            For n = 0 To Num_Moves - 1
                BOARD.MakeMove(Moves(n))
                BOARD.UnmakeMove(Moves(n))

                Tmoves += 1
            Next
        Loop Until Tmoves > 80000000
        CTt = Date.Now.TimeOfDay.TotalMilliseconds
        ConsoleIO.SendCommand(Tmoves & " Moves In " & (CTt - CTs) / 1000 & " Second")
        ConsoleIO.SendCommand(CLng(Tmoves / ((CTt - CTs) / 1000)) & " Moves In 1 Sec.")
    End Sub

End Class
