Imports System.Windows.Media
Namespace Global.Evdenex.Utilities
''' <summary>
''' The pen that a drawing tool gives the shapes it draws: the board's stroke colour, thickness, dash style and opacity.
''' </summary>
Public Class ShapeProperties
    Public color As Color
    Public thickness As Double
    Public style As DoubleCollection
    Public opacity As Double
End Class
End Namespace
