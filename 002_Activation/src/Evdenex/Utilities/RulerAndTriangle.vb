Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Namespace Global.Evdenex.Utilities
''' <summary>
''' A ruler in centimetres or a right-angle set square. A stroke that starts within EdgeWidth of an edge is drawn
''' along that edge and raised as DrawingCompleted, with start and finish in centimetres from the edge's first end;
''' a press further inside moves the tool, and the wheel turns it.
''' </summary>
Public Class RulerAndTriangle
    Inherits UtilityControl

    ''' <summary>
    ''' Build lays out the outline, edges and scale for the selected value, and runs again whenever
    ''' Shape is set.
    ''' </summary>
    Public Enum ShapeEnum
        Ruler
        RightAngleTriangle
    End Enum

    ''' <summary>
    ''' Raised only on button up after a stroke at least 2 units long; toolName is "Ruler" or
    ''' "Triangle", and control is this tool.
    ''' </summary>
    Public Event DrawingCompleted(shape As Shapes.Shape, points As List(Of Point), toolName As String, start As Double, finish As Double, bounds As Rect, control As UtilityControl)

    Private Const EdgeWidth As Double = 20
    ''' <summary>
    ''' 96 units per inch divided by 2.54 cm per inch gives about 37.8 units per centimetre, so the
    ''' 16 cm ruler is about 604.7 units wide.
    ''' </summary>
    Private Const Centimetre As Double = 96 / 2.54
    Private _shape As ShapeEnum
    ''' <summary>
    ''' Each edge is a pair of points; Reading measures from the first point, so the order sets
    ''' where the scale starts.
    ''' </summary>
    Private _edges As Point()()
    ''' <summary>
    ''' The edge of the stroke in progress, or Nothing when no stroke runs; the move and button-up
    ''' handlers test this.
    ''' </summary>
    Private _edge As Point()
    ''' <summary>
    ''' Fractions from 0 to 1 along _edge, as returned by Along.
    ''' </summary>
    Private _from As Double
    Private _to As Double
    Private _preview As Line

    Public Sub New(properties As Func(Of ShapeProperties))
        MyBase.New(properties)
        ' Turning about the centre point makes the base class's wheel rotation spin the tool
        ' around its middle.
        RenderTransform = New RotateTransform()
        RenderTransformOrigin = New Point(0.5, 0.5)
        Build()
    End Sub

    Public Property Shape As ShapeEnum
        Get
            Return _shape
        End Get
        Set(value As ShapeEnum)
            _shape = value
            Build()
        End Set
    End Property

    Private Sub Build()
        ' Clearing also removes any preview line and the previous shape's ticks.
        Surface.Children.Clear()
        Dim close As Button = NewCloseButton()
        Dim corners As Point()
        If _shape = ShapeEnum.Ruler Then
            Width = 16 * Centimetre
            Height = 80
            corners = {New Point(0, 0), New Point(Width, 0), New Point(Width, Height), New Point(0, Height)}
            ' Only the two long sides can be drawn along; both run left to right, so readings rise
            ' from left to right on either side.
            _edges = {New Point() {corners(0), corners(1)}, New Point() {corners(3), corners(2)}}
            Canvas.SetLeft(close, Width - 36)
            Canvas.SetTop(close, (Height - 28) / 2)
        Else
            Width = 400
            Height = 300
            corners = {New Point(0, 0), New Point(0, Height), New Point(Width, Height)}
            ' Vertical leg from top to bottom, bottom leg from left to right, and hypotenuse from
            ' the right corner back to the top; the right angle is at corners(1).
            _edges = {New Point() {corners(0), corners(1)}, New Point() {corners(1), corners(2)}, New Point() {corners(2), corners(0)}}
            Canvas.SetLeft(close, EdgeWidth + 4)
            Canvas.SetTop(close, Height - EdgeWidth - 32)
        End If
        Surface.Children.Add(New Polygon With {.Points = New PointCollection(corners), .Fill = New SolidColorBrush(Color.FromArgb(&HC0, &HF5, &HF5, &HDC)), .Stroke = Brushes.Gray})
        If _shape = ShapeEnum.Ruler Then
            ' 156 ticks from 0 to 15.5 cm of scale, starting half a centimetre in, so the last
            ' falls at 16 cm, the right end. For example, mm = 25 gives x = 3 cm, about 113.4
            ' units, with a 12-unit half-centimetre tick.
            For mm As Integer = 0 To 155
                Dim x As Double = 0.5 * Centimetre + mm * Centimetre / 10
                Dim length As Double = If(mm Mod 10 = 0, 18, If(mm Mod 5 = 0, 12, 7))
                Surface.Children.Add(New Line With {.X1 = x, .Y1 = 0, .X2 = x, .Y2 = length, .Stroke = Brushes.Black, .StrokeThickness = 0.7})
                If mm Mod 10 = 0 Then
                    Dim label As New TextBlock With {.Text = CStr(mm \ 10), .FontSize = 11}
                    Canvas.SetLeft(label, x - 3)
                    Canvas.SetTop(label, 20)
                    Surface.Children.Add(label)
                End If
            Next
        End If
        ' Added last so the button sits above the outline and the ticks.
        Surface.Children.Add(close)
    End Sub

    ' The position of p along edge, from 0 at its first end to 1 at its second.
    Private Shared Function Along(edge As Point(), p As Point) As Double
        Dim d As Vector = edge(1) - edge(0)
        ' Projects p onto the edge with a dot product and clamps the result, so points beyond
        ' either end map to that end. For example, on the top ruler edge, p = (302.4, 10) gives
        ' 0.5.
        Return Math.Max(0, Math.Min(1, ((p - edge(0)) * d) / d.LengthSquared))
    End Function

    Private Shared Function OnEdge(edge As Point(), t As Double) As Point
        Return edge(0) + (edge(1) - edge(0)) * t
    End Function

    ' The reading on the scale, in centimetres; the ruler's scale starts half a centimetre in.
    Private Function Reading(t As Double) As Double
        ' For example, on the ruler t = 0.5 gives 8 cm of length minus 0.5 cm, a reading of 7.5;
        ' at t = 0 the ruler reads -0.5.
        Dim length As Double = (_edge(1) - _edge(0)).Length * t
        Return If(_shape = ShapeEnum.Ruler, length - 0.5 * Centimetre, length) / Centimetre
    End Function

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Dim p As Point = e.GetPosition(Me)
        ' Picks the edge whose nearest point is closest to the press; on a tie, the earlier edge
        ' in _edges wins.
        _edge = _edges.OrderBy(Function(edge) (p - OnEdge(edge, Along(edge, p))).Length).First()
        ' A press more than EdgeWidth from every edge drags the tool instead of drawing.
        If (p - OnEdge(_edge, Along(_edge, p))).Length > EdgeWidth Then
            _edge = Nothing
            BeginMove(e)
            Return
        End If
        ' The preview starts with zero length.
        _from = Along(_edge, p)
        _to = _from
        _preview = Styled(New Line())
        Surface.Children.Add(_preview)
        ShowPreview()
        ' Capturing keeps mouse moves coming when the pointer leaves the tool.
        CaptureMouse()
    End Sub

    Private Sub ShowPreview()
        Dim a As Point = OnEdge(_edge, _from)
        Dim b As Point = OnEdge(_edge, _to)
        _preview.X1 = a.X
        _preview.Y1 = a.Y
        _preview.X2 = b.X
        _preview.Y2 = b.Y
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _edge Is Nothing Then Return
        ' Along clamps, so the preview stays on the edge and between its ends wherever the mouse
        ' goes.
        _to = Along(_edge, e.GetPosition(Me))
        ShowPreview()
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If _edge Is Nothing Then Return
        ReleaseMouseCapture()
        Surface.Children.Remove(_preview)
        ' Strokes shorter than 2 units along the edge are treated as clicks and dropped.
        If Math.Abs(_to - _from) * (_edge(1) - _edge(0)).Length >= 2 Then
            Dim bounds As Rect
            ' Place converts the two edge points to window coordinates relative to their box and
            ' fills bounds.
            Dim points As List(Of Point) = Place({OnEdge(_edge, _from), OnEdge(_edge, _to)}, 2, bounds)
            Dim line As Line = Styled(New Line With {.X1 = points(0).X, .Y1 = points(0).Y, .X2 = points(1).X, .Y2 = points(1).Y})
            ' When the stroke is dragged backwards, start is greater than finish; the stroke's
            ' direction is kept.
            RaiseEvent DrawingCompleted(line, points, If(_shape = ShapeEnum.Ruler, "Ruler", "Triangle"), Reading(_from), Reading(_to), bounds, Me)
        End If
        ' Reset so that later mouse moves without a press draw nothing.
        _edge = Nothing
    End Sub
End Class
End Namespace
