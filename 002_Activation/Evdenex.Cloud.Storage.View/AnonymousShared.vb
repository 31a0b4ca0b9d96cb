''' <summary>The file a share asks for; the handler of RequestFile sets FilePath, or leaves it empty when it has none.</summary>
Public Class RequestFileEventArgs
    Inherits EventArgs
    Public Property FilePath As String
End Class

''' <summary>
''' The share panel: Share asks its host for the board as a file (RequestFile) and hands it to the cloud storage for
''' anonymous sharing. The cloud storage server is not here: that step is a plain stand-in, which shares nothing and
''' says so, and the file, which the panel owns, is deleted.
''' </summary>
Public Class AnonymousShared
    Inherits UserControl

    Public Event RequestFile As EventHandler(Of RequestFileEventArgs)

    Private ReadOnly _status As New TextBlock With {.Margin = New Thickness(8), .TextWrapping = TextWrapping.Wrap}

    Public Sub New()
        Dim share As New Button With {.Content = "Share", .Padding = New Thickness(12, 4, 12, 4), .Margin = New Thickness(8)}
        AddHandler share.Click, AddressOf OnShareClick
        Dim layout As New StackPanel()
        layout.Children.Add(share)
        layout.Children.Add(_status)
        Content = layout
    End Sub

    Private Sub OnShareClick(sender As Object, e As RoutedEventArgs)
        Dim request As New RequestFileEventArgs()
        RaiseEvent RequestFile(Me, request)
        If String.IsNullOrEmpty(request.FilePath) Then
            _status.Text = "The board could not be saved for sharing."
            Return
        End If
        File.Delete(request.FilePath)
        _status.Text = "No cloud storage is available: the board was not shared."
    End Sub
End Class
