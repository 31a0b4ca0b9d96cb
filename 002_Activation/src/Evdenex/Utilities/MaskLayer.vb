Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Namespace Global.Evdenex.Utilities
''' <summary>
''' A cover over the screen that hides the board until it is dragged away. It starts over the whole window, or over
''' the rectangle given to SetMaskRect.
''' </summary>
Public Class MaskLayer
    Inherits UtilityControl

    Private ReadOnly _cover As New Border With {.Background = New SolidColorBrush(Color.FromRgb(&H30, &H30, &H30))}
    Private _placed As Boolean

    Public Sub New()
        Dim close As Button = NewCloseButton()
        close.HorizontalAlignment = HorizontalAlignment.Right
        close.VerticalAlignment = VerticalAlignment.Top
        _cover.Child = close
        AddHandler _cover.MouseLeftButtonDown, Sub(sender, e) BeginMove(e)
        Surface.Children.Add(_cover)
        AddHandler Loaded, Sub()
                               If Not _placed Then SetMaskRect(New Rect(0, 0, ActualWidth, ActualHeight))
                           End Sub
    End Sub

    ''' <summary>
    ''' Puts the cover over this rectangle of the window.
    ''' </summary>
    Public Sub SetMaskRect(bounds As Rect)
        _placed = True
        Canvas.SetLeft(_cover, bounds.Left)
        Canvas.SetTop(_cover, bounds.Top)
        _cover.Width = bounds.Width
        _cover.Height = bounds.Height
    End Sub

    Protected Overrides Sub MoveBy(dx As Double, dy As Double)
        Canvas.SetLeft(_cover, Canvas.GetLeft(_cover) + dx)
        Canvas.SetTop(_cover, Canvas.GetTop(_cover) + dy)
    End Sub
End Class
End Namespace
