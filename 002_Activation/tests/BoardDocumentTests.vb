Imports System.IO
Imports System.IO.Compression
Imports Evdenex.DrawingInterface
Imports Evdenex.DrawingLib
Imports Xunit

' The board's package file (FileSavePackage, FileOpenPackage, Apps, DoDrop of a package) and the rule that decides
' whether a change of a page is an undo step.
Public Class BoardDocumentTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder, and Dispose
    ''' removes that folder recursively.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "board-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    Private Function WriteFile(name As String, content As String) As String
        Dim file As String = Path.Combine(_folder, name)
        IO.File.WriteAllText(file, content)
        Return file
    End Function

    ''' <summary>
    ''' The files are written for real so that Save has something to pack. Page one sets every field
    ''' the round trip checks: an image background that shares its file with an image element, a
    ''' video, links with three schemes, and a xaml element. Page two sets only a solid colour
    ''' background.
    ''' </summary>
    Private Function SamplePages() As List(Of PaperData)
        Dim picture As String = WriteFile("picture.png", "picture bytes")
        Dim video As String = WriteFile("clip.mp4", "video bytes")
        Dim first As New PaperData With {
            .Width = 1920, .Height = 1080, .DualScreen = True, .Ink = New Byte() {1, 2, 3, 4},
            .Background = New PaperBackground With {.Type = BgType.ImgUri, .ImageURIString = picture, .PicturePosition = PicturePositionEnum.Contain, .Opacity = 0.5}}
        first.Elements.Add(New PaperElement With {.Kind = "image", .Source = picture, .X = 10, .Y = 20, .Width = 300, .Height = 200, .Angle = 30, .FlipX = True, .Locked = True, .Group = "g1"})
        first.Elements.Add(New PaperElement With {.Kind = "video", .Source = video, .X = 5, .Y = 6, .Width = 480, .Height = 270, .Show = ElementShowKind.Icon})
        first.Elements.Add(New PaperElement With {.Kind = "link", .Source = "k12://?from=deskpro&title=Lesson", .Show = ElementShowKind.Hidden})
        first.Elements.Add(New PaperElement With {.Kind = "link", .Source = "https://example.org/page"})
        first.Elements.Add(New PaperElement With {.Kind = "link", .Source = "classgame://?title=Game"})
        first.Elements.Add(New PaperElement With {.Kind = "xaml", .Source = "<Line X2=""40"" />", .FlipY = True})
        Dim second As New PaperData With {.Width = 800, .Height = 600, .Background = New PaperBackground With {.Type = BgType.SolidColor, .ColorString = "#FF000000"}}
        Return New List(Of PaperData) From {first, second}
    End Function

    <Fact>
    Public Sub SavedBoardReadsBackWithItsFilesUnpackedIntoTheWorkingFolder()
        Dim package As String = Path.Combine(_folder, "lesson.board")
        BoardPackage.Save(package, SamplePages())
        ' The picture is used by the background and by an element, and is stored once.
        Using zip As New ZipArchive(IO.File.OpenRead(package), ZipArchiveMode.Read)
            ' Only the picture and the video are files. Links and xaml are kept as text, so the
            ' package holds two entries under files/.
            Assert.Equal(2, zip.Entries.Where(Function(e) e.FullName.StartsWith("files/")).Count())
        End Using

        Dim working As String = Path.Combine(_folder, "working")
        ' Load unpacks the files into the working folder, and the page paths read back point to
        ' the copies there rather than to the originals.
        Dim pages = BoardPackage.Load(package, working)

        Assert.Equal(2, pages.Count)
        Dim first = pages(0)
        Assert.Equal(1920.0, first.Width)
        Assert.Equal(1080.0, first.Height)
        Assert.True(first.DualScreen)
        Assert.Equal(New Byte() {1, 2, 3, 4}, first.Ink)
        Assert.Equal(BgType.ImgUri, first.Background.Type)
        Assert.Equal(PicturePositionEnum.Contain, first.Background.PicturePosition)
        Assert.Equal(0.5, first.Background.Opacity)
        Assert.Equal(working, Path.GetDirectoryName(first.Background.ImageURIString))
        Assert.Equal("picture bytes", IO.File.ReadAllText(first.Background.ImageURIString))

        Dim image = first.Elements(0)
        ' The element and the background share one file, so after loading both point to the same
        ' unpacked copy.
        Assert.Equal(first.Background.ImageURIString, image.Source)
        Assert.Equal({10.0, 20.0, 300.0, 200.0, 30.0}, {image.X, image.Y, image.Width, image.Height, image.Angle})
        Assert.True(image.FlipX AndAlso image.Locked AndAlso Not image.FlipY)
        Assert.Equal("g1", image.Group)
        Assert.Equal("video bytes", IO.File.ReadAllText(first.Elements(1).Source))
        Assert.Equal(working, Path.GetDirectoryName(first.Elements(1).Source))
        Assert.Equal(ElementShowKind.Icon, first.Elements(1).Show)
        ' A link source is not a file, so it reads back as the same text.
        Assert.Equal("k12://?from=deskpro&title=Lesson", first.Elements(2).Source)
        Assert.Equal(ElementShowKind.Hidden, first.Elements(2).Show)
        Assert.Equal("<Line X2=""40"" />", first.Elements(5).Source)
        Assert.True(first.Elements(5).FlipY)
        ' A group that was never set reads back as Nothing, not as an empty string.
        Assert.Null(first.Elements(5).Group)

        Dim second = pages(1)
        Assert.Equal("#FF000000", second.Background.ColorString)
        ' Assert.Empty needs a non-null value, so this also shows that an empty page reads back
        ' with empty Ink and Elements rather than Nothing.
        Assert.Empty(second.Ink)
        Assert.Empty(second.Elements)
    End Sub

    <Fact>
    Public Sub AppsAreTheSchemesOfTheAppLinksAndAFileThatIsNoPackageReadsAsNothing()
        Dim package As String = Path.Combine(_folder, "lesson.board")
        Dim pages = SamplePages()
        ' Adding "K12" in upper case checks three things about the expected result: schemes are
        ' lower-cased, repeats are dropped, and https is not counted. The result "k12,classgame"
        ' matches the order in which the schemes first appear, which is not alphabetical.
        pages(1).Elements.Add(New PaperElement With {.Kind = "link", .Source = "K12://?title=Again"})
        BoardPackage.Save(package, pages)
        Assert.Equal("k12,classgame", BoardPackage.ReadApps(package))
        ' The result read from the saved file and the result computed from the elements in memory
        ' must agree.
        Assert.Equal("k12,classgame", BoardPackage.AppsOf(pages.SelectMany(Function(p) p.Elements)))

        Dim text As String = WriteFile("notes.txt", "not a zip")
        ' A text file, and below it a missing file, give Nothing and an empty string rather than
        ' an exception.
        Assert.Null(BoardPackage.Load(text, _folder))
        Assert.Equal(String.Empty, BoardPackage.ReadApps(text))
        Assert.Equal(String.Empty, BoardPackage.ReadApps(Path.Combine(_folder, "missing.board")))
        ' A zip of something else (a Word file, say) is no package either.
        Dim otherZip As String = Path.Combine(_folder, "other.docx")
        ' This zip holds a single entry and opens as a valid zip, so Load has to look at what the
        ' zip contains.
        Using zip As New ZipArchive(New FileStream(otherZip, FileMode.Create), ZipArchiveMode.Create)
            zip.CreateEntry("word/document.xml")
        End Using
        Assert.Null(BoardPackage.Load(otherZip, _folder))
    End Sub

    <Fact>
    Public Sub AChangeOfInkElementsOrBackgroundIsAnUndoStepAndNothingElseIs()
        ' Each SamplePages call rewrites the same file names with the same content, so two calls
        ' produce equal sources and equal content.
        Dim state = SamplePages()(0)
        Assert.True(BoardPackage.SameContent(state, SamplePages()(0)))

        Dim moved = SamplePages()(0)
        ' Each of the three copies changes a single value, and that change alone must make
        ' SameContent return False.
        moved.Elements(0).X += 1
        Assert.False(BoardPackage.SameContent(state, moved))
        Dim inked = SamplePages()(0)
        inked.Ink = New Byte() {1, 2, 3, 5}
        Assert.False(BoardPackage.SameContent(state, inked))
        Dim repainted = SamplePages()(0)
        ' This background's Type is ImgUri, yet a change to its ColorString still counts as a
        ' change of content.
        repainted.Background.ColorString = "#FF00FF00"
        Assert.False(BoardPackage.SameContent(state, repainted))
    End Sub
End Class
