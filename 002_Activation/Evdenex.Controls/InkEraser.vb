Namespace Global.Evdenex.Controls

    ''' <summary>
    ''' Shows Strokes and erases them where the eraser goes. Each point added to ErasePoints is in screen
    ''' coordinates and erases the ink under it; a new collection starts a new eraser path.
    ''' </summary>
    Public Class InkEraser
        Inherits InkPresenter

        Private Shared ReadOnly EraserShape As StylusShape = New EllipseStylusShape(20, 20)

        Private _erasePoints As StylusPointCollection

        Public Property ErasePoints As StylusPointCollection
            Get
                Return _erasePoints
            End Get
            Set(value As StylusPointCollection)
                If _erasePoints IsNot Nothing Then
                    RemoveHandler _erasePoints.Changed, AddressOf ErasePointsChanged
                End If
                _erasePoints = value
                If value IsNot Nothing Then
                    AddHandler value.Changed, AddressOf ErasePointsChanged
                End If
            End Set
        End Property

        Private Sub ErasePointsChanged(sender As Object, e As EventArgs)
            Dim last = _erasePoints(_erasePoints.Count - 1)
            Strokes.Erase(New Point() {PointFromScreen(New Point(last.X, last.Y))}, EraserShape)
        End Sub

    End Class

End Namespace
