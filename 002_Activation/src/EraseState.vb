''' <summary>
''' Whether a palm or fist is erasing on the board; None is the default.
''' </summary>
Friend Enum EraseState As Integer
    None
    Erasing
End Enum
