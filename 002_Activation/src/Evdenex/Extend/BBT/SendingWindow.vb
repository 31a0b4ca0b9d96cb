Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports Evdenex.Extend.BBT.Controller
Imports Evdenex.Extend.BBT.Model
Namespace Global.Evdenex.Extend.BBT.View
''' <summary>
''' The dialog that sends pictures to the students: the board's page thumbnails (Board) or the send folder's pictures
''' (Book), with the given one selected. Send hands the selected pictures to the classroom server; when they went out
''' the dialog closes with True, and for Book raises SpecialAction first, so the board can paste the sent picture.
''' </summary>
Public Class SendingWindow
    Inherits Window

    ''' <summary>
    ''' Raised only for Book and only after Send returned True, before DialogResult is set, so a
    ''' handler runs while the dialog is still open.
    ''' </summary>
    Public Event SpecialAction(sender As Object)

    Private ReadOnly _controller As AppController
    Private ReadOnly _kind As SendingKind
    ''' <summary>
    ''' Extended selection lets Ctrl or Shift pick several pictures, and OnSendClick sends every
    ''' selected one.
    ''' </summary>
    Private ReadOnly _pictures As New ListBox With {.SelectionMode = SelectionMode.Extended, .Margin = New Thickness(8)}
    Private ReadOnly _status As New TextBlock With {.Margin = New Thickness(8), .VerticalAlignment = VerticalAlignment.Center}

    Public Sub New(controller As AppController, kind As SendingKind, thumbnails As String(), studentThumbnails As String(), selectIndex As Integer)
        _controller = controller
        _kind = kind
        Title = "Send to students"
        Width = 560
        Height = 420
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ScrollViewer.SetHorizontalScrollBarVisibility(_pictures, ScrollBarVisibility.Disabled)
        _pictures.ItemsPanel = New ItemsPanelTemplate(New FrameworkElementFactory(GetType(WrapPanel)))
        ' Board lists thumbnails and Book lists studentThumbnails; the other array is ignored, and
        ' a chosen array that is Nothing gives an empty list rather than an exception.
        For Each file In If(If(kind = SendingKind.Board, thumbnails, studentThumbnails), New String() {})
            ' Tag keeps the file path, because OnSendClick sends paths, not images.
            _pictures.Items.Add(New Image With {.Source = Thumbnail(file), .Height = 90, .Margin = New Thickness(4), .Tag = file})
        Next
        ' An index outside the list, such as -1, or 3 when there are three pictures, leaves
        ' nothing selected.
        If selectIndex >= 0 AndAlso selectIndex < _pictures.Items.Count Then _pictures.SelectedIndex = selectIndex
        ' IsDefault makes Enter press Send; IsCancel on the next button makes Escape close the
        ' dialog with a False result, without a handler.
        Dim send As New Button With {.Content = "Send", .Padding = New Thickness(12, 4, 12, 4), .Margin = New Thickness(8), .IsDefault = True}
        Dim cancel As New Button With {.Content = "Cancel", .Padding = New Thickness(12, 4, 12, 4), .Margin = New Thickness(0, 8, 8, 8), .IsCancel = True}
        AddHandler send.Click, AddressOf OnSendClick
        Dim buttons As New DockPanel()
        ' Right-docked children stack in the order they are added, so cancel sits at the far right
        ' with send to its left, and _status, added last, fills what is left.
        DockPanel.SetDock(cancel, Dock.Right)
        DockPanel.SetDock(send, Dock.Right)
        buttons.Children.Add(cancel)
        buttons.Children.Add(send)
        buttons.Children.Add(_status)
        Dim layout As New DockPanel()
        DockPanel.SetDock(buttons, Dock.Bottom)
        layout.Children.Add(buttons)
        ' Added last, the list fills all the space above the docked button row.
        layout.Children.Add(_pictures)
        Content = layout
    End Sub

    ''' <summary>
    ''' New Uri needs an absolute path or URI. OnLoad reads the whole file during EndInit, and
    ''' decoding at 90 pixels keeps the memory of each thumbnail small.
    ''' </summary>
    Private Shared Function Thumbnail(file As String) As BitmapImage
        Dim picture As New BitmapImage()
        picture.BeginInit()
        picture.CacheOption = BitmapCacheOption.OnLoad
        picture.DecodePixelHeight = 90
        picture.UriSource = New Uri(file)
        picture.EndInit()
        Return picture
    End Function

    Private Sub OnSendClick(sender As Object, e As RoutedEventArgs)
        Dim files = _pictures.SelectedItems.Cast(Of Image)().Select(Function(picture) CStr(picture.Tag)).ToArray()
        ' With nothing selected the click does nothing and shows no message.
        If files.Length = 0 Then Return
        ' On False the dialog stays open with a message, so the user can try again or cancel.
        If _controller.Send(_kind, files) Then
            If _kind = SendingKind.Book Then RaiseEvent SpecialAction(Me)
            ' Setting DialogResult closes the window and makes ShowDialog return True.
            DialogResult = True
        Else
            _status.Text = "Not sent: no classroom server answered."
        End If
    End Sub
End Class
End Namespace
