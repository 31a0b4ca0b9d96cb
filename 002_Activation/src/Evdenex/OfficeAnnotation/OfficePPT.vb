Imports System.IO
Imports OpenXMLDocument
Namespace Global.Evdenex.OfficeAnnotation
''' <summary>Writes the board's pictures into a PowerPoint presentation.</summary>
Public NotInheritable Class OfficePPT
    Private Sub New()
    End Sub

    ''' <summary>
    ''' One slide of width × height pixels per picture, the picture filling it. A file already there is replaced.
    ''' False when the presentation could not be written.
    ''' </summary>
    Public Shared Function ToFile(width As Double, height As Double, images As String(), fileName As String) As Boolean
        Try
            If File.Exists(fileName) Then File.Delete(fileName)
            Using document = PresentationDocumentHelper.CreateDocument(fileName, CInt(width), CInt(height))
                For i As Integer = 0 To images.Length - 1
                    PresentationDocumentHelper.AddImageToLastSlide(document, images(i), 0, 0, CLng(width), CLng(height))
                    If i < images.Length - 1 Then PresentationDocumentHelper.AppendSlide(document)
                Next
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function
End Class
End Namespace
