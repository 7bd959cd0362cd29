''' <summary>
''' Two stages with the values 1 and 3, and no member has the value 2.
''' </summary>
Friend Enum Stadia
    Opening = 1
    Ending = 3
End Enum
