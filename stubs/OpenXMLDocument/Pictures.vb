' Part of the small working replacement for OpenXMLDocument, the board's outside helper that writes pictures into
' Office files (not served by any registry). It hands the packaging on to the Open XML SDK (DocumentFormat.OpenXml).
' This file: what the Word, PowerPoint and Excel helpers share, the picture parts and the DrawingML picture element.
Namespace OpenXMLDocument

    Friend Module Pictures

        ' Sizes come in pixels of 1/96 inch; DrawingML measures in EMU (914400 an inch), Word's page in twips (1440).
        Friend Const EmuPerPixel As Long = 9525
        Friend Const TwipsPerPixel As UInteger = 15
        Friend Const DrawingNamespaces As String = "xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" " &
            "xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""

        Friend Function ImageContentType(imageFile As String) As String
            Select Case Path.GetExtension(imageFile).ToLowerInvariant()
                Case ".png" : Return "image/png"
                Case ".jpg", ".jpeg" : Return "image/jpeg"
                Case ".bmp" : Return "image/bmp"
                Case ".gif" : Return "image/gif"
                Case ".tif", ".tiff" : Return "image/tiff"
                Case Else : Throw New NotSupportedException("Not a picture file: " & imageFile)
            End Select
        End Function

        Friend Sub FeedImage(part As ImagePart, imageFile As String)
            Using stream = File.OpenRead(imageFile)
                part.FeedData(stream)
            End Using
        End Sub

        ''' <summary>
        ''' The picture element, stretched over the given rectangle (pixels), with the prefix of the format that holds it
        ''' (pic for Word, p for PowerPoint, xdr for Excel), declaring the given namespaces. PowerPoint's adds its own
        ''' empty nvPr.
        ''' </summary>
        Friend Function PictureXml(prefix As String, namespaces As String, id As Integer, relationshipId As String, x As Long, y As Long, width As Long, height As Long) As String
            Return String.Format("<{0}:pic {8}><{0}:nvPicPr><{0}:cNvPr id=""{1}"" name=""Picture {1}""/><{0}:cNvPicPr><a:picLocks noChangeAspect=""1""/></{0}:cNvPicPr>{2}</{0}:nvPicPr>" &
                "<{0}:blipFill><a:blip r:embed=""{3}""/><a:stretch><a:fillRect/></a:stretch></{0}:blipFill>" &
                "<{0}:spPr><a:xfrm><a:off x=""{4}"" y=""{5}""/><a:ext cx=""{6}"" cy=""{7}""/></a:xfrm><a:prstGeom prst=""rect""><a:avLst/></a:prstGeom></{0}:spPr></{0}:pic>",
                prefix, id, If(prefix = "p", "<p:nvPr/>", String.Empty), relationshipId, x * EmuPerPixel, y * EmuPerPixel, width * EmuPerPixel, height * EmuPerPixel, namespaces)
        End Function

    End Module

End Namespace
