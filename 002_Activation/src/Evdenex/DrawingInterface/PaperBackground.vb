Namespace Global.Evdenex.DrawingInterface
''' <summary>
''' A page background. It holds no WPF types, so that it stores as JSON (AppSettings keeps the
''' default background that way). A new one is plain white.
''' </summary>
Public Class PaperBackground
    Public Property Type As BgType = BgType.SolidColor
    ''' <summary>A colour as ColorConverter reads it, e.g. "#FFFFFFFF".</summary>
    Public Property ColorString As String = "#FFFFFFFF"
    ''' <summary>An image path; a leading "$" stands for the board's cache folder.</summary>
    Public Property ImageURIString As String
    Public Property ImageBase64String As String
    Public Property Opacity As Double = 1
    Public Property PicturePosition As PicturePositionEnum = PicturePositionEnum.Tile

    ''' <summary>
    ''' Whether the image kinds apply, rather than the colour kinds.
    ''' </summary>
    Friend Function IsImage() As Boolean
        Select Case Type
            Case BgType.Image, BgType.ImgUri, BgType.ImgFile, BgType.ImageFileBase, BgType.UserDefinedImage, BgType.Picture, BgType.PictureTile
                Return True
        End Select
        Return False
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim other = TryCast(obj, PaperBackground)
        Return other IsNot Nothing AndAlso other.Type = Type AndAlso String.Equals(other.ColorString, ColorString, StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(other.ImageURIString, ImageURIString) AndAlso String.Equals(other.ImageBase64String, ImageBase64String) AndAlso
            other.Opacity = Opacity AndAlso other.PicturePosition = PicturePosition
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Type.GetHashCode() Xor If(ImageURIString, String.Empty).GetHashCode()
    End Function
End Class
End Namespace
