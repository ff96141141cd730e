''' <summary>
''' Six positions, zero to five, for placing a linked map.
''' </summary>
Public Enum LinkedMapPlacement
    Top = 0
    Bottom = 1
    Left = 2
    Right = 3
    Above = 4
    Below = 5
End Enum
