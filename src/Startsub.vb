''' <summary>
''' Runs the engine's text command loop: it prints a banner, fills the four castling move records,
''' starts a new game, then reads one command per pass and dispatches it through a Select Case True
''' chain until "quit". Protocol commands set up the game, the side to play and the time control,
''' and feed moves to Think. Debug commands print the board, list moves, run perft, load fixed
''' positions or evaluate. HashKey and BoardHistory count how often each position has been reached
''' after a user move. MovesToGo, Time and Inc must be set by st, time or level before Think reads
''' them.
''' </summary>
Module STARTSUB
    ''' <summary>
    ''' Zobrist key of the position after the last user move; used as the BoardHistory key.
    ''' </summary>
    Friend HashKey As Long
    Friend Const Rank2 As Byte = &H2
    Friend Const Rank3 As Byte = &H3
    Friend Const Rank4 As Byte = &H4
    Friend Const Rank5 As Byte = &H5
    Friend Const Rank6 As Byte = &H6
    Friend Const Rank7 As Byte = &H7

    Friend Const FileA As Byte = &H1
    Friend Const FileH As Byte = &H8

    Friend Const Byte0 As Byte = &H0
    Friend Const Byte7 As Byte = &H7
    Friend Const Byte9 As Byte = &H9
    Friend Const Byte8 As Byte = &H8

    Friend Const Byte48 As Byte = &H30
    Friend Const Byte16 As Byte = &H10
    Friend Const Byte63 As Byte = &H3F

    ''' <summary>
    ''' With squares numbered 0..63 from a1 (as the castling records show: e1 = 4, e8 = 60), 8 is
    ''' one rank forward, 16 two ranks, and 7 and 9 the diagonal steps.
    ''' </summary>
    Friend Const PawnTo7 As Byte = &H7
    Friend Const PawnTo8 As Byte = &H8
    Friend Const PawnTo9 As Byte = &H9
    Friend Const PawnTo16 As Byte = &H10
    Friend MyPath As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Counts how often each position occurred, keyed by Zobrist key; 256 is only the starting
    ''' capacity.
    ''' </summary>
    Friend BoardHistory As New Hashtable(256)
    Friend RootEPD As New Hashtable(256)


    Public Sub Main()
        SendCommand("NorroNia by John Smith WB version " & ENGINE.Version)
        SendCommand("press `help`")
        GAME.LogOn = False
        GAME.SaveToLog("--------------------------------")
        GAME.SaveToLog(" Engine Started ")
        'Init Constants  
        'short (from To) when castling(aka represent rook move)

        Wc00_Move.From = 4
        ' White's king goes from 4 (e1) to 6 or 2, black's from 60 to 62 or 58; Type 5 to 8 tells
        ' the four castles apart and Capture 0 means nothing is taken.
        Wc00_Move.Target = 6
        Wc00_Move.Capture = 0
        Wc00_Move.Type = 5
        Wc000_Move.From = 4
        Wc000_Move.Target = 2
        Wc000_Move.Capture = 0
        Wc000_Move.Type = 6
        Bc00_Move.From = 60
        Bc00_Move.Target = 62
        Bc00_Move.Capture = 0
        Bc00_Move.Type = 7
        Bc000_Move.From = 60
        Bc000_Move.Target = 58
        Bc000_Move.Capture = 0
        Bc000_Move.Type = 8

        ' The board must be valid before the first command, since print, eval or usermove may come
        ' first.
        NewGame()

        'main cycle  
        While (True)

            ' Input and handle command  
            Dim s As String = Nothing

            s = ReadCommand()

            ' The first Case whose expression is true wins; an unmatched command is silently
            ' ignored.
            Select Case True
                Case s = "xboard"

                Case s = "protover 2"
                    SendCommand("feature variants = normal")
                    SendCommand("feature setboard=1")
                    SendCommand("feature usermove=1")
                    ' xboard would otherwise interrupt the engine with SIGINT, which ends it under Mono.
                    SendCommand("feature sigint=0")
                    SendCommand("feature done=1")
                    SendCommand("feature analyze=1")
                    SendCommand("feature time=1")
                    SendCommand("feature myname=NorroNia")

                Case s = "new"
                    NewGame()

                Case s = "go"
                    GAME.ForceMode = False
                    Think()

                ' "usermove " is 9 characters, so the move text starts at character 10; taking up
                ' to 5 characters keeps a promotion letter, as in "e7e8q".
                Case Left(s, 8) = "usermove"
                    Dim m As ChessMove
                    ' e2e4 - oops, PV move   
                    Dim sm As String = Mid(s, 10, 5)
                    m = ToCAN(sm)
                    ' get real values for move   
                    PlayMove(m)
                    'make this move                
                    GAME.MoveAdd(m)
                    'recording to GPN    
                    HashKey = ZobristKey()
                    ' An absent key yields Nothing, which counts as 0 here, so the first visit
                    ' stores 1 and the third stores 3.
                    GAME.RepValue = BoardHistory(HashKey) + 1
                    BoardHistory(HashKey) = GAME.RepValue
                    Think()

                ' "st 5": Mid from character 3 gives " 5", so Time = 5; MovesToGo 1 and Inc 0 give
                ' the whole budget to the next move.
                Case Left(s, 3) = "st "
                    ' st 5  
                    MovesToGo = 1
                    Inc = 0
                    Time = CInt(Mid(s, 3))

                Case Left(s, 4) = "time"
                    ' time engine time in seconds*100  
                    Time = CInt(Mid(s, 5)) / 100


                Case Left(s, 4) = "otime"
                    'current time in seconds*100 of opponent  

                Case Left(s, 5) = "level"
                    ' level n min [sec]   
                    ParseLevel(s)


                Case s = "quit"
                    ' Setting TimeExit before leaving the loop lets Main return with the stop flag
                    ' already raised.
                    TimeExit = True
                    Exit While

                Case s = "force"
                    GAME.ForceMode = True


                ' Raises the same stop flag as quit but keeps the loop running.
                Case s = "?"
                    ' stop thinking now  
                    TimeExit = True


                ' "setboard " is 9 characters, so the position string starts at character 10;
                ' NewGame first clears the old game state.
                Case Left(s, 8) = "setboard"
                    NewGame()
                    EPD.SetPosition(Mid(s, 10))


                ' True means the engine plays white, False black.
                Case s = "white"
                    ENGINE.ColorPlay = True


                Case s = "black"
                    ENGINE.ColorPlay = False


                Case s = "analyze"
                    ' start analyze and display analyze info  
                    ' this command implement as infinite think process    
                    ' engine exit from think by new input command       
                    ' minics "stop" command   
                    GAME.ForceMode = False
                    ' A 12000-second single-move budget keeps Think running until a new command
                    ' interrupts it.
                    MovesToGo = 1
                    Inc = 0
                    Time = 12000
                    Think()


                Case s = "draw"
                    ' offers and accept not implemented  
                    ' just simple reaction  
                    If BestScore < -30 Then
                        SendCommand("offer draw")
                        TimeExit = True
                    End If


                Case s = "easy"
                    Ponder = False
                Case s = "hard"
                    Ponder = True
                Case s = "post"
                    Post = True
                Case s = "nopost"
                    Post = False

                Case s = "help"
                    ' my ext commands  
                    SendCommand("`print`  - display the board")
                    SendCommand("`perft`  - built-in benchmark of generate move")
                    SendCommand("`perftm` - built-in benchmark of generate move, make\unmake")
                    SendCommand("`savefen`- save current fen to file (engine directory)")
                    SendCommand("`quit`   - exit the program")
                    SendCommand(" other commands in WB-standart")


                Case s = "print"
                    ' print the board  
                    BOARD.Print()


                Case s = "genm"
                    ' The array holds 80 moves; nm returns how many were generated.
                    Dim ma(79) As ChessMove
                    Dim nm As Integer
                    BOARD.GenerateMoves(ma, nm)
                    ENGINE.OrderMoves(ma, nm, Empty)
                    BOARD.ListMoves(ma, nm)
                    ' revert to side  
                    GAME.WhiteToMove = Not GAME.WhiteToMove
                    SendCommand("-------")
                    BOARD.GenerateMoves(ma, nm)
                    ENGINE.OrderMoves(ma, nm, Empty)
                    BOARD.ListMoves(ma, nm)
                    GAME.WhiteToMove = Not GAME.WhiteToMove
                    SendCommand("end of moves")

                Case s = "genc"
                    ' Same two-sided listing as genm, but only captures, ordered by the capture
                    ' ordering.
                    Dim ma(79) As ChessMove
                    Dim nm As Integer
                    BOARD.GenerateCaptures(ma, nm)
                    ENGINE.QOrderMoves(ma, nm)
                    BOARD.ListMoves(ma, nm)
                    GAME.WhiteToMove = Not GAME.WhiteToMove
                    SendCommand("-------")
                    BOARD.GenerateCaptures(ma, nm)
                    ENGINE.QOrderMoves(ma, nm)
                    BOARD.ListMoves(ma, nm)
                    GAME.WhiteToMove = Not GAME.WhiteToMove
                    SendCommand("end of moves")


                Case s = "perft"
                    'perft

                    For n1 As Integer = 1 To 3
                        SendCommand("Test #" & n1.ToString)
                        ENGINE.Perft()
                        SendCommand("-------")
                    Next


                Case s = "perftm"
                    'perftmake

                    For n1 As Integer = 1 To 3
                        SendCommand("Test #" & n1.ToString)
                        ENGINE.Perftm()
                        SendCommand("-------")
                    Next

                Case s = "savefen"
                    ' Saves the current position as its string form to a file.
                    EPD.SaveToFile(EPD.GetPosition)

                ' Each p-command loads a fixed test position and prints it; unlike setboard,
                ' NewGame is not called first.
                Case s = "p1"
                    EPD.SetPosition("8/8/8/8/4p3/2N3R1/5p2/K2Rbk2 w - - 0 1")
                    BOARD.Print()
                Case s = "p2"
                    EPD.SetPosition("r3k1nr/pp1n2pp/1bp1N1q1/6B1/2B1p3/8/PPP2RPP/R2Q3K w kq - 0 1")
                    BOARD.Print()
                Case s = "p3"
                    EPD.SetPosition("4k3/8/3pPp2/2pP1Pp1/2P3P1/8/8/4K3 w - - 0 1")
                    BOARD.Print()
                Case s = "p4"
                    EPD.SetPosition("2b5/1r6/2kBp1p1/p2pP1P1/2pP4/1pP3K1/1R3P2/8 b - - 0 1")
                    BOARD.Print()
                Case s = "p5"
                    EPD.SetPosition("5rk1/8/7Q/8/8/8/8/1K6 w - - 0 1")
                    BOARD.Print()
                Case s = "p6"
                    EPD.SetPosition("5rk1/1b3p1p/pp3p2/3n1N2/1P6/P1qB1PP1/3Q3P/4R1K1 w - - 0 1")
                    BOARD.Print()
                Case s = "p7"
                    EPD.SetPosition("8/4p2N/8/1k1n4/3p4/1P6/P1P1P1K1/8 w - - 0 1")
                    BOARD.Print()
                Case s = "p8"
                    EPD.SetPosition("3rk3/3p1ppp/4p3/8/2Bb4/1Q3PPq/1PP4P/R3K2R w KQk - 0 1")
                    BOARD.Print()
                Case s = "p9"
                    EPD.SetPosition("3rk3/4bppp/p3p3/1pp1P1P1/2Pr1P2/1P1N4/P2R2KP/3R4 w - - 0 30")
                    BOARD.Print()
                Case s = "p10"
                    EPD.SetPosition("6k1/p3p3/2P5/7p/1P2K3/8/8/8 w - - 0 1")
                    BOARD.Print()
                Case s = "p11"
                    EPD.SetPosition("3k4/8/8/p2p3p/8/5P2/8/3K4 w - - 0 1")
                    BOARD.Print()
                Case s = "p12"
                    EPD.SetPosition("r3r1k1/p1q1bppp/2p1nn2/3p1b2/4p3/P1N1P1P1/QP1BNPBP/RR4K1 w - - 2 17")
                    BOARD.Print()
                Case s = "eval"
                    ' Init runs before Position; the printed figure comes from the second Position
                    ' call.
                    EVAL.Init()
                    EVAL.Position()
                    SendCommand("Position evalution: " & EVAL.Position().ToString)
                Case s = "test"
                    ' my test function 
                    TABLE.TestTable()
            End Select

        End While

    End Sub

    ''' <summary>
    ''' Reads "level MPS BASE INC" into MovesToGo, Time in seconds and Inc. Example: "level 40 7:00
    ''' 0" splits into "level", "40", "7:00" and "0", giving MovesToGo 40, Time 420 and Inc 0.
    ''' Fields must be separated by single spaces, with at least four tokens.
    ''' </summary>
    Private Sub ParseLevel(ByVal sc As String)
        Dim i As Integer
        Dim ma() As String = Split(sc, " ")
        'level 40 7:00 0
        'ma(0)="level"
        'ma(1)="n"
        'ma(2)="min:[sec]"
        'ma(3)="base sec"
        MovesToGo = ma(1)
        ' InStr is 1-based and returns 0 when there is no colon, so "5" means 5 whole minutes.
        i = InStr(1, ma(2), ":")
        If i = 0 Then
            Time = CInt(ma(2)) * 60
        Else
            Time = CInt(Left(ma(2), i - 1)) * 60
            ' Adds the seconds after the colon: for "2:30", i = 2 and Right takes "30", so Time =
            ' 120 + 30 = 150.
            Time += CInt(Right(ma(2), Len(ma(2)) - i))
        End If
        ' The increment is taken as plain seconds per move.
        Inc = CInt(ma(3))
    End Sub

End Module
