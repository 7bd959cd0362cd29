''' <summary>
''' The engine's commands, each tested through the running engine as xboard drives it.
''' </summary>
Public Class CommandTests
    ''' <summary>
    ''' Moves are printed in the coordinate notation of MOVE.toSAN: the from-square, the target
    ''' square and a promotion letter only for promotions. The anchors require the line to hold
    ''' nothing but "move " and the move.
    ''' </summary>
    Private Const MovePattern As String = "^move [a-h][1-8][a-h][1-8][qrbn]?$"
    ''' <summary>
    ''' Board rows print the rank digit, then one cell per file from a to h, each a color letter and
    ''' a piece letter, with "--" for an empty square.
    ''' </summary>
    Private Const StartRank8 As String = "8| bR bN bB bQ bK bB bN bR |"
    Private Const StartRank2 As String = "2| wP wP wP wP wP wP wP wP |"

    <Fact>
    Public Sub StartPrintsTheBanner()
        Using E As New EngineProcess()
            Dim Out = E.ReadUntil("press `help`")
            ' Out(0) is the first line the engine prints at start.
            Assert.Matches("^NorroNia by John Smith WB version \d+\.\d+$", Out(0))
        End Using
    End Sub

    <Fact>
    Public Sub HandshakeAnswersTheFeatures()
        Using E As New EngineProcess()
            E.Send("xboard", "protover 2")
            ' ReadUntil stops at the myname line, so these features count only if the engine
            ' prints them before it.
            Dim Out = E.ReadUntil("feature myname=NorroNia")
            Assert.Contains("feature setboard=1", Out)
            Assert.Contains("feature usermove=1", Out)
            Assert.Contains("feature sigint=0", Out)
            Assert.Contains("feature done=1", Out)
        End Using
    End Sub

    <Fact>
    Public Sub NewGameBringsBackTheStartPosition()
        Using E As New EngineProcess()
            ' Force keeps the engine from answering the two moves. "new" goes through
            ' GAME.NewGame, which reloads the start FEN and clears force mode.
            E.Send("force", "usermove e2e4", "usermove e7e5", "new")
            Dim Out = E.Board()
            Assert.Contains(StartRank8, Out)
            Assert.Contains(StartRank2, Out)
            Assert.Equal("white move", Out.Last())
        End Using
    End Sub

    <Fact>
    Public Sub GoPlaysAMoveWithinTheTime()
        Using E As New EngineProcess()
            E.Send("st 1", "go")
            Dim Played = E.ReadUntil("move ", 5).Last()
            Assert.Matches(MovePattern, Played)
            Dim Out = E.Board()
            Assert.Equal("black move", Out.Last())
            ' Every legal first move for White puts a white piece on rank 3 or 4: a pawn lands on
            ' rank 3 or 4, and a knight lands on rank 3.
            Assert.Contains(Out, Function(l) (l.StartsWith("3|") OrElse l.StartsWith("4|")) AndAlso l.Contains("w"))
        End Using
    End Sub

    <Fact>
    Public Sub PostPrintsThinkingLinesFromDepthFour()
        Using E As New EngineProcess()
            E.Send("post", "st 1", "go")
            ' The banner lines and the move line are dropped, so only thinking lines are left.
            Dim Thinking = E.ReadUntil("move ", 5).Where(Function(l) Not l.StartsWith("move ") AndAlso Not l.StartsWith("NorroNia") AndAlso Not l.StartsWith("press")).ToList()
            Assert.NotEmpty(Thinking)
            ' Each thinking line follows xboard's post output: depth, signed score, two counters,
            ' then one or more moves of the line.
            Assert.All(Thinking, Sub(l) Assert.Matches("^\d+ -?\d+ \d+ \d+( [a-h][1-8][a-h][1-8][qrbn]?)+$", l))
            ' MOVE.Empty has From 0, Target 0 and Type 0, so toSAN writes it as "a1a1" with no
            ' suffix. A line that contains it has run past the real moves.
            Assert.DoesNotContain(Thinking, Function(l) l.Contains(" a1a1"))
            Assert.Equal("4", Thinking(0).Split(" "c)(0))
            E.Send("nopost", "go")
            ' With nopost, nothing is printed before the move line, so ReadUntil returns exactly
            ' one line.
            Assert.Single(E.ReadUntil("move ", 5))
        End Using
    End Sub

    <Fact>
    Public Sub UserMoveIsPlayedAndAnswered()
        Using E As New EngineProcess()
            ' The banner is read first so that the Single checks below see only lines caused by
            ' the commands.
            E.ReadUntil("press `help`")
            ' Outside force mode, a user move makes the engine think and answer for Black.
            E.Send("st 1", "usermove e2e4")
            Assert.Matches(MovePattern, E.ReadUntil("move ", 5).Single())
            Dim Out = E.Board()
            Assert.Contains("4| -- -- -- -- wP -- -- -- |", Out)
            Assert.Equal("white move", Out.Last())
        End Using
    End Sub

    <Fact>
    Public Sub LevelAndTimeGiveAMove()
        Using E As New EngineProcess()
            ' 30 s for 40 moves leaves less than the one-second margin, yet the move is searched.
            E.Send("post", "level 40 0:30 0", "time 3000", "otime 3000", "go")
            Dim Out = E.ReadUntil("move ", 5)
            Assert.Matches(MovePattern, Out.Last())
            ' With post on, the search must reach depth 4 despite the small time budget.
            Assert.Contains(Out, Function(l) l.StartsWith("4 "))
            ' With no time left the first depth is cut off, and Black still plays its own move.
            E.Send("time 0", "go")
            ' The engine plays Black's first move here. A black pawn goes from rank 7 to rank 6 or
            ' 5, and a knight from rank 8 to rank 6. None of these promotes, so the pattern has no
            ' suffix.
            Assert.Matches("^move [a-h][78][a-h][5-8]$", E.ReadUntil("move ", 5).Last())
        End Using
    End Sub

    <Fact>
    Public Sub ForceModeOnlyRecordsUntilGo()
        Using E As New EngineProcess()
            E.ReadUntil("press `help`")
            E.Send("force", "usermove e2e4")
            Dim Out = E.Board()
            Assert.DoesNotContain(Out, Function(l) l.StartsWith("move "))
            ' In force mode the move is still played on the board, so the turn passes to Black.
            Assert.Equal("black move", Out.Last())
            E.Send("st 1", "go")
            ' Go leaves force mode, and the engine moves for Black, the side to move.
            Assert.Matches(MovePattern, E.ReadUntil("move ", 5).Single())
        End Using
    End Sub

    <Fact>
    Public Sub QuestionMarkStopsTheSearch()
        Using E As New EngineProcess()
            E.ReadUntil("press `help`")
            ' With st 30 the search would run far longer than the 5 s allowed below. The check
            ' passes only if "?" ends it early through ENGINE.TimeExit.
            E.Send("st 30", "go")
            Threading.Thread.Sleep(1000)
            Dim Asked = Date.Now
            E.Send("?")
            Assert.Matches(MovePattern, E.ReadUntil("move ", 5).Single())
            Assert.True((Date.Now - Asked).TotalSeconds < 5)
        End Using
    End Sub

    <Fact>
    Public Sub SetboardLoadsThePositionAndSide()
        Using E As New EngineProcess()
            ' "3pP3" reads as three empty squares, a black pawn on d4, a white pawn on e4 and
            ' three empty squares, following SetPosition's walk along the rank.
            E.Send("setboard r3k2r/8/8/8/3pP3/8/8/R3K2R b Kq e3 0 1")
            Dim Out = E.Board()
            Assert.Contains("8| bR -- -- -- bK -- -- bR |", Out)
            Assert.Contains("4| -- -- -- bP wP -- -- -- |", Out)
            Assert.Contains("1| wR -- -- -- wK -- -- wR |", Out)
            Assert.Equal("black move", Out.Last())
        End Using
    End Sub

    <Fact>
    Public Sub ColorNamesTheSideThatResigns()
        Using E As New EngineProcess()
            ' Black is far behind in material here, so with "black" the engine plays Black and
            ' resigns, and the result names Black.
            E.Send("black", "st 1", "setboard 1k6/ppp5/8/8/8/8/8/3QK2R b K - 0 1", "go")
            Assert.Equal("1-0 {Black Resigns}", E.ReadUntil("1-0", 5).Last())
        End Using
    End Sub

    <Fact>
    Public Sub AnalyzeSearchesUntilTheNextLine()
        Using E As New EngineProcess()
            E.ReadUntil("press `help`")
            E.Send("analyze")
            ' Analyze prints nothing while it searches without post.
            Assert.Null(E.NextLine(2))
            E.Send("print")
            ' Any input line sets ENGINE.TimeExit, so "print" ends the analysis, and a move is
            ' printed.
            Assert.Matches(MovePattern, E.ReadUntil("move ", 5).Single())
        End Using
    End Sub

    <Fact>
    Public Sub DrawIsOfferedOnlyWhenLosing()
        Using E As New EngineProcess()
            E.Send("st 1", "go")
            E.ReadUntil("move ", 5)
            E.Send("draw")
            ' After one move from the start the engine is not behind, so "draw" gets no answer
            ' before the board.
            Assert.DoesNotContain("offer draw", E.Board())
            E.Send("setboard 4k3/4r3/8/8/8/8/8/4K3 w - - 0 1", "go")
            E.ReadUntil("move ", 5)
            E.Send("draw")
            ' Here White has only its king against king and rook, and the engine offers a draw.
            Assert.Equal("offer draw", E.NextLine(5))
        End Using
    End Sub

    <Fact>
    Public Sub EasyAndHardAreAccepted()
        Using E As New EngineProcess()
            E.Send("hard", "easy")
            ' Neither command prints anything, and neither changes the board or the side to move.
            Assert.Equal("white move", E.Board().Last())
        End Using
    End Sub

    <Fact>
    Public Sub HelpListsTheExtraCommands()
        Using E As New EngineProcess()
            E.Send("help")
            Dim Out = E.ReadUntil(" other commands in WB-standart")
            Assert.Contains(Out, Function(l) l.StartsWith("`perft`"))
            Assert.Contains(Out, Function(l) l.StartsWith("`savefen`"))
        End Using
    End Sub

    <Fact>
    Public Sub PrintShowsRankEightFirst()
        Using E As New EngineProcess()
            Dim Out = E.Board()
            Dim Top = Out.FindIndex(Function(l) l.StartsWith("8|"))
            Assert.Equal(StartRank8, Out(Top))
            Assert.Equal("1| wR wN wB wQ wK wB wN wR |", Out(Top + 7))
            ' Top + 8 lies between rank 1 and the file-letter row, which comes at Top + 9.
            Assert.Equal("~~~a~~b~~c~~d~~e~~f~~g~~h~~~", Out(Top + 9))
        End Using
    End Sub

    <Fact>
    Public Sub GenmAndGencListBothSides()
        Using E As New EngineProcess()
            ' White has seven moves: five king steps, e4e5 and the capture e4d5. Black has seven:
            ' five king steps, d5d4 and d5e4. Genm lists White's moves, then a "-------" line,
            ' then Black's.
            E.Send("setboard 4k3/8/8/3p4/4P3/8/8/4K3 w - - 0 1", "genm")
            Dim Moves = E.ReadUntil("end of moves")
            Dim Split = Moves.IndexOf("-------")
            ' The capture is listed first among White's moves.
            Assert.Equal("e4d5", Moves(Split - 7))
            Assert.Equal({"e1d1", "e1d2", "e1e2", "e1f1", "e1f2", "e4d5", "e4e5"}, Moves.Skip(Split - 7).Take(7).OrderBy(Function(m) m))
            Assert.Equal({"d5d4", "d5e4", "e8d7", "e8d8", "e8e7", "e8f7", "e8f8"}, Moves.Skip(Split + 1).Take(7).OrderBy(Function(m) m))
            E.Send("genc")
            Dim Captures = E.ReadUntil("end of moves")
            ' Genc lists only captures, one per side here, with the same separator.
            Assert.Equal({"e4d5", "-------", "d5e4", "end of moves"}, Captures)
            ' Listing moves for both sides leaves White to move.
            Assert.Equal("white move", E.Board().Last())
        End Using
    End Sub

    <Fact>
    Public Sub PerftAndPerftmRunThreeTimes()
        Using E As New EngineProcess()
            For Each Benchmark As String In {"perft", "perftm"}
                Dim Runs As Integer = 0
                E.Send(Benchmark)
                Dim Out = E.ReadUntil(Function(l)
                                          ' Each run ends with a "-------" line, so reading stops
                                          ' after the third run. A deadline of 150 s allows for
                                          ' all three runs.
                                          If l = "-------" Then Runs += 1
                                          Return Runs = 3
                                      End Function, 150)
                Assert.Equal({"Test #1", "Test #2", "Test #3"}, Out.Where(Function(l) l.StartsWith("Test #")))
                Assert.Equal(3, Out.Where(Function(l) Text.RegularExpressions.Regex.IsMatch(l, "^\d+ Moves In [\d.,]+ Second$")).Count())
                Assert.Equal(3, Out.Where(Function(l) Text.RegularExpressions.Regex.IsMatch(l, "^\d+ Moves In 1 Sec\.$")).Count())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SavefenWritesTheFen()
        Dim Fen As String = "r3k2r/8/8/8/3pP3/8/8/R3K2R b Kq e3 0 1"
        Dim Saved As String = Path.Combine(Path.GetDirectoryName(GetType(BOARD).Assembly.Location), "NorroNia.fen")
        ' The old file is deleted, so a copy left by an earlier run cannot pass the check.
        File.Delete(Saved)
        Using E As New EngineProcess()
            E.Send("setboard " & Fen, "savefen")
            ' Waiting for the board ensures savefen has been handled before Dispose can kill the
            ' process.
            E.Board()
        End Using
        ' For a round trip through SetPosition and GetPosition, the rights Kq survive. SetPosition
        ' marks a1 and h8 as moved for the missing Q and k. GetPosition then finds h1 and a8
        ' unmoved and writes "Kq". The counters come back as " 0 1".
        Assert.Equal(Fen, File.ReadAllText(Saved).Trim())
    End Sub

    <Fact>
    Public Sub TestPositionIsLoadedAndPrinted()
        Using E As New EngineProcess()
            E.Send("p5")
            Dim Out = E.ReadUntil("white move")
            Assert.Contains("8| -- -- -- -- -- bR bK -- |", Out)
            Assert.Contains("6| -- -- -- -- -- -- -- wQ |", Out)
            Assert.Contains("1| -- wK -- -- -- -- -- -- |", Out)
        End Using
    End Sub

    <Fact>
    Public Sub EvalFollowsTheSideToMove()
        Using E As New EngineProcess()
            E.Send("setboard 4k3/8/8/8/8/8/8/3QK3 w - - 0 1", "eval")
            Dim White = CInt(E.ReadUntil("Position evalution: ").Last().Split(" "c).Last())
            E.Send("setboard 4k3/8/8/8/8/8/8/3QK3 b - - 0 1", "eval")
            Dim Black = CInt(E.ReadUntil("Position evalution: ").Last().Split(" "c).Last())
            Assert.True(White > 500)
            ' EVAL.Position counts the score for White and negates it when Black is to move, so
            ' the two results differ only in sign.
            Assert.Equal(-White, Black)
        End Using
    End Sub

    <Fact>
    Public Sub TestPrintsRookRaysSquareBySquare()
        Using E As New EngineProcess()
            E.Send("test")
            Dim A1 = E.ReadUntil("End Squares!")
            ' The squares along each ray from a1 come in order outward, each ray closed by "---".
            Assert.Equal({"Square: a1", "b1", "c1", "d1", "e1", "f1", "g1", "h1", "---", "a2", "a3", "a4", "a5", "a6", "a7", "a8", "---", "---", "End Squares!"}, A1.SkipWhile(Function(l) Not l.StartsWith("Square")))
            ' The engine waits for a line before printing the next square. An empty line moves it
            ' on to b1.
            Assert.Null(E.NextLine(1))
            E.Send("")
            Assert.Equal("Square: b1", E.NextLine(5))
        End Using
    End Sub

    <Fact>
    Public Sub LostPositionResigns()
        Using E As New EngineProcess()
            E.Send("white", "st 1", "setboard 3qk2r/8/8/8/8/8/PPP5/1K6 w k - 0 1", "go")
            Dim Out = E.ReadUntil("0-1", 5)
            Assert.Equal("0-1 {White Resigns}", Out.Last())
            ' The engine resigns in place of moving, so no move line comes before the result.
            Assert.DoesNotContain(Out, Function(l) l.StartsWith("move "))
        End Using
    End Sub

    <Fact>
    Public Sub RepeatingRootMoveScoresAsDraw()
        ' Black is a queen down; its king's step to h8 returns to a position already played, so it
        ' scores as a draw and beats every other move.
        Using E As New EngineProcess()
            ' Go ends force mode, and the engine moves for Black, who is to move after the four
            ' recorded moves.
            E.Send("setboard 8/6k1/8/8/8/8/8/1KQ5 b - - 0 1", "force", "usermove g7h8", "usermove c1c2", "usermove h8g7", "usermove c2c1", "st 1", "go")
            Assert.Equal("move g7h8", E.ReadUntil("move ", 5).Last())
        End Using
    End Sub

    <Fact>
    Public Sub QuitEndsTheProgram()
        Using E As New EngineProcess()
            E.Send("quit")
            ' After "quit" the process must end within 5 s.
            Assert.True(E.Exited(5))
        End Using
    End Sub

    <Fact>
    Public Sub EndOfInputEndsTheProgram()
        Using E As New EngineProcess()
            ' Closing standard input ends the reader thread's loop. ReadCommand then answers
            ' "quit", and the process ends.
            E.CloseInput()
            Assert.True(E.Exited(5))
        End Using
    End Sub
End Class
