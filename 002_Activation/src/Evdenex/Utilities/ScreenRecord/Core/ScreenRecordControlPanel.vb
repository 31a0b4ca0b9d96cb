Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Namespace Global.Evdenex.Utilities.ScreenRecord.Core
''' <summary>
''' The panel the board shows while a recording runs: the time recorded so far and a Stop button, which stops the
''' recording and reports Stopped, or Stopped_InQueue while the encoder still writes.
''' </summary>
Public Class ScreenRecordControlPanel
    Inherits UserControl

    Public Event RecordStateChanged As RecordStateChangedEventHandler

    Private ReadOnly _time As New TextBlock With {.VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8)}
    Private ReadOnly _clock As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly _timer As New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}

    Public Sub New()
        Dim [stop] As New Button With {.Content = "Stop", .Padding = New Thickness(12, 4, 12, 4), .VerticalAlignment = VerticalAlignment.Center}
        AddHandler [stop].Click, AddressOf OnStopClick
        AddHandler _timer.Tick, Sub() ShowTime()
        AddHandler Loaded, Sub() _timer.Start()
        AddHandler Unloaded, Sub() _timer.Stop()
        Dim layout As New StackPanel With {.Orientation = Orientation.Horizontal}
        layout.Children.Add(_time)
        layout.Children.Add([stop])
        Content = layout
        ShowTime()
    End Sub

    Private Sub ShowTime()
        _time.Text = _clock.Elapsed.ToString("mm\:ss")
    End Sub

    Private Sub OnStopClick(sender As Object, e As RoutedEventArgs)
        _timer.Stop()
        RaiseEvent RecordStateChanged(Me, MainController.Current.Stop())
    End Sub
End Class
End Namespace
