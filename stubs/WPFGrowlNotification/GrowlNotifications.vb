' A small working replacement of WPFGrowlNotification, an outside library that is not served here, written from
' its callers: the element, placed in a window, that shows notifications in its top right corner.

''' <summary>Stacks each added notification in the top right corner and takes it away after a few seconds.</summary>
Public Class GrowlNotifications
    Inherits StackPanel

    Private Shared ReadOnly ShowTime As TimeSpan = TimeSpan.FromSeconds(5)

    Public Sub New()
        HorizontalAlignment = HorizontalAlignment.Right
        VerticalAlignment = VerticalAlignment.Top
        Width = 320
        Margin = New Thickness(0, 12, 12, 0)
    End Sub

    Public Sub AddNotification(notification As Notification)
        Dim text As New StackPanel
        If Not String.IsNullOrEmpty(notification.Title) Then
            text.Children.Add(New TextBlock With {.Text = notification.Title, .FontWeight = FontWeights.Bold, .Foreground = Brushes.White, .TextWrapping = TextWrapping.Wrap})
        End If
        text.Children.Add(New TextBlock With {.Text = notification.Message, .Foreground = Brushes.White, .TextWrapping = TextWrapping.Wrap})

        Dim item As New Border With {
            .Child = text,
            .Background = BrushOf(notification.Kind),
            .CornerRadius = New CornerRadius(4),
            .Padding = New Thickness(12, 8, 12, 8),
            .Margin = New Thickness(0, 0, 0, 8)}
        Children.Add(item)

        Dim timer As New DispatcherTimer With {.Interval = ShowTime}
        AddHandler timer.Tick, Sub(s, e)
                                   timer.Stop()
                                   Children.Remove(item)
                               End Sub
        timer.Start()
    End Sub

    Private Shared Function BrushOf(kind As NotificationKind) As Brush
        Select Case kind
            Case NotificationKind.Error
                Return New SolidColorBrush(Color.FromArgb(&HE6, &HB0, &H30, &H30))
            Case NotificationKind.Information
                Return New SolidColorBrush(Color.FromArgb(&HE6, &H2E, &H6E, &HB0))
            Case Else
                Return New SolidColorBrush(Color.FromArgb(&HE6, &H40, &H40, &H40))
        End Select
    End Function

End Class
