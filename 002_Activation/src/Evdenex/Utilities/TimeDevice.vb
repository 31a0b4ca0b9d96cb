Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Namespace Global.Evdenex.Utilities
''' <summary>
''' A countdown timer. The time is typed as minutes:seconds; when it runs out the timer beeps and raises TimesUp with
''' the key of the action chosen from Actions, or Nothing when none is chosen. Pausing leaves the time left to be
''' started again or edited.
''' </summary>
Public Class TimeDevice
    Inherits UtilityControl

    Public Event TimesUp(sender As Object)

    Private ReadOnly _time As New TextBox With {.Text = "05:00", .FontSize = 40, .HorizontalContentAlignment = HorizontalAlignment.Center}
    Private ReadOnly _action As New ComboBox With {.DisplayMemberPath = "Value", .Margin = New Thickness(0, 6, 0, 6)}
    Private ReadOnly _start As New Button With {.Content = ChrW(&H25B6), .Width = 28, .Height = 28, .Margin = New Thickness(0, 0, 6, 0)}
    Private ReadOnly _timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(200)}
    Private _actions As Dictionary(Of Object, String)
    Private _endsAt As DateTime

    Public Sub New()
        HorizontalAlignment = HorizontalAlignment.Left
        VerticalAlignment = VerticalAlignment.Top
        Width = 220
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(_start)
        buttons.Children.Add(NewCloseButton())
        Dim panel As New StackPanel()
        panel.Children.Add(_time)
        panel.Children.Add(_action)
        panel.Children.Add(buttons)
        Content = New Border With {.Child = panel, .Background = Brushes.White, .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(8), .Padding = New Thickness(8)}
        AddHandler _start.Click, AddressOf StartOrPause
        AddHandler _timer.Tick, AddressOf Tick
        AddHandler Unloaded, Sub() _timer.Stop()
    End Sub

    ''' <summary>
    ''' The actions offered for when the time is up: the key is what TimesUp sends, the value what is shown.
    ''' </summary>
    Public Property Actions As Dictionary(Of Object, String)
        Get
            Return _actions
        End Get
        Set(value As Dictionary(Of Object, String))
            _actions = value
            _action.ItemsSource = value
        End Set
    End Property

    Private Sub StartOrPause(sender As Object, e As RoutedEventArgs)
        If _timer.IsEnabled Then
            _timer.Stop()
            ShowState()
            Return
        End If
        Dim parts As String() = _time.Text.Split(":"c)
        Dim minutes, seconds As Integer
        If parts.Length > 2 OrElse Not Integer.TryParse(parts(0), minutes) OrElse (parts.Length = 2 AndAlso Not Integer.TryParse(parts(1), seconds)) Then Return
        Dim left As New TimeSpan(0, minutes, seconds)
        If left <= TimeSpan.Zero Then Return
        _endsAt = DateTime.Now + left
        _timer.Start()
        ShowState()
    End Sub

    Private Sub ShowState()
        _time.IsReadOnly = _timer.IsEnabled
        _start.Content = If(_timer.IsEnabled, ChrW(&H2016), ChrW(&H25B6))
        _action.IsEnabled = Not _timer.IsEnabled
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        Dim left As TimeSpan = _endsAt - DateTime.Now
        If left < TimeSpan.Zero Then left = TimeSpan.Zero
        ' Whole seconds are rounded up, so the display reaches 00:00 when the time is up.
        Dim shown As Integer = CInt(Math.Ceiling(left.TotalSeconds))
        _time.Text = String.Format("{0:00}:{1:00}", shown \ 60, shown Mod 60)
        If left > TimeSpan.Zero Then Return
        _timer.Stop()
        ShowState()
        System.Media.SystemSounds.Exclamation.Play()
        Dim chosen As Object = Nothing
        If _action.SelectedItem IsNot Nothing Then chosen = CType(_action.SelectedItem, KeyValuePair(Of Object, String)).Key
        RaiseEvent TimesUp(chosen)
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnMouseLeftButtonDown(e)
        BeginMove(e)
    End Sub
End Class
End Namespace
