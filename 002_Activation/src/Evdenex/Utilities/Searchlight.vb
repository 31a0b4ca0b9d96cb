Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Namespace Global.Evdenex.Utilities
''' <summary>
''' Darkens the screen but for a round light, dragged to move it and sized by the wheel. The light starts in the
''' middle of the window, or over the rectangle given to SetLightRect.
''' </summary>
Public Class Searchlight
    Inherits UtilityControl

    Private ReadOnly _dark As New Path With {.Fill = New SolidColorBrush(Color.FromArgb(&HD0, 0, 0, 0))}
    Private ReadOnly _light As New Ellipse With {.Fill = New SolidColorBrush(Color.FromArgb(1, 0, 0, 0))}
    Private _bounds As Rect = Rect.Empty

    Public Sub New()
        Surface.Children.Add(_dark)
        Surface.Children.Add(_light)
        Dim close As Button = NewCloseButton()
        Canvas.SetTop(close, 8)
        Surface.Children.Add(close)
        AddHandler SizeChanged, Sub()
                                    Canvas.SetLeft(close, ActualWidth - 36)
                                    If _bounds.IsEmpty Then _bounds = New Rect(ActualWidth / 2 - 150, ActualHeight / 2 - 150, 300, 300)
                                    SetLightRect(_bounds)
                                End Sub
    End Sub

    ''' <summary>
    ''' Puts the light over this rectangle of the window.
    ''' </summary>
    Public Sub SetLightRect(bounds As Rect)
        _bounds = bounds
        Canvas.SetLeft(_light, bounds.Left)
        Canvas.SetTop(_light, bounds.Top)
        _light.Width = bounds.Width
        _light.Height = bounds.Height
        _dark.Data = New CombinedGeometry(GeometryCombineMode.Exclude, New RectangleGeometry(New Rect(0, 0, ActualWidth, ActualHeight)), New EllipseGeometry(bounds))
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        BeginMove(e)
    End Sub

    Protected Overrides Sub MoveBy(dx As Double, dy As Double)
        SetLightRect(Rect.Offset(_bounds, dx, dy))
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseWheelEventArgs)
        Dim grow As Double = If(e.Delta > 0, 20, -20)
        If _bounds.Width + 2 * grow >= 40 Then SetLightRect(Rect.Inflate(_bounds, grow, grow))
    End Sub
End Class
End Namespace
