Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Namespace Global.Evdenex.Utilities
''' <summary>
''' A half-circle protractor. A stroke along its rim draws the angle between the rays to where it began and ended,
''' shown in degrees while drawing and raised as DrawingComplete with start and finish in degrees; a press inside
''' the rim moves the protractor, and the wheel turns it.
''' </summary>
Public Class Protractor
    Inherits UtilityControl

    Public Event DrawingComplete(shape As Shape, points As List(Of Point), toolName As String, start As Double, finish As Double, bounds As Rect, control As UtilityControl)

    ''' <summary>
    ''' The control is 400 wide and 220 high, with the centre at (200, 200), 20 above the bottom
    ''' edge of the base strip.
    ''' </summary>
    Private Const Radius As Double = 200
    ''' <summary>
    ''' Presses 170 or more from the centre and above the base line draw; that includes the corners
    ''' beyond the rim.
    ''' </summary>
    Private Const RimWidth As Double = 30
    Private ReadOnly _center As New Point(Radius, Radius)
    Private ReadOnly _reading As New TextBlock With {.FontSize = 20}
    Private _drawing As Boolean
    Private _from As Double
    Private _to As Double
    Private _preview As Polyline

    Public Sub New(properties As Func(Of ShapeProperties))
        MyBase.New(properties)
        Width = 2 * Radius
        Height = Radius + 20
        RenderTransform = New RotateTransform()
        ' With 200 / 220 as the vertical origin, the rotation pivots on the protractor's centre
        ' and not on the middle of the control.
        RenderTransformOrigin = New Point(0.5, Radius / Height)
        ' The outline is the 20-high base strip joined to a half-circle of radius 200 over the
        ' top.
        Surface.Children.Add(New Path With {.Data = Geometry.Parse("M0,220 L0,200 A200,200 0 0 1 400,200 L400,220 Z"), .Fill = New SolidColorBrush(Color.FromArgb(&HC0, &HF5, &HF5, &HDC)), .Stroke = Brushes.Gray})
        For degree As Integer = 0 To 180
            ' The ticks are 16 long every 10 degrees, 10 long every 5 degrees and 5 long
            ' otherwise, with a label 28 in from the rim every 10 degrees.
            Dim length As Double = If(degree Mod 10 = 0, 16, If(degree Mod 5 = 0, 10, 5))
            Dim outer As Point = AtAngle(degree, Radius)
            Dim inner As Point = AtAngle(degree, Radius - length)
            Surface.Children.Add(New Line With {.X1 = outer.X, .Y1 = outer.Y, .X2 = inner.X, .Y2 = inner.Y, .Stroke = Brushes.Black, .StrokeThickness = 0.7})
            If degree Mod 10 = 0 Then
                Dim label As New TextBlock With {.Text = CStr(degree), .FontSize = 10}
                Dim at As Point = AtAngle(degree, Radius - 28)
                Canvas.SetLeft(label, at.X - 8)
                Canvas.SetTop(label, at.Y - 7)
                Surface.Children.Add(label)
            End If
        Next
        ' These two strokes mark the centre: one horizontal and 16 wide, the other rising 8 above
        ' the base line.
        Surface.Children.Add(New Line With {.X1 = Radius - 8, .Y1 = Radius, .X2 = Radius + 8, .Y2 = Radius, .Stroke = Brushes.Black})
        Surface.Children.Add(New Line With {.X1 = Radius, .Y1 = Radius - 8, .X2 = Radius, .Y2 = Radius, .Stroke = Brushes.Black})
        Canvas.SetLeft(_reading, Radius - 20)
        Canvas.SetTop(_reading, Radius - 110)
        Surface.Children.Add(_reading)
        Dim close As Button = NewCloseButton()
        Canvas.SetLeft(close, Radius - 14)
        Canvas.SetTop(close, Radius - 60)
        Surface.Children.Add(close)
    End Sub

    ' The point at the given distance from the centre, at the given reading (0 to the right, 90 straight up).
    Private Function AtAngle(degree As Double, distance As Double) As Point
        Dim a As Double = degree * Math.PI / 180
        ' Y is subtracted because the screen's Y grows downward, so a reading of 90 gives (200,
        ' 0), the top of the arc.
        Return New Point(_center.X + distance * Math.Cos(a), _center.Y - distance * Math.Sin(a))
    End Function

    ' The reading at p; below the base line it stays at the nearer end of the scale.
    Private Function ReadingAt(p As Point) As Double
        Dim v As Vector = p - _center
        ' For example, (250, 210) lies below the base line on the right and reads 0.
        If v.Y > 0 Then Return If(v.X >= 0, 0, 180)
        Return Math.Atan2(-v.Y, v.X) * 180 / Math.PI
    End Function

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Dim p As Point = e.GetPosition(Me)
        Dim distance As Double = (p - _center).Length
        If distance < Radius - RimWidth OrElse p.Y > _center.Y Then
            BeginMove(e)
            Return
        End If
        _drawing = True
        _from = ReadingAt(p)
        _to = _from
        _preview = Styled(New Polyline())
        Surface.Children.Add(_preview)
        ShowPreview()
        CaptureMouse()
    End Sub

    Private Sub ShowPreview()
        ' The preview runs from the start ray through the centre to the current ray, the same
        ' three points the finished angle uses.
        _preview.Points = New PointCollection({AtAngle(_from, Radius), _center, AtAngle(_to, Radius)})
        ' For example, a stroke from 30 to 75 shows 45°.
        _reading.Text = Math.Round(Math.Abs(_to - _from)).ToString() & ChrW(&HB0)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If Not _drawing Then Return
        _to = ReadingAt(e.GetPosition(Me))
        ShowPreview()
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonUp(e)
        If Not _drawing Then Return
        _drawing = False
        ReleaseMouseCapture()
        Surface.Children.Remove(_preview)
        ' Strokes under half a degree raise nothing, though the preview is always removed.
        If Math.Abs(_to - _from) >= 0.5 Then
            Dim bounds As Rect
            Dim points As List(Of Point) = Place({AtAngle(_from, Radius), _center, AtAngle(_to, Radius)}, 3, bounds)
            Dim angle As Polyline = Styled(New Polyline With {.Points = New PointCollection(points)})
            ' Start and finish are scale readings from 0 to 180 that grow counterclockwise, unlike
            ' the clockwise degrees of Compasses.
            RaiseEvent DrawingComplete(angle, points, "Protractor", _from, _to, bounds, Me)
        End If
    End Sub
End Class
End Namespace
