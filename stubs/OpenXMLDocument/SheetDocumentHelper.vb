' Part of the small working replacement for OpenXMLDocument (see Pictures.vb): an Excel workbook (.xlsx) of pictures,
' one picture per worksheet, on the Open XML SDK.
Namespace OpenXMLDocument

    Public Class SheetDocumentHelper

        Private Const Namespaces As String = "xmlns:x=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" " &
            "xmlns:xdr=""http://schemas.openxmlformats.org/drawingml/2006/spreadsheetDrawing"" " & DrawingNamespaces

        ''' <summary>Creates the workbook with one empty worksheet. Disposing it saves it.</summary>
        Public Shared Function CreateDocument(fileName As String) As SpreadsheetDocument
            Dim document = SpreadsheetDocument.Create(fileName, SpreadsheetDocumentType.Workbook)
            document.AddWorkbookPart().Workbook = New S.Workbook(String.Format("<x:workbook {0}><x:sheets/></x:workbook>", Namespaces))
            AppendSheet(document)
            Return document
        End Function

        ''' <summary>
        ''' Places the picture on the last worksheet at x, y from its corner, stretched to width × height (pixels).
        ''' </summary>
        Public Shared Sub AddImageToLastSheet(document As SpreadsheetDocument, imageFile As String, x As Long, y As Long, width As Long, height As Long)
            Dim workbook = document.WorkbookPart
            Dim sheet = CType(workbook.GetPartById(workbook.Workbook.Sheets.Elements(Of S.Sheet)().Last().Id), WorksheetPart)
            Dim drawings = sheet.DrawingsPart
            If drawings Is Nothing Then
                drawings = sheet.AddNewPart(Of DrawingsPart)()
                drawings.WorksheetDrawing = New XDR.WorksheetDrawing(String.Format("<xdr:wsDr {0}/>", Namespaces))
                sheet.Worksheet.AppendChild(New S.Drawing With {.Id = sheet.GetIdOfPart(drawings)})
            End If
            Dim image = drawings.AddImagePart(ImageContentType(imageFile))
            FeedImage(image, imageFile)
            Dim id As Integer = drawings.WorksheetDrawing.ChildElements.Count + 1
            drawings.WorksheetDrawing.AppendChild(New XDR.AbsoluteAnchor(String.Format(
                "<xdr:absoluteAnchor {0}><xdr:pos x=""{1}"" y=""{2}""/><xdr:ext cx=""{3}"" cy=""{4}""/>{5}<xdr:clientData/></xdr:absoluteAnchor>",
                Namespaces, x * EmuPerPixel, y * EmuPerPixel, width * EmuPerPixel, height * EmuPerPixel,
                PictureXml("xdr", String.Empty, id, drawings.GetIdOfPart(image), x, y, width, height))))
        End Sub

        ''' <summary>Adds an empty worksheet after the last one.</summary>
        Public Shared Sub AppendSheet(document As SpreadsheetDocument)
            Dim workbook = document.WorkbookPart
            Dim sheet = workbook.AddNewPart(Of WorksheetPart)()
            sheet.Worksheet = New S.Worksheet(String.Format("<x:worksheet {0}><x:sheetData/></x:worksheet>", Namespaces))
            Dim sheets = workbook.Workbook.Sheets
            Dim number As Integer = sheets.ChildElements.Count + 1
            sheets.AppendChild(New S.Sheet With {.Name = "Sheet" & number, .SheetId = CUInt(number), .Id = workbook.GetIdOfPart(sheet)})
        End Sub

    End Class

End Namespace
