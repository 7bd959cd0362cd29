''' <summary>
''' Each field is one Byte, so square indices must stay within 0 to 255.
''' </summary>
Friend Structure ChessMove
    'Represents a chess move
    Public From As Byte
    Public Target As Byte
    Public Capture As Byte
    Public Type As Byte       'Type = if the move is a capture and if it is a normal, double pawn, promotion or castling move
    Public OldEp As Byte      'the en-passant square before the move, kept by MakeMove for UnmakeMove
End Structure
