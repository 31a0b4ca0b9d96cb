Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Namespace Global.Evdenex.Ex.Extensions
''' <summary>
''' Loading, resizing and encoding of WPF bitmaps.
''' </summary>
Public Module BitmapSourceExtension
    ''' <summary>
    ''' Decodes the whole stream at once, so the stream may be closed afterwards.
    ''' </summary>
    Public Function FromStream(stream As Stream) As BitmapImage
        Dim bitmap As New BitmapImage()
        bitmap.BeginInit()
        bitmap.CacheOption = BitmapCacheOption.OnLoad
        bitmap.StreamSource = stream
        bitmap.EndInit()
        Return bitmap
    End Function

    ''' <summary>
    ''' The bitmap scaled by the factor on both sides (0.5 halves it), without redrawing it.
    ''' </summary>
    <Extension>
    Public Function FastResize(source As BitmapSource, scale As Double) As BitmapSource
        Dim resized As New TransformedBitmap(source, New ScaleTransform(scale, scale))
        resized.Freeze()
        Return resized
    End Function

    ''' <summary>
    ''' The bitmap drawn into a new one of width x height pixels at 96 DPI.
    ''' </summary>
    <Extension>
    Public Function CreateResizedImage(source As BitmapSource, width As Integer, height As Integer) As BitmapSource
        Dim visual As New DrawingVisual()
        RenderOptions.SetBitmapScalingMode(visual, BitmapScalingMode.HighQuality)
        Using context As DrawingContext = visual.RenderOpen()
            context.DrawImage(source, New Rect(0, 0, width, height))
        End Using
        Dim target As New RenderTargetBitmap(width, height, 96, 96, PixelFormats.Pbgra32)
        target.Render(visual)
        target.Freeze()
        Return target
    End Function

    ''' <summary>
    ''' The bitmap encoded in the format of the file extension (".jpg", "png", ...); PNG for any other.
    ''' </summary>
    <Extension>
    Public Function ToBytes(source As BitmapSource, extension As String) As Byte()
        Dim encoder As BitmapEncoder
        Select Case If(extension, String.Empty).TrimStart("."c).ToLowerInvariant()
            Case "jpg", "jpeg"
                encoder = New JpegBitmapEncoder()
            Case "bmp"
                encoder = New BmpBitmapEncoder()
            Case "gif"
                encoder = New GifBitmapEncoder()
            Case "tif", "tiff"
                encoder = New TiffBitmapEncoder()
            Case Else
                encoder = New PngBitmapEncoder()
        End Select
        encoder.Frames.Add(BitmapFrame.Create(source))
        Using stream As New MemoryStream()
            encoder.Save(stream)
            Return stream.ToArray()
        End Using
    End Function
End Module
End Namespace
