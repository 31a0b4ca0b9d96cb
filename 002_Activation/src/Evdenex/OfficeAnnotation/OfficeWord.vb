Imports System.IO
Imports OpenXMLDocument
Namespace Global.Evdenex.OfficeAnnotation
''' <summary>Writes the board's pictures into a Word document.</summary>
Public NotInheritable Class OfficeWord
    Private Sub New()
    End Sub

    ''' <summary>
    ''' One page of width × height pixels per picture, the picture filling it. A file already there is replaced.
    ''' False when the document could not be written.
    ''' </summary>
    Public Shared Function ToFile(width As Double, height As Double, images As String(), fileName As String) As Boolean
        Try
            If File.Exists(fileName) Then File.Delete(fileName)
            Using document = WordDocumentHelper.CreateDocument(fileName, CUInt(width), CUInt(height))
                For i As Integer = 0 To images.Length - 1
                    WordDocumentHelper.AddImage(document, images(i), 0, 0, CLng(width), CLng(height))
                    If i < images.Length - 1 Then WordDocumentHelper.AppendPage(document)
                Next
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function
End Class
End Namespace
