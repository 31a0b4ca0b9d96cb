Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Namespace Global.Evdenex.Utilities
''' <summary>
''' Base of the teaching tools that sit in a borderless, transparent window over the board. A tool is dragged by
''' its body (BeginMove) and closes its window with its close button; one that turns (RenderTransform a
''' RotateTransform) turns by the mouse wheel.
''' The drawing tools raise what they draw as (shape, points, tool name, start, finish, bounds, tool): bounds is the
''' drawing's box on the screen in device pixels, and the shape and points are drawn from its top left corner in
''' window units; start and finish are where the stroke began and ended on the tool's scale.
''' </summary>
Public Class UtilityControl
    Inherits UserControl

    Protected ReadOnly Surface As New Canvas()
    Protected ReadOnly Properties As Func(Of ShapeProperties)
    Private _moveFrom As Point?

    Public Sub New()
        Content = Surface
    End Sub

    Protected Sub New(properties As Func(Of ShapeProperties))
        Me.New()
        Me.Properties = properties
        HorizontalAlignment = HorizontalAlignment.Left
        VerticalAlignment = VerticalAlignment.Top
    End Sub

    ''' <summary>
    ''' A button that closes the tool's window.
    ''' </summary>
    Protected Function NewCloseButton() As Button
        Dim button As New Button With {.Content = ChrW(&H2716), .Width = 28, .Height = 28}
        AddHandler button.Click, Sub() Window.GetWindow(Me).Close()
        Return button
    End Function

    ''' <summary>
    ''' Starts dragging the tool with the mouse until the button is released.
    ''' </summary>
    Protected Sub BeginMove(e As MouseEventArgs)
        _moveFrom = e.GetPosition(Window.GetWindow(Me))
        CaptureMouse()
    End Sub

    ''' <summary>
    ''' Moves the tool in its window; the tools that cover the whole window move their own part instead.
    ''' </summary>
    Protected Overridable Sub MoveBy(dx As Double, dy As Double)
        Margin = New Thickness(Margin.Left + dx, Margin.Top + dy, 0, 0)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _moveFrom.HasValue Then
            Dim p As Point = e.GetPosition(Window.GetWindow(Me))
            MoveBy(p.X - _moveFrom.Value.X, p.Y - _moveFrom.Value.Y)
            _moveFrom = p
        End If
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If _moveFrom.HasValue Then
            _moveFrom = Nothing
            ReleaseMouseCapture()
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
        MyBase.OnMouseWheel(e)
        Dim turn = TryCast(RenderTransform, RotateTransform)
        If turn IsNot Nothing Then turn.Angle += Math.Sign(e.Delta) * 5
    End Sub

    ''' <summary>
    ''' A shape in the board's pen, read at this moment.
    ''' </summary>
    Protected Function Styled(Of T As Shapes.Shape)(shape As T) As T
        Dim pen As ShapeProperties = Properties()
        shape.Stroke = New SolidColorBrush(pen.color)
        shape.StrokeThickness = pen.thickness
        shape.StrokeDashArray = pen.style
        shape.Opacity = pen.opacity
        Return shape
    End Function

    ''' <summary>
    ''' Points in this control's coordinates as the drawing events deliver them: in the window, from the top left
    ''' corner of the box around them; bounds is that box on the screen. The first count points are returned.
    ''' </summary>
    Protected Function Place(points As IList(Of Point), count As Integer, ByRef bounds As Rect) As List(Of Point)
        Dim win As Window = Window.GetWindow(Me)
        Dim inWindow As List(Of Point) = points.Select(Function(p) TranslatePoint(p, win)).ToList()
        Dim box As New Rect(inWindow(0), inWindow(0))
        For Each p As Point In inWindow
            box.Union(p)
        Next
        bounds = New Rect(win.PointToScreen(box.TopLeft), win.PointToScreen(box.BottomRight))
        Return inWindow.Take(count).Select(Function(p) New Point(p.X - box.X, p.Y - box.Y)).ToList()
    End Function
End Class
End Namespace
