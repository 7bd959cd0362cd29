''' <summary>
''' Results numbered WhiteWon 0, BlackWon 1, Draw 3 and NoMate 4, and no member is 2.
''' </summary>
Friend Enum ResultType
    WhiteWon
    BlackWon
    Draw = 3
    NoMate
End Enum
