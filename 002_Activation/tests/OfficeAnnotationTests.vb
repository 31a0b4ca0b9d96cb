Imports System.IO
Imports DocumentFormat.OpenXml.Packaging
Imports Evdenex.OfficeAnnotation
Imports Xunit
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Class OfficeAnnotationTests

    Private Shared Function NewFolder() As String
        ' Each test writes into its own new GUID folder under the temp path, so exports never
        ' collide.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>The board's exported pages: small PNG pictures, page1.png, page2.png, ...</summary>
    Private Shared Function Pages(folder As String, count As Integer) As String()
        Dim png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP8/5+hHgAHggJ/PchI7wAAAABJRU5ErkJggg==")
        ' Every page file gets the same image bytes, named page1.png, page2.png and so on in page
        ' order.
        Return Enumerable.Range(1, count).Select(Function(i)
                                                     Dim file As String = Path.Combine(folder, "page" & i & ".png")
                                                     IO.File.WriteAllBytes(file, png)
                                                     Return file
                                                 End Function).ToArray()
    End Function

    <Fact>
    Public Sub WordExportReplacesTheFileWithOnePagePerPicture()
        Dim folder As String = NewFolder()
        Dim file As String = Path.Combine(folder, "board.docx")
        ' An older file, not even a Word document, sits at the target path, so the export has to
        ' replace it rather than open or extend it.
        IO.File.WriteAllText(file, "an older export")

        ' 320 by 240 is the page size in pixels, and three pages are exported.
        Assert.True(OfficeWord.ToFile(320, 240, Pages(folder, 3), file))

        Using document = WordprocessingDocument.Open(file, False)
            Dim main = document.MainDocumentPart
            Assert.Equal(3, main.ImageParts.Count())
            ' Three pictures need two breaks, one between each pair of pages, with none after the
            ' last.
            Assert.Equal(2, main.Document.Body.Descendants(Of W.Break)().Count())
            ' Word sizes pages in twentieths of a point; at 96 pixels per inch a pixel is 15 of
            ' them, so 320 pixels gives 4800.
            Assert.Equal(320UI * 15UI, main.Document.Body.Descendants(Of W.PageSize)().Single().Width.Value)
        End Using
    End Sub

    <Fact>
    Public Sub PowerPointExportHasOneSlidePerPicture()
        Dim folder As String = NewFolder()
        Dim file As String = Path.Combine(folder, "board.pptx")

        Assert.True(OfficePPT.ToFile(320, 240, Pages(folder, 3), file))

        Using document = PresentationDocument.Open(file, False)
            Dim slides = document.PresentationPart.SlideParts.ToList()
            Assert.Equal(3, slides.Count)
            ' Each slide carries exactly one image part, its page's picture.
            Assert.All(slides, Sub(slide) Assert.Single(slide.ImageParts))
            ' PowerPoint sizes are in EMU, 914400 per inch, so a 96-DPI pixel is 9525 EMU and 320
            ' pixels gives 3048000.
            Assert.Equal(320L * 9525L, CLng(document.PresentationPart.Presentation.SlideSize.Cx.Value))
        End Using
    End Sub

    <Fact>
    Public Sub ExportOfAPageThatIsNoPictureFails()
        Dim folder As String = NewFolder()
        Dim page As String = Path.Combine(folder, "page1.txt")
        IO.File.WriteAllText(page, "not a picture")

        ' A page whose content is not an image makes both exporters answer False instead of
        ' throwing.
        Assert.False(OfficeWord.ToFile(320, 240, {page}, Path.Combine(folder, "board.docx")))
        Assert.False(OfficePPT.ToFile(320, 240, {page}, Path.Combine(folder, "board.pptx")))
    End Sub

End Class
