''' <summary>
''' Names the two sides, with White as 0 and Black as 1.
''' </summary>
Friend Enum Color
    White
    Black
End Enum
