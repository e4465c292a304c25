''' <summary>
''' Two-valued enum naming a direction, either forward or reverse.
''' </summary>
Public Enum Direction
    Forward
    Reverse
End Enum
