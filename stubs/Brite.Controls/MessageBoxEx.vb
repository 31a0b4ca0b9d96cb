' A small working replacement of Brite.Controls, an outside library that is not served here, written from its
' callers: a message box window with an icon, the caller's buttons, optional details and an optional timeout.

Public Enum MessageBoxExButtons
    YesNo
End Enum

Public Enum MessageBoxExIcons
    Information
    [Error]
End Enum

''' <summary>The answer of a Yes/No box; None when it timed out or was closed without a button.</summary>
Public Enum MessageBoxExResults
    None
    Yes
    No
End Enum

''' <summary>One button: the name Show answers with, and the text the button shows.</summary>
Public Class MessageBoxExButton

    Public Sub New(name As String, text As String)
        Me.Name = name
        Me.Text = text
    End Sub

    Public ReadOnly Property Name As String
    Public ReadOnly Property Text As String

End Class

''' <summary>Everything one box shows.</summary>
Public Class MessageBoxExInfo
    Public Property Text As String
    Public Property Title As String
    Public Property Icon As MessageBoxExIcons
    Public Property Buttons As List(Of MessageBoxExButton)
    Public Property Details As String
End Class

Public NotInheritable Class MessageBoxEx

    Private Sub New()
    End Sub

    ''' <summary>Shows a Yes/No box that closes by itself, answering None, after timeoutSeconds (none when 0 or less).</summary>
    Public Shared Function Show(text As String, caption As String, buttons As MessageBoxExButtons, icon As MessageBoxExIcons, timeoutSeconds As Integer) As MessageBoxExResults
        Dim choices As New List(Of MessageBoxExButton) From {
            New MessageBoxExButton(NameOf(MessageBoxExResults.Yes), "Yes"),
            New MessageBoxExButton(NameOf(MessageBoxExResults.No), "No")}
        Select Case ShowBox(text, caption, icon, choices, Nothing, timeoutSeconds)
            Case NameOf(MessageBoxExResults.Yes)
                Return MessageBoxExResults.Yes
            Case NameOf(MessageBoxExResults.No)
                Return MessageBoxExResults.No
            Case Else
                Return MessageBoxExResults.None
        End Select
    End Function

    ''' <summary>Shows the box the info describes and answers with the Name of the button pressed, or Nothing.</summary>
    Public Shared Function Show(info As MessageBoxExInfo) As String
        Return ShowBox(info.Text, info.Title, info.Icon, info.Buttons, info.Details, 0)
    End Function

    Private Shared Function ShowBox(text As String, title As String, icon As MessageBoxExIcons, buttons As IEnumerable(Of MessageBoxExButton), details As String, timeoutSeconds As Integer) As String
        Dim answer As String = Nothing
        Dim window As New Window With {
            .Title = title,
            .SizeToContent = SizeToContent.WidthAndHeight,
            .ResizeMode = ResizeMode.NoResize,
            .WindowStartupLocation = WindowStartupLocation.CenterScreen,
            .Topmost = True}

        Dim glyph As New Border With {
            .Width = 32, .Height = 32, .CornerRadius = New CornerRadius(16), .VerticalAlignment = VerticalAlignment.Top,
            .Margin = New Thickness(0, 0, 12, 0),
            .Background = If(icon = MessageBoxExIcons.Error, Brushes.Firebrick, Brushes.SteelBlue),
            .Child = New TextBlock With {.Text = If(icon = MessageBoxExIcons.Error, ChrW(&HD7), "i"), .Foreground = Brushes.White,
                .FontSize = 18, .FontWeight = FontWeights.Bold, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}}
        Dim message As New DockPanel With {.Margin = New Thickness(0, 0, 0, 12)}
        message.Children.Add(glyph)
        message.Children.Add(New TextBlock With {.Text = text, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 480, .VerticalAlignment = VerticalAlignment.Center})

        Dim body As New StackPanel With {.Margin = New Thickness(16), .MinWidth = 300}
        body.Children.Add(message)
        If Not String.IsNullOrEmpty(details) Then
            body.Children.Add(New Expander With {.Header = "Details", .Margin = New Thickness(0, 0, 0, 12), .Content =
                New TextBox With {.Text = details, .IsReadOnly = True, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 520, .MaxHeight = 200,
                    .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}})
        End If

        Dim row As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        For Each choice In buttons
            Dim button As New Button With {.Content = choice.Text, .MinWidth = 80, .Margin = New Thickness(8, 0, 0, 0), .Padding = New Thickness(8, 4, 8, 4)}
            Dim name = choice.Name
            AddHandler button.Click, Sub(s, e)
                                         answer = name
                                         window.Close()
                                     End Sub
            row.Children.Add(button)
        Next
        body.Children.Add(row)
        window.Content = body

        Dim timer As DispatcherTimer = Nothing
        If timeoutSeconds > 0 Then
            timer = New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(timeoutSeconds)}
            AddHandler timer.Tick, Sub(s, e) window.Close()
            timer.Start()
        End If
        window.ShowDialog()
        If timer IsNot Nothing Then timer.Stop()
        Return answer
    End Function

End Class
