Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports Forms = System.Windows.Forms
Imports Gdi = System.Drawing
Namespace Global.Evdenex.Carbon
''' <summary>
''' The floating capture button the board places on its other screens. Dragging moves it; a click without a move hides
''' it, copies a picture of the screen it stands on to the clipboard, for pasting on the board, and shows it again.
''' </summary>
Public Class DraggablePopup
    Inherits Window

    Public Sub New()
        WindowStyle = WindowStyle.None
        AllowsTransparency = True
        Background = Brushes.Transparent
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        Topmost = True
        SizeToContent = SizeToContent.WidthAndHeight
        ToolTip = "Copy this screen"
        Content = New Border With {
            .Width = 56, .Height = 56, .CornerRadius = New CornerRadius(28), .Background = Brushes.SteelBlue,
            .Child = New TextBlock With {.Text = ChrW(&H2702), .FontSize = 28, .Foreground = Brushes.White,
                                         .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}}
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        Dim before As New Point(Left, Top)
        DragMove()
        If before = New Point(Left, Top) Then CopyScreen()
    End Sub

    Private Sub CopyScreen()
        Dim bounds As Gdi.Rectangle = Forms.Screen.FromHandle(New WindowInteropHelper(Me).Handle).Bounds
        Hide()
        ' Gives the desktop time to take the hidden button off the screen before it is copied.
        System.Threading.Thread.Sleep(200)
        Using shot As New Gdi.Bitmap(bounds.Width, bounds.Height)
            Using g = Gdi.Graphics.FromImage(shot)
                g.CopyFromScreen(bounds.Location, Gdi.Point.Empty, bounds.Size)
            End Using
            Forms.Clipboard.SetImage(shot)
        End Using
        Show()
    End Sub
End Class
End Namespace
