' Part of the small working replacement for OpenXMLDocument (see Pictures.vb): a Word document (.docx) of pictures,
' one picture per page, on the Open XML SDK.
Namespace OpenXMLDocument

    Public Class WordDocumentHelper

        Private Const Namespaces As String = "xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" " &
            "xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" " &
            "xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture"" " & DrawingNamespaces

        ''' <summary>
        ''' Creates the document with one empty page of the given size in pixels and no margins. Disposing it saves it.
        ''' </summary>
        Public Shared Function CreateDocument(fileName As String, width As UInteger, height As UInteger) As WordprocessingDocument
            Dim document = WordprocessingDocument.Create(fileName, WordprocessingDocumentType.Document)
            document.AddMainDocumentPart().Document = New W.Document(String.Format(
                "<w:document {0}><w:body><w:p/><w:sectPr><w:pgSz w:w=""{1}"" w:h=""{2}""/>" &
                "<w:pgMar w:top=""0"" w:right=""0"" w:bottom=""0"" w:left=""0"" w:header=""0"" w:footer=""0"" w:gutter=""0""/></w:sectPr></w:body></w:document>",
                Namespaces, width * TwipsPerPixel, height * TwipsPerPixel))
            Return document
        End Function

        ''' <summary>
        ''' Places the picture on the last page at x, y from the page's corner, stretched to width × height (pixels),
        ''' behind the text and out of its flow.
        ''' </summary>
        Public Shared Sub AddImage(document As WordprocessingDocument, imageFile As String, x As Long, y As Long, width As Long, height As Long)
            Dim main = document.MainDocumentPart
            Dim image = main.AddImagePart(ImageContentType(imageFile))
            FeedImage(image, imageFile)
            Dim id As Integer = main.Document.Body.Descendants(Of DW.DocProperties)().Count() + 1
            Dim drawing As New W.Drawing(String.Format(
                "<w:drawing {0}><wp:anchor distT=""0"" distB=""0"" distL=""0"" distR=""0"" simplePos=""0"" relativeHeight=""{1}"" behindDoc=""1"" locked=""0"" layoutInCell=""1"" allowOverlap=""1"">" &
                "<wp:simplePos x=""0"" y=""0""/><wp:positionH relativeFrom=""page""><wp:posOffset>{2}</wp:posOffset></wp:positionH>" &
                "<wp:positionV relativeFrom=""page""><wp:posOffset>{3}</wp:posOffset></wp:positionV><wp:extent cx=""{4}"" cy=""{5}""/><wp:wrapNone/>" &
                "<wp:docPr id=""{1}"" name=""Picture {1}""/><wp:cNvGraphicFramePr><a:graphicFrameLocks noChangeAspect=""1""/></wp:cNvGraphicFramePr>" &
                "<a:graphic><a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/picture"">{6}</a:graphicData></a:graphic></wp:anchor></w:drawing>",
                Namespaces, id, x * EmuPerPixel, y * EmuPerPixel, width * EmuPerPixel, height * EmuPerPixel,
                PictureXml("pic", String.Empty, id, main.GetIdOfPart(image), 0, 0, width, height)))
            main.Document.Body.Elements(Of W.Paragraph)().Last().AppendChild(New W.Run(drawing))
        End Sub

        ''' <summary>Starts a new page: the pictures added after it are placed on that page.</summary>
        Public Shared Sub AppendPage(document As WordprocessingDocument)
            Dim body = document.MainDocumentPart.Document.Body
            body.InsertBefore(New W.Paragraph(New W.Run(New W.Break With {.Type = W.BreakValues.Page})), body.GetFirstChild(Of W.SectionProperties)())
        End Sub

    End Class

End Namespace
