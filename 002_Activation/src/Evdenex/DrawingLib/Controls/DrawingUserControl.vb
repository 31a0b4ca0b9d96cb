Imports System.Windows.Controls
Imports Evdenex.DrawingInterface

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' The control that shows a whiteboard; DrawingBoard is the board itself.
''' </summary>
Public Class DrawingUserControl
    Inherits UserControl

    Public ReadOnly Property DrawingBoard As IDrawingBoard

    Public Sub New()
        Dim board As New Global.Evdenex.DrawingLib.Controls.DrawingBoard()
        _DrawingBoard = board
        Content = board
    End Sub
End Class
End Namespace
