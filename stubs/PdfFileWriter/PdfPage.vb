' Part of the small working replacement for PdfFileWriter (see PdfDocument.vb): a page of a given size, its contents
' and what it draws. A page is written as its own object with a media box, its images and its content streams.
Namespace PdfFileWriter

    Public Class PdfPage

        Friend ReadOnly Property Document As PdfDocument
        Friend ReadOnly Property ObjectNumber As Integer
        Friend ReadOnly Contents As New List(Of PdfContents)()
        Private ReadOnly _width As Double
        Private ReadOnly _height As Double

        ''' <summary>A new page at the end of the document, width × height in points.</summary>
        Public Sub New(document As PdfDocument, width As Double, height As Double)
            Me.Document = document
            _width = width
            _height = height
            ObjectNumber = document.NewObjectNumber()
            document.Pages.Add(Me)
        End Sub

        Friend Sub Write(objects As IDictionary(Of Integer, Byte()), parent As Integer)
            Dim images = Contents.SelectMany(Function(c) c.Images).Distinct()
            Dim resources = String.Concat(images.Select(Function(i) " " & i.ResourceName & " " & i.ObjectNumber & " 0 R"))
            objects(ObjectNumber) = PdfDocument.Ascii(String.Format(
                "<< /Type /Page /Parent {0} 0 R /MediaBox [0 0 {1} {2}] /Resources << /XObject <<{3} >> >> /Contents [{4}] >>",
                parent, PdfDocument.Number(_width), PdfDocument.Number(_height), resources,
                String.Join(" ", Contents.Select(Function(c) c.ObjectNumber & " 0 R"))))
            For Each content In Contents
                objects(content.ObjectNumber) = PdfDocument.StreamObject(String.Empty, PdfDocument.Ascii(content.Operators.ToString()))
            Next
        End Sub

    End Class

    ''' <summary>A content stream of a page: what the page draws, in PDF operators.</summary>
    Public Class PdfContents

        Friend ReadOnly Property ObjectNumber As Integer
        Friend ReadOnly Operators As New StringBuilder()
        Friend ReadOnly Images As New List(Of PdfImage)()

        Public Sub New(page As PdfPage)
            ObjectNumber = page.Document.NewObjectNumber()
            page.Contents.Add(Me)
        End Sub

        ''' <summary>
        ''' Draws the picture stretched over the rectangle whose lower left corner is x, y (from the page's lower left
        ''' corner), width × height in points.
        ''' </summary>
        Public Sub DrawImage(image As PdfImage, x As Double, y As Double, width As Double, height As Double)
            Operators.AppendFormat("q {0} 0 0 {1} {2} {3} cm {4} Do Q" & vbLf, PdfDocument.Number(width), PdfDocument.Number(height),
                PdfDocument.Number(x), PdfDocument.Number(y), image.ResourceName)
            If Not Images.Contains(image) Then Images.Add(image)
        End Sub

    End Class

End Namespace
