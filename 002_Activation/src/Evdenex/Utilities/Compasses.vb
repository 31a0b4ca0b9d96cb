Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Namespace Global.Evdenex.Utilities
''' <summary>
''' Compasses: the pivot sits in the middle of the tool. A stroke that starts away from the pivot sets the radius
''' there and draws the arc it sweeps around the pivot, up to a full circle, raised as DrawingComplete with start and
''' finish in degrees (clockwise from the right); pressing the pivot moves the compasses.
''' </summary>
Public Class Compasses
    Inherits UtilityControl

    ''' <summary>
    ''' Listeners receive the arc path, the points from Place, the name "Compass", start and finish
    ''' angles in degrees, the bounds Place fills, and this control.
    ''' </summary>
    Public Event DrawingComplete(shape As Shape, points As List(Of Point), toolName As String, start As Double, finish As Double, bounds As Rect, control As UtilityControl)

    ''' <summary>
    ''' The control is a 500 by 500 square with the pivot at (250, 250), so arcs can reach its edges
    ''' along the axes.
    ''' </summary>
    Private Const Reach As Double = 250
    ''' <summary>
    ''' This is the pivot disk's radius; a press within 14 of the centre moves the tool instead of
    ''' drawing.
    ''' </summary>
    Private Const PivotSize As Double = 14
    Private ReadOnly _center As New Point(Reach, Reach)
    Private ReadOnly _leg As New Line With {.Stroke = Brushes.DimGray, .StrokeThickness = 3}
    Private _drawing As Boolean
    Private _radius As Double
    Private _start As Double
    Private _last As Double
    Private _sweep As Double
    Private _preview As Path

    Public Sub New(properties As Func(Of ShapeProperties))
        MyBase.New(properties)
        Width = 2 * Reach
        Height = 2 * Reach
        ' An alpha of 1 keeps the square almost invisible while giving it a non-null background,
        ' so presses anywhere on it reach the mouse handlers.
        Surface.Background = New SolidColorBrush(Color.FromArgb(1, 255, 255, 255))
        _leg.X1 = _center.X
        _leg.Y1 = _center.Y
        Surface.Children.Add(_leg)
        Dim pivot As New Ellipse With {.Width = 2 * PivotSize, .Height = 2 * PivotSize, .Fill = Brushes.DimGray}
        Canvas.SetLeft(pivot, _center.X - PivotSize)
        Canvas.SetTop(pivot, _center.Y - PivotSize)
        Surface.Children.Add(pivot)
        Dim close As Button = NewCloseButton()
        Canvas.SetLeft(close, _center.X + 20)
        Canvas.SetTop(close, _center.Y - 48)
        Surface.Children.Add(close)
        ' Before the first stroke, the leg points straight right with a length of 100.
        ShowLeg(0, 100)
    End Sub

    ''' <summary>
    ''' Screen Y grows downward, so angles run clockwise from the right; for example, 90 with
    ''' distance 50 gives (250, 300), below the pivot.
    ''' </summary>
    Private Function AtAngle(degree As Double, distance As Double) As Point
        Dim a As Double = degree * Math.PI / 180
        Return _center + New Vector(distance * Math.Cos(a), distance * Math.Sin(a))
    End Function

    Private Sub ShowLeg(degree As Double, distance As Double)
        Dim tip As Point = AtAngle(degree, distance)
        _leg.X2 = tip.X
        _leg.Y2 = tip.Y
    End Sub

    ''' <summary>
    ''' The arc around center from the start angle over the sweep (positive is clockwise); a full circle from 360.
    ''' </summary>
    Private Shared Function Arc(center As Point, radius As Double, start As Double, sweep As Double) As Geometry
        ' A sweep of 360 or more in either direction becomes a whole ellipse, because an
        ' ArcSegment cannot join a point to itself.
        If Math.Abs(sweep) >= 360 Then Return New EllipseGeometry(center, radius, radius)
        Dim a As Double = start * Math.PI / 180
        Dim b As Double = (start + sweep) * Math.PI / 180
        Dim figure As New PathFigure With {.StartPoint = center + New Vector(radius * Math.Cos(a), radius * Math.Sin(a))}
        ' The large-arc flag is set past 180 degrees and the sign picks the direction; for
        ' example, start 0 and sweep -90 runs counterclockwise from the right point up to the top
        ' point.
        figure.Segments.Add(New ArcSegment(center + New Vector(radius * Math.Cos(b), radius * Math.Sin(b)), New Size(radius, radius), 0,
                                           Math.Abs(sweep) > 180, If(sweep > 0, SweepDirection.Clockwise, SweepDirection.Counterclockwise), True))
        Return New PathGeometry({figure})
    End Function

    Private Function AngleAt(p As Point) As Double
        ' Atan2 gives -180 to 180 in the same clockwise convention as AtAngle.
        Return Math.Atan2(p.Y - _center.Y, p.X - _center.X) * 180 / Math.PI
    End Function

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Dim p As Point = e.GetPosition(Me)
        _radius = (p - _center).Length
        If _radius <= PivotSize Then
            BeginMove(e)
            Return
        End If
        _drawing = True
        ' _last holds the raw angle of the previous position, so that OnMouseMove can add up small
        ' turns across the ±180 seam.
        _start = AngleAt(p)
        _last = _start
        _sweep = 0
        _preview = Styled(New Path())
        Surface.Children.Add(_preview)
        ShowLeg(_start, _radius)
        CaptureMouse()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not _drawing Then Return
        Dim angle As Double = AngleAt(e.GetPosition(Me))
        ' The step is unwrapped into (-180, 180]; for example, a move from 170 to -175 gives -345,
        ' which becomes +15.
        Dim turn As Double = angle - _last
        If turn > 180 Then turn -= 360
        If turn <= -180 Then turn += 360
        _last = angle
        ' The running sweep is clamped at one full turn either way, so dragging beyond a circle
        ' keeps it a circle and dragging back shrinks it again.
        _sweep = Math.Max(-360, Math.Min(360, _sweep + turn))
        _preview.Data = Arc(_center, _radius, _start, _sweep)
        ShowLeg(_start + _sweep, _radius)
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If Not _drawing Then Return
        _drawing = False
        ReleaseMouseCapture()
        Surface.Children.Remove(_preview)
        ' The preview is removed in every case, but strokes under one degree raise nothing.
        If Math.Abs(_sweep) >= 1 Then
            Dim box As Rect = Arc(_center, _radius, _start, _sweep).Bounds
            Dim bounds As Rect
            ' The arc's box corners and its two end points go to Place; the list it returns and
            ' bounds as it leaves it are what the event carries.
            Dim points As List(Of Point) = Place({box.TopLeft, AtAngle(_start, _radius), AtAngle(_start + _sweep, _radius), box.BottomRight}, 3, bounds)
            ' The centre keeps its offset from the box corner; for example, box corner (100, 150)
            ' and centre (250, 250) give offset (150, 100), so points(0) = (600, 400) puts the
            ' centre at (750, 500).
            Dim drawn As Path = Styled(New Path With {.Data = Arc(points(0) + (_center - box.TopLeft), _radius, _start, _sweep)})
            ' The finish angle is start plus sweep unreduced, so start 170 with sweep 30 gives
            ' 200.
            RaiseEvent DrawingComplete(drawn, points, "Compass", _start, _start + _sweep, bounds, Me)
        End If
    End Sub
End Class
End Namespace
