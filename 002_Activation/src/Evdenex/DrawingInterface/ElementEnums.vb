Namespace Global.Evdenex.DrawingInterface
''' <summary>
''' The side of the selection that Mirror places the mirrored copy on: the copy is reflected across that edge.
''' </summary>
Public Enum MirrorDirection
    Left
    Right
    Top
    Bottom
End Enum

''' <summary>
''' How an element is shown: as itself, shrunk to an icon, or hidden (invisible, but it can still be selected).
''' </summary>
Public Enum ElementShowKind
    Normal
    Icon
    Hidden
End Enum
End Namespace
