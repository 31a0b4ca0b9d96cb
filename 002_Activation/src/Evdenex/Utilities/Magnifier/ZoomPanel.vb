Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Namespace Global.Evdenex.Utilities.Magnifier
''' <summary>
''' A magnifying glass over the board: a square lens, dragged to move it, that shows the paper under it (Zoomvb, a
''' brush on the paper) enlarged; the wheel changes the enlargement. The paper lies at (VsX, VsY) in the window,
''' and the lens stays within VsW by VsH. It starts in the middle of the window, or over the rectangle given to
''' SetZoomRect.
''' </summary>
Public Class ZoomPanel
    Inherits UtilityControl

    Private ReadOnly _lens As New Border With {.BorderBrush = Brushes.DimGray, .BorderThickness = New Thickness(3), .Background = Brushes.White}
    Private ReadOnly _view As New Border()
    Private _zoomvb As VisualBrush
    Private _bounds As Rect = Rect.Empty
    Private _zoom As Double = 2

    Public Property VsX As Double
    Public Property VsY As Double
    Public Property VsW As Double
    Public Property VsH As Double

    Public Sub New()
        Dim close As Button = NewCloseButton()
        close.HorizontalAlignment = HorizontalAlignment.Right
        close.VerticalAlignment = VerticalAlignment.Top
        Dim inside As New Grid()
        inside.Children.Add(_view)
        inside.Children.Add(close)
        _lens.Child = inside
        AddHandler _lens.MouseLeftButtonDown, Sub(sender, e) BeginMove(e)
        Surface.Children.Add(_lens)
        AddHandler Loaded, Sub()
                               If _bounds.IsEmpty Then SetZoomRect(New Rect(ActualWidth / 2 - 150, ActualHeight / 2 - 150, 300, 300))
                           End Sub
    End Sub

    Public Property Zoomvb As VisualBrush
        Get
            Return _zoomvb
        End Get
        Set(value As VisualBrush)
            _zoomvb = value
            _zoomvb.ViewboxUnits = BrushMappingMode.Absolute
            _zoomvb.Stretch = Stretch.Fill
            _view.Background = value
            If Not _bounds.IsEmpty Then SetZoomRect(_bounds)
        End Set
    End Property

    ''' <summary>
    ''' Puts the lens over this rectangle of the window.
    ''' </summary>
    Public Sub SetZoomRect(bounds As Rect)
        If VsW > 0 AndAlso VsH > 0 Then
            bounds.X = Math.Max(0, Math.Min(VsW - bounds.Width, bounds.X))
            bounds.Y = Math.Max(0, Math.Min(VsH - bounds.Height, bounds.Y))
        End If
        _bounds = bounds
        Canvas.SetLeft(_lens, bounds.X)
        Canvas.SetTop(_lens, bounds.Y)
        _lens.Width = bounds.Width
        _lens.Height = bounds.Height
        If _zoomvb Is Nothing Then Return
        ' The part of the paper under the lens's centre, 1/zoom of the lens's size.
        Dim center As Point = New Point(bounds.X + bounds.Width / 2 - VsX, bounds.Y + bounds.Height / 2 - VsY)
        _zoomvb.Viewbox = New Rect(center.X - bounds.Width / (2 * _zoom), center.Y - bounds.Height / (2 * _zoom), bounds.Width / _zoom, bounds.Height / _zoom)
    End Sub

    Protected Overrides Sub MoveBy(dx As Double, dy As Double)
        SetZoomRect(Rect.Offset(_bounds, dx, dy))
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
        _zoom = Math.Max(1.5, Math.Min(6, _zoom + If(e.Delta > 0, 0.5, -0.5)))
        SetZoomRect(_bounds)
    End Sub
End Class
End Namespace
