Imports System.Windows
Namespace Global.Evdenex.OfficeAnnotation
''' <summary>
''' Plain stand-in for the Office window the annotations go into: pictures are inserted into the open Word or
''' PowerPoint document through Office, a host program that is not here, so no picture is inserted.
''' </summary>
Public NotInheritable Class OfficeWindow
    Private Sub New()
    End Sub

    ''' <summary>Inserts the picture at the screen position and size; False when it was not inserted.</summary>
    Public Shared Function InsertPicture(position As Point, fileName As String, width As Single, height As Single) As Boolean
        Return False
    End Function
End Class
End Namespace
