Namespace Global.Evdenex.Show
''' <summary>
''' A picture or video file for SurfaceWindow1, with a title and a description shown under it (either may be empty).
''' </summary>
Public Class MediaAlbum
    Public ReadOnly Property Source As String
    Public ReadOnly Property Title As String
    Public ReadOnly Property Description As String

    Public Sub New(source As String, title As String, description As String)
        Me.Source = source
        Me.Title = title
        Me.Description = description
    End Sub
End Class
End Namespace
