Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Namespace Global.Evdenex.Utilities.ImageCropper

''' <summary>
''' This control raises ImageCropped only with Rectangle.
''' </summary>
Public Enum CropperTypeEnum
    Rectangle
    Stream
End Enum

Public Enum CustomEventEnum
    Close
End Enum

Namespace Delegates
    ''' <summary>
    ''' The handler of CustomEvent, whose only value is Close.
    ''' </summary>
    Public Delegate Sub CustomEventHandler(sender As Object, e As CustomEventEnum)
End Namespace

''' <summary>
''' Screenshot panel. Its button hides the panel's window, takes a picture of WorkingBounds and shows it over the
''' screen; the rectangle dragged on it is raised as ImageCropped, with the rectangle in WorkingBounds' units from
''' its top left corner (Escape or the right button cancels). CustomEvent Close is raised when the panel goes.
''' </summary>
Public Class ImageCropperControlPanel
    Inherits UserControl

    ''' <summary>
    ''' The image is cut at the screen's pixel resolution, while bounds is in device-independent
    ''' units from WorkingBounds' top left corner.
    ''' </summary>
    Public Event ImageCropped(image As BitmapSource, bounds As Int32Rect, type As CropperTypeEnum)
    Public Event CustomEvent As Delegates.CustomEventHandler

    ''' <summary>
    ''' The screen area to crop from, in device-independent units.
    ''' </summary>
    Public Property WorkingBounds As Rect

    Public Sub New()
        Dim crop As New Button With {.Content = ChrW(&H2702), .FontSize = 24, .Width = 64, .Height = 48, .Margin = New Thickness(8)}
        AddHandler crop.Click, AddressOf CropAsync
        Content = crop
        ' Close is raised whenever the panel is unloaded.
        AddHandler Unloaded, Sub() RaiseEvent CustomEvent(Me, CustomEventEnum.Close)
    End Sub

    Private Async Sub CropAsync(sender As Object, e As RoutedEventArgs)
        Dim panel As Window = Window.GetWindow(Me)
        ' M11 and M22 scale device-independent units to pixels; at 1.5, a width of 100 units is
        ' 150 pixels. The scale is read while the panel is still shown.
        Dim toDevice As Matrix = PresentationSource.FromVisual(Me).CompositionTarget.TransformToDevice
        panel.Hide()
        ' Lets the hidden panel leave the screen before the picture is taken.
        Await Task.Delay(300)
        Dim picture As BitmapSource = Capture(WorkingBounds, toDevice)
        ' The overlay covers WorkingBounds exactly with the captured picture as its background, so
        ' the screen appears frozen during the drag.
        Dim overlay As New Window With {.WindowStyle = WindowStyle.None, .ResizeMode = ResizeMode.NoResize, .ShowInTaskbar = False, .Topmost = True,
            .Left = WorkingBounds.Left, .Top = WorkingBounds.Top, .Width = WorkingBounds.Width, .Height = WorkingBounds.Height,
            .Background = New ImageBrush(picture), .Cursor = Cursors.Cross}
        Dim area As New Canvas()
        Dim selection As New Rectangle With {.Stroke = Brushes.Red, .StrokeThickness = 2, .StrokeDashArray = New DoubleCollection({4, 2})}
        area.Children.Add(selection)
        overlay.Content = area
        ' The handlers below share these two locals; from stays Nothing until a left press, and
        ' the Closed handler relies on that.
        Dim from As Point? = Nothing
        Dim chosen As Rect = Rect.Empty
        AddHandler overlay.MouseLeftButtonDown, Sub(o, args)
                                                    from = args.GetPosition(area)
                                                    ' Mouse capture keeps the moves and the release
                                                    ' arriving while the button is held.
                                                    area.CaptureMouse()
                                                End Sub
        AddHandler overlay.MouseMove, Sub(o, args)
                                          If Not from.HasValue Then Return
                                          ' A Rect built from two corners handles a drag in any
                                          ' direction, and the intersection keeps the selection
                                          ' inside the overlay; it is empty when nothing overlaps.
                                          chosen = Rect.Intersect(New Rect(from.Value, args.GetPosition(area)), New Rect(0, 0, area.ActualWidth, area.ActualHeight))
                                          If chosen.IsEmpty Then Return
                                          Canvas.SetLeft(selection, chosen.X)
                                          Canvas.SetTop(selection, chosen.Y)
                                          selection.Width = chosen.Width
                                          selection.Height = chosen.Height
                                      End Sub
        AddHandler overlay.MouseLeftButtonUp, Sub(o, args)
                                                  area.ReleaseMouseCapture()
                                                  ' Releasing the left button closes the overlay; the
                                                  ' crop itself is done in Closed, which every way of
                                                  ' closing passes through.
                                                  overlay.Close()
                                              End Sub
        AddHandler overlay.MouseRightButtonUp, Sub() overlay.Close()
        AddHandler overlay.KeyDown, Sub(o, args)
                                        If args.Key = Key.Escape Then overlay.Close()
                                    End Sub
        AddHandler overlay.Closed, Sub()
                                       ' The panel comes back in every case, before the checks
                                       ' below.
                                       panel.Show()
                                       ' The crop is raised only after a press and for a selection
                                       ' at least 2 by 2 units.
                                       If Not from.HasValue OrElse chosen.IsEmpty OrElse chosen.Width < 2 OrElse chosen.Height < 2 Then Return
                                       ' For example, chosen (10, 20, 100, 50) at scale 1.5 gives
                                       ' pixels (15, 30, 150, 75).
                                       Dim pixels As New Int32Rect(CInt(chosen.X * toDevice.M11), CInt(chosen.Y * toDevice.M22),
                                                                   CInt(chosen.Width * toDevice.M11), CInt(chosen.Height * toDevice.M22))
                                       ' Rounding can push the pixel rectangle past the picture's
                                       ' edge, and CroppedBitmap needs it to lie inside.
                                       pixels.Width = Math.Min(pixels.Width, picture.PixelWidth - pixels.X)
                                       pixels.Height = Math.Min(pixels.Height, picture.PixelHeight - pixels.Y)
                                       RaiseEvent ImageCropped(New CroppedBitmap(picture, pixels), New Int32Rect(CInt(chosen.X), CInt(chosen.Y), CInt(chosen.Width), CInt(chosen.Height)), CropperTypeEnum.Rectangle)
                                   End Sub
        ' Activating the overlay gives it the keyboard, so its KeyDown handler sees Escape.
        overlay.Show()
        overlay.Activate()
    End Sub

    ''' <summary>
    ''' A picture of the screen area, given in device-independent units, at the screen's own resolution.
    ''' </summary>
    Private Shared Function Capture(area As Rect, toDevice As Matrix) As BitmapSource
        ' CopyFromScreen works in screen pixels, so the origin and size are both scaled from
        ' units.
        Dim x As Integer = CInt(area.X * toDevice.M11)
        Dim y As Integer = CInt(area.Y * toDevice.M22)
        Using shot As New System.Drawing.Bitmap(CInt(area.Width * toDevice.M11), CInt(area.Height * toDevice.M22))
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(shot)
                g.CopyFromScreen(x, y, 0, 0, shot.Size)
            End Using
            Using stream As New MemoryStream()
                shot.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                stream.Position = 0
                ' OnLoad reads every pixel at once, so the frame stays usable after the stream and
                ' the bitmap are disposed.
                Return BitmapFrame.Create(stream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
            End Using
        End Using
    End Function
End Class
End Namespace
