Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' Handles on the corners of a line, polygon or polyline; dragging one moves that corner. The shape's owner is told
''' when a drag ends.
''' </summary>
Friend Class VertexAdorner
    Inherits Adorner

    ''' <summary>
    ''' The side of each square handle, which is centred on its corner.
    ''' </summary>
    Private Const HandleSize As Double = 12
    Private ReadOnly _handles As VisualCollection
    Private ReadOnly _shape As Shape

    Friend Sub New(shape As Shape, changed As Action)
        MyBase.New(shape)
        _shape = shape
        _handles = New VisualCollection(Me)
        ' The number of handles is fixed here, one for each corner the shape has when the adorner
        ' is built.
        For i As Integer = 0 To Corners().Count - 1
            ' Copied for each pass, so each handler moves its own corner and not the last value of
            ' i.
            Dim index As Integer = i
            Dim handle As New Thumb With {.Width = HandleSize, .Height = HandleSize, .Cursor = Cursors.SizeAll}
            ' Each delta is applied as it arrives, so the corner follows the drag step by step.
            AddHandler handle.DragDelta, Sub(s, e) MoveCorner(index, New Vector(e.HorizontalChange, e.VerticalChange))
            ' The owner's callback runs once per finished drag, not once per move.
            AddHandler handle.DragCompleted, Sub() changed()
            _handles.Add(handle)
        Next
    End Sub

    Private Function Corners() As IList(Of Point)
        Dim line = TryCast(_shape, Line)
        ' A line's corners are new Point values, so MoveCorner has to change X1 to Y2 directly.
        If line IsNot Nothing Then Return {New Point(line.X1, line.Y1), New Point(line.X2, line.Y2)}
        ' The shape must be a Line, a Polygon or a Polyline, because any other shape fails this
        ' cast.
        Return If(TryCast(_shape, Polygon)?.Points, CType(_shape, Polyline).Points)
    End Function

    Private Sub MoveCorner(index As Integer, delta As Vector)
        Dim line = TryCast(_shape, Line)
        If line Is Nothing Then
            Dim points = Corners()
            ' Setting an item of the shape's PointCollection moves that vertex of the shape
            ' itself.
            points(index) = points(index) + delta
        ElseIf index = 0 Then
            line.X1 += delta.X
            line.Y1 += delta.Y
        Else
            line.X2 += delta.X
            line.Y2 += delta.Y
        End If
        ' Arranging again places the handles over the moved corner.
        InvalidateArrange()
    End Sub

    Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
        Dim points As IList(Of Point) = Corners()
        For i As Integer = 0 To _handles.Count - 1
            ' Handle i sits over corner i, in the adorned shape's coordinates.
            CType(_handles(i), Thumb).Arrange(New Rect(points(i).X - HandleSize / 2, points(i).Y - HandleSize / 2, HandleSize, HandleSize))
        Next
        Return finalSize
    End Function

    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            ' The handles are the adorner's only visual children.
            Return _handles.Count
        End Get
    End Property

    Protected Overrides Function GetVisualChild(index As Integer) As Visual
        Return _handles(index)
    End Function
End Class
End Namespace
