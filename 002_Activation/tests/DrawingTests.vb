Imports Evdenex.DrawingInterface
Imports Newtonsoft.Json
Imports Xunit

Public Class DrawingTests

    ' AppSettings keeps the default page background as JSON, and the toolbar marks the background
    ' that Equals the stored one as the favourite.
    <Fact>
    Public Sub StoredDefaultBackgroundMatchesItsButtonOnly()
        Dim image As New PaperBackground() With {.Type = BgType.Image, .ImageURIString = "c:\cache\a.png", .PicturePosition = PicturePositionEnum.Stretch, .Opacity = 0.5}
        ' The serialise-and-read-back round trip stands in for the stored setting, so Equals is
        ' checked on an object rebuilt by Json.NET, not on the same instance.
        Dim stored As PaperBackground = JsonConvert.DeserializeObject(Of PaperBackground)(JsonConvert.SerializeObject(image))

        Assert.True(stored.Equals(New PaperBackground() With {.Type = BgType.Image, .ImageURIString = "c:\cache\a.png", .PicturePosition = PicturePositionEnum.Stretch, .Opacity = 0.5}))
        ' Changing only the image path, or below only the picture position, must break equality,
        ' so both fields take part in Equals.
        Assert.False(stored.Equals(New PaperBackground() With {.Type = BgType.Image, .ImageURIString = "c:\cache\b.png", .PicturePosition = PicturePositionEnum.Stretch, .Opacity = 0.5}))
        Assert.False(stored.Equals(New PaperBackground() With {.Type = BgType.Image, .ImageURIString = "c:\cache\a.png", .PicturePosition = PicturePositionEnum.Tile, .Opacity = 0.5}))

        ' A new background is the white one.
        Dim white As PaperBackground = JsonConvert.DeserializeObject(Of PaperBackground)(JsonConvert.SerializeObject(New PaperBackground()))
        ' A default PaperBackground must come back from JSON as a solid colour of #FFFFFFFF; the
        ' black one with the same type differs, so the colour string counts in Equals.
        Assert.True(white.Equals(New PaperBackground() With {.Type = BgType.SolidColor, .ColorString = "#FFFFFFFF"}))
        Assert.False(white.Equals(New PaperBackground() With {.Type = BgType.SolidColor, .ColorString = "#FF000000"}))
    End Sub
End Class
