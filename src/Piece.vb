''' <summary>
''' Gives each piece a number, and Knight and Bishop are both 325, so they compare equal.
''' </summary>
Friend Enum Piece
    Pawn = 100
    Knight = 325
    Bishop = 325
    Rook = 500
    Queen = 980
    King = 10000
End Enum
