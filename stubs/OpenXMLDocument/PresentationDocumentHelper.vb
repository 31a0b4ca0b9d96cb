' Part of the small working replacement for OpenXMLDocument (see Pictures.vb): a PowerPoint presentation (.pptx) of
' pictures, one picture per slide, on the Open XML SDK. A presentation needs a slide master, a layout and a theme;
' these are the plainest valid ones: blank, with a one-colour theme.
Namespace OpenXMLDocument

    Public Class PresentationDocumentHelper

        Private Const Namespaces As String = "xmlns:p=""http://schemas.openxmlformats.org/presentationml/2006/main"" " & DrawingNamespaces
        Private Const EmptyTree As String = "<p:cSld><p:spTree><p:nvGrpSpPr><p:cNvPr id=""1"" name=""""/><p:cNvGrpSpPr/><p:nvPr/></p:nvGrpSpPr><p:grpSpPr/></p:spTree></p:cSld>"
        Private Const FirstSlideId As UInteger = 256

        ''' <summary>
        ''' Creates the presentation with one empty slide of the given size in pixels. Disposing it saves it.
        ''' </summary>
        Public Shared Function CreateDocument(fileName As String, width As Integer, height As Integer) As PresentationDocument
            Dim document = PresentationDocument.Create(fileName, PresentationDocumentType.Presentation)
            Dim presentation = document.AddPresentationPart()
            Dim master = presentation.AddNewPart(Of SlideMasterPart)()
            Dim layout = master.AddNewPart(Of SlideLayoutPart)()
            layout.AddPart(master)
            layout.SlideLayout = New P.SlideLayout(String.Format("<p:sldLayout {0} type=""blank"">{1}<p:clrMapOvr><a:masterClrMapping/></p:clrMapOvr></p:sldLayout>",
                Namespaces, EmptyTree))
            Dim theme = master.AddNewPart(Of ThemePart)()
            theme.Theme = New DocumentFormat.OpenXml.Drawing.Theme(ThemeXml())
            master.SlideMaster = New P.SlideMaster(String.Format("<p:sldMaster {0}>{1}" &
                "<p:clrMap bg1=""lt1"" tx1=""dk1"" bg2=""lt2"" tx2=""dk2"" accent1=""accent1"" accent2=""accent2"" accent3=""accent3"" accent4=""accent4"" accent5=""accent5"" accent6=""accent6"" hlink=""hlink"" folHlink=""folHlink""/>" &
                "<p:sldLayoutIdLst><p:sldLayoutId id=""2147483649"" r:id=""{2}""/></p:sldLayoutIdLst></p:sldMaster>",
                Namespaces, EmptyTree, master.GetIdOfPart(layout)))
            presentation.Presentation = New P.Presentation(String.Format("<p:presentation {0}>" &
                "<p:sldMasterIdLst><p:sldMasterId id=""2147483648"" r:id=""{1}""/></p:sldMasterIdLst><p:sldIdLst/>" &
                "<p:sldSz cx=""{2}"" cy=""{3}""/><p:notesSz cx=""6858000"" cy=""9144000""/></p:presentation>",
                Namespaces, presentation.GetIdOfPart(master), width * EmuPerPixel, height * EmuPerPixel))
            AppendSlide(document)
            Return document
        End Function

        ''' <summary>Places the picture on the last slide at x, y, stretched to width × height (pixels).</summary>
        Public Shared Sub AddImageToLastSlide(document As PresentationDocument, imageFile As String, x As Long, y As Long, width As Long, height As Long)
            Dim presentation = document.PresentationPart
            Dim slide = CType(presentation.GetPartById(presentation.Presentation.SlideIdList.Elements(Of P.SlideId)().Last().RelationshipId), SlidePart)
            Dim image = slide.AddImagePart(ImageContentType(imageFile))
            FeedImage(image, imageFile)
            Dim tree = slide.Slide.CommonSlideData.ShapeTree
            Dim id As Integer = tree.Descendants(Of P.NonVisualDrawingProperties)().Count() + 1
            tree.AppendChild(New P.Picture(PictureXml("p", Namespaces, id, slide.GetIdOfPart(image), x, y, width, height)))
        End Sub

        ''' <summary>Adds an empty slide after the last one, on the blank layout.</summary>
        Public Shared Sub AppendSlide(document As PresentationDocument)
            Dim presentation = document.PresentationPart
            Dim slide = presentation.AddNewPart(Of SlidePart)()
            slide.Slide = New P.Slide(String.Format("<p:sld {0}>{1}<p:clrMapOvr><a:masterClrMapping/></p:clrMapOvr></p:sld>", Namespaces, EmptyTree))
            slide.AddPart(presentation.SlideMasterParts.First().SlideLayoutParts.First())
            Dim list = presentation.Presentation.SlideIdList
            list.AppendChild(New P.SlideId With {.Id = FirstSlideId + CUInt(list.ChildElements.Count), .RelationshipId = presentation.GetIdOfPart(slide)})
        End Sub

        Private Shared Function ThemeXml() As String
            Dim colours = String.Concat(
                {"dk1", "lt1", "dk2", "lt2", "accent1", "accent2", "accent3", "accent4", "accent5", "accent6", "hlink", "folHlink"}.Select(
                    Function(name, i) String.Format("<a:{0}><a:srgbClr val=""{1}""/></a:{0}>", name, If(i Mod 2 = 0, "000000", "FFFFFF"))))
            Dim font = "<a:latin typeface=""Calibri""/><a:ea typeface=""""/><a:cs typeface=""""/>"
            Dim fill = "<a:solidFill><a:schemeClr val=""phClr""/></a:solidFill>"
            Dim three = Function(item As String) String.Concat(Enumerable.Repeat(item, 3))
            Return String.Format("<a:theme {0} name=""Blank""><a:themeElements><a:clrScheme name=""Blank"">{1}</a:clrScheme>" &
                "<a:fontScheme name=""Blank""><a:majorFont>{2}</a:majorFont><a:minorFont>{2}</a:minorFont></a:fontScheme>" &
                "<a:fmtScheme name=""Blank""><a:fillStyleLst>{3}</a:fillStyleLst><a:lnStyleLst>{4}</a:lnStyleLst>" &
                "<a:effectStyleLst>{5}</a:effectStyleLst><a:bgFillStyleLst>{3}</a:bgFillStyleLst></a:fmtScheme></a:themeElements></a:theme>",
                DrawingNamespaces, colours, font, three(fill), three("<a:ln w=""9525"">" & fill & "</a:ln>"), three("<a:effectStyle><a:effectLst/></a:effectStyle>"))
        End Function

    End Class

End Namespace
