Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Namespace Global.Evdenex.Utilities.PictureViewer.Views
''' <summary>
''' Picks a folder of pictures: the folder shown on top, its subfolders below; a double click opens one, and ".."
''' goes up (above the drives' roots, to the list of drives). It starts in the user's pictures folder.
''' </summary>
Public Class SelectFolderDialog
    Inherits UserControl

    Private ReadOnly _path As New TextBlock With {.Margin = New Thickness(4), .TextTrimming = TextTrimming.CharacterEllipsis}
    Private ReadOnly _folders As New ListBox()
    ' The folder shown, or Nothing while the drives are listed.
    Private _folder As String

    Public Sub New()
        DockPanel.SetDock(_path, Dock.Top)
        Dim panel As New DockPanel()
        panel.Children.Add(_path)
        panel.Children.Add(_folders)
        Content = panel
        AddHandler _folders.MouseDoubleClick, Sub()
                                                  If _folders.SelectedItem Is Nothing Then Return
                                                  Dim chosen As String = CStr(_folders.SelectedItem)
                                                  If _folder Is Nothing Then
                                                      Open(chosen)
                                                  Else
                                                      Open(If(chosen = "..", Path.GetDirectoryName(_folder), Path.Combine(_folder, chosen)))
                                                  End If
                                              End Sub
        Open(Environment.GetFolderPath(Environment.SpecialFolder.MyPictures))
    End Sub

    Private Sub Open(folder As String)
        Dim names As New List(Of String)
        Try
            If String.IsNullOrEmpty(folder) Then
                names.AddRange(Directory.GetLogicalDrives())
            Else
                names.Add("..")
                names.AddRange(Directory.GetDirectories(folder).Select(Function(d) Path.GetFileName(d)))
            End If
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Return
        End Try
        _folder = If(String.IsNullOrEmpty(folder), Nothing, folder)
        _path.Text = folder
        _folders.ItemsSource = names
    End Sub
End Class
End Namespace
