''' <summary>
''' Two node kinds, with NodePV as 0 and NodeCut as 1.
''' </summary>
Friend Enum NodeType
    NodePV
    NodeCut
End Enum
