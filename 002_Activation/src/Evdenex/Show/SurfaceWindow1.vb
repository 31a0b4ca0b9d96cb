Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Namespace Global.Evdenex.Show
''' <summary>
''' Shows the pictures and videos of MediaCollection one at a time on black, with the title and description under
''' them. The arrow buttons or keys go to the previous and next one; the close button or Escape closes the window.
''' </summary>
Public Class SurfaceWindow1
    Inherits Window

    ''' <summary>
    ''' Extensions are lowercase to match the lowered file extension; any extension not listed goes
    ''' to the video player.
    ''' </summary>
    Private Shared ReadOnly PictureTypes As String() = {".bmp", ".gif", ".ico", ".jpeg", ".jpg", ".png", ".tif", ".tiff", ".wdp"}
    Private ReadOnly _picture As New Image With {.Stretch = Stretch.Uniform}
    ''' <summary>
    ''' With Manual the player only plays or stops when ShowItem calls it; Stop ends playback once
    ''' the element unloads.
    ''' </summary>
    Private ReadOnly _video As New MediaElement With {.Stretch = Stretch.Uniform, .LoadedBehavior = MediaState.Manual, .UnloadedBehavior = MediaState.Stop}
    Private ReadOnly _caption As New TextBlock With {.Foreground = Brushes.White, .FontSize = 18, .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8)}
    Private _media As ObservableCollection(Of MediaAlbum)
    ''' <summary>
    ''' The shown item's index; it changes only when ShowItem accepts an index.
    ''' </summary>
    Private _index As Integer

    Public Sub New()
        Background = Brushes.Black
        Dim bar As New DockPanel With {.Background = New SolidColorBrush(Color.FromArgb(&H80, 0, 0, 0))}
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal}
        For Each glyph As Integer In {&H25C0, &H25B6, &H2716}
            Dim button As New Button With {.Content = ChrW(glyph), .Width = 44, .Height = 36, .Margin = New Thickness(4)}
            buttons.Children.Add(button)
            ' Each button's handler keeps its own offset, -1 for previous and +1 for next, and
            ' reads _index at click time, so every click moves from the item now shown.
            Dim offset As Integer = If(glyph = &H25C0, -1, 1)
            If glyph = &H2716 Then
                AddHandler button.Click, Sub() Close()
            Else
                AddHandler button.Click, Sub() ShowItem(_index + offset)
            End If
        Next
        DockPanel.SetDock(buttons, Dock.Right)
        bar.Children.Add(buttons)
        bar.Children.Add(_caption)
        DockPanel.SetDock(bar, Dock.Bottom)
        Dim panel As New DockPanel()
        panel.Children.Add(bar)
        Dim stage As New Grid()
        stage.Children.Add(_picture)
        ' The video lies above the picture in the grid; ShowItem gives a source to only one of
        ' them at a time.
        stage.Children.Add(_video)
        panel.Children.Add(stage)
        Content = panel
        ' Closing the window releases the media file the player holds.
        AddHandler Closed, Sub() _video.Close()
    End Sub

    Public Property MediaCollection As ObservableCollection(Of MediaAlbum)
        Get
            Return _media
        End Get
        Set(value As ObservableCollection(Of MediaAlbum))
            _media = value
            ' For Nothing or an empty collection, ShowItem(0) returns with nothing changed.
            ShowItem(0)
        End Set
    End Property

    Private Sub ShowItem(index As Integer)
        ' Out-of-range indexes are ignored, so there is no wrap-around: with three items and
        ' _index 2, Right calls ShowItem(3), which returns.
        If _media Is Nothing OrElse index < 0 OrElse index >= _media.Count Then Return
        _index = index
        Dim item As MediaAlbum = _media(index)
        ' Trim removes the joining space when either part is empty: Title "Lake" with an empty
        ' Description gives "Lake".
        _caption.Text = (item.Title & " " & item.Description).Trim()
        ' Stopping and clearing both sources first keeps a previous video from playing on behind a
        ' new picture.
        _video.Stop()
        _picture.Source = Nothing
        _video.Source = Nothing
        ' GetFullPath resolves a relative Source against the current directory, because Uri needs
        ' an absolute path.
        Dim address As New Uri(Path.GetFullPath(item.Source))
        If PictureTypes.Contains(Path.GetExtension(item.Source).ToLowerInvariant()) Then
            Try
                _picture.Source = New BitmapImage(address)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is NotSupportedException
                ' A file that is no readable picture leaves the stage empty.
            End Try
        Else
            _video.Source = address
            ' Play is needed because the player's LoadedBehavior is Manual.
            _video.Play()
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' The base handler runs first, then Left and Right step like the arrow buttons and Escape
        ' closes.
        MyBase.OnKeyDown(e)
        Select Case e.Key
            Case Key.Left : ShowItem(_index - 1)
            Case Key.Right : ShowItem(_index + 1)
            Case Key.Escape : Close()
        End Select
    End Sub
End Class
End Namespace
