Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Namespace Global.Evdenex.ScreenLock
''' <summary>
''' Asks for the screen lock's password twice. OK with two equal, non-empty entries closes the form with the password
''' in FinalPassword; entries that differ are marked and the form stays. Cancel leaves FinalPassword empty.
''' </summary>
Public Class PasswordForm
    Inherits Window

    ''' <summary>
    ''' _first takes the password and _second its repeat, which Confirm compares.
    ''' </summary>
    Private ReadOnly _first As New PasswordBox With {.Width = 200, .Margin = New Thickness(0, 0, 0, 6)}
    Private ReadOnly _second As New PasswordBox With {.Width = 200, .Margin = New Thickness(0, 0, 0, 6)}

    ''' <summary>
    ''' Stays empty unless Confirm accepts, so a caller can tell a cancel from the empty value as
    ''' well as from DialogResult.
    ''' </summary>
    Public Property FinalPassword As String = String.Empty

    Public Sub New()
        SizeToContent = SizeToContent.WidthAndHeight
        ResizeMode = ResizeMode.NoResize
        WindowStyle = WindowStyle.ToolWindow
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ' IsDefault lets Enter run Confirm.
        Dim ok As New Button With {.Content = ChrW(&H2714), .Width = 60, .IsDefault = True, .Margin = New Thickness(0, 0, 6, 0)}
        ' IsCancel closes the form on Escape without a handler, leaving FinalPassword empty.
        Dim cancel As New Button With {.Content = ChrW(&H2716), .Width = 60, .IsCancel = True}
        AddHandler ok.Click, AddressOf Confirm
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        buttons.Children.Add(ok)
        buttons.Children.Add(cancel)
        Dim panel As New StackPanel With {.Margin = New Thickness(12)}
        panel.Children.Add(_first)
        panel.Children.Add(_second)
        panel.Children.Add(buttons)
        Content = panel
        ' Focus is set on Loaded, because the box cannot take keyboard focus before the window is
        ' shown.
        AddHandler Loaded, Sub() _first.Focus()
    End Sub

    Private Sub Confirm(sender As Object, e As RoutedEventArgs)
        ' An empty first entry only moves focus back, with no message.
        If _first.Password.Length = 0 Then
            _first.Focus()
        ElseIf _first.Password <> _second.Password Then
            ' Only the repeat is cleared, so the user retypes it against the first entry, which is
            ' kept.
            _second.BorderBrush = Brushes.Red
            _second.Clear()
            _second.Focus()
        Else
            ' Set before DialogResult, because setting DialogResult closes the form.
            FinalPassword = _first.Password
            DialogResult = True
        End If
    End Sub
End Class
End Namespace
