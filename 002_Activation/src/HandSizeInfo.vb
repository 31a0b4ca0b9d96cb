Imports System.Windows
''' <summary>
''' Contact sizes, in pixels, that tell an icon touch, a fist and a palm apart, and the largest
''' contact taken as input.
''' </summary>
Public Class HandSizeInfo
    Public Property IconSize As Size
    Public Property FistSize As Size
    Public Property PalmSize As Size
    Public Property MaxSize As Size
End Class
