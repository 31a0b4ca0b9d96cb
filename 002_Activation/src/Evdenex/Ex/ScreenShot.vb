Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Namespace Global.Evdenex.Ex
''' <summary>
''' Copies of what the screen shows, in device pixels.
''' </summary>
Public NotInheritable Class ScreenShot
    Public Shared Function CopyPrimaryScreen() As Bitmap
        ' The primary monitor's bounds are in device pixels, with its top-left at the virtual
        ' screen's origin 0,0.
        Dim b As Rectangle = System.Windows.Forms.Screen.PrimaryScreen.Bounds
        Return CopyScreen(b.X, b.Y, b.Width, b.Height)
    End Function

    Public Shared Function CopyScreen(x As Integer, y As Integer, width As Integer, height As Integer) As Bitmap
        ' The bitmap is exactly the size of the region, so a width or height of zero or less makes
        ' the Bitmap constructor throw.
        Dim bitmap As New Bitmap(width, height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bitmap)
            ' Screen pixels from (x, y) are drawn at the bitmap's 0,0, so a 200x100 region at
            ' 100,50 fills the whole bitmap.
            g.CopyFromScreen(x, y, 0, 0, New Size(width, height), CopyPixelOperation.SourceCopy)
        End Using
        Return bitmap
    End Function

    ''' <summary>
    ''' The bitmap encoded in the format of the file extension (".jpg", "png", ...); PNG for any other.
    ''' </summary>
    Public Shared Function ToBytes(bitmap As Bitmap, extension As String) As Byte()
        Dim format As ImageFormat
        ' Nothing becomes empty and one leading dot is dropped, so ".JPG", "jpg" and "Jpeg" all
        ' pick JPEG.
        Select Case If(extension, String.Empty).TrimStart("."c).ToLowerInvariant()
            Case "jpg", "jpeg"
                format = ImageFormat.Jpeg
            Case "bmp"
                format = ImageFormat.Bmp
            Case "gif"
                format = ImageFormat.Gif
            Case "tif", "tiff"
                format = ImageFormat.Tiff
            Case Else
                format = ImageFormat.Png
        End Select
        Using stream As New MemoryStream()
            bitmap.Save(stream, format)
            Return stream.ToArray()
        End Using
    End Function
End Class
End Namespace
