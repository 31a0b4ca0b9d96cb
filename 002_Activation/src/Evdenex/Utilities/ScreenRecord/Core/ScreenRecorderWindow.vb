Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Interop
Namespace Global.Evdenex.Utilities.ScreenRecord.Core
''' <summary>
''' The recorder window: Record starts recording the screen of the window's owner (the board) and reports Started;
''' while a recording runs the same button stops it. The list shows the recorded videos; Insert hands the selected
''' video's path on with the flag "OnButtonClick_Insert", Send its FileInfo with "OnButtonClick_Open ImageEditor".
''' </summary>
Public Class ScreenRecorderWindow
    Inherits Window

    ''' <summary>
    ''' Raised with Started after a start, and with the status Stop returns after a stop.
    ''' </summary>
    Public Event RecordStateChanged As RecordStateChangedEventHandler
    ''' <summary>
    ''' The sender argument carries the payload, a path string or a FileInfo; flag says which button
    ''' sent it.
    ''' </summary>
    Public Event OnButtonClick(sender As Object, flag As String)

    Private ReadOnly _record As New Button With {.Padding = New Thickness(12, 4, 12, 4), .Margin = New Thickness(8)}
    ''' <summary>
    ''' The items are FileInfo objects, so Name shows each video's file name.
    ''' </summary>
    Private ReadOnly _videos As New ListBox With {.DisplayMemberPath = "Name", .Margin = New Thickness(8, 0, 8, 0)}

    Public Sub New()
        Title = "Screen recorder"
        Width = 420
        Height = 360
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim insert As New Button With {.Content = "Insert", .Padding = New Thickness(12, 4, 12, 4), .Margin = New Thickness(8)}
        Dim send As New Button With {.Content = "Send", .Padding = New Thickness(12, 4, 12, 4), .Margin = New Thickness(0, 8, 8, 8)}
        AddHandler _record.Click, AddressOf OnRecordClick
        AddHandler insert.Click, Sub() RaiseForSelected(Function(video) video.FullName, "OnButtonClick_Insert")
        AddHandler send.Click, Sub() RaiseForSelected(Function(video) video, "OnButtonClick_Open ImageEditor")
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(insert)
        buttons.Children.Add(send)
        Dim layout As New DockPanel()
        DockPanel.SetDock(_record, Dock.Top)
        DockPanel.SetDock(buttons, Dock.Bottom)
        layout.Children.Add(_record)
        layout.Children.Add(buttons)
        layout.Children.Add(_videos)
        Content = layout
        ListVideos(False)
    End Sub

    ''' <summary>Lists the recorded videos, newest first; selectNewest selects the first.</summary>
    Public Sub ListVideos(selectNewest As Boolean)
        ' Reread from disk on every call; replacing ItemsSource drops the current selection.
        _videos.ItemsSource = MainController.Current.GetVideos()
        If selectNewest AndAlso _videos.Items.Count > 0 Then _videos.SelectedIndex = 0
        ' The label follows the shared recorder, so it reads Stop when the window opens while a
        ' recording already runs.
        _record.Content = If(MainController.Current.IsRecording, "Stop", "Record")
    End Sub

    Private Sub OnRecordClick(sender As Object, e As RoutedEventArgs)
        If MainController.Current.IsRecording Then
            Dim status = MainController.Current.Stop()
            RaiseEvent RecordStateChanged(Me, status)
            ' The newest video is the one just stopped; with Stopped_InQueue its file may still be
            ' written.
            ListVideos(True)
        Else
            ' With no owner, the screen under this window is recorded.
            Dim board As Window = If(Owner, Me)
            ' The bounds of the whole monitor are recorded, in device pixels, as Start expects.
            MainController.Current.Start(System.Windows.Forms.Screen.FromHandle(New WindowInteropHelper(board).Handle).Bounds)
            _record.Content = "Stop"
            RaiseEvent RecordStateChanged(Me, RecordStatusEnum.Started)
        End If
    End Sub

    Private Sub RaiseForSelected(payload As Func(Of FileInfo, Object), flag As String)
        ' With no selection TryCast yields Nothing, and no event is raised.
        Dim video = TryCast(_videos.SelectedItem, FileInfo)
        If video IsNot Nothing Then RaiseEvent OnButtonClick(payload(video), flag)
    End Sub
End Class
End Namespace
