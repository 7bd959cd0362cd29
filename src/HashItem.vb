''' <summary>
''' Holds a 64-bit hash with a score, a depth, a score-kind byte and a ChessMove.
''' </summary>
Friend Structure HashItem
    Public Hash As Long
    Public Score As Integer
    Public Depth As Integer
    Public Score_Type As Byte
    Public Move As ChessMove
End Structure
