Imports System.Windows
Imports System.Windows.Controls

Partial Public NotInheritable Class NotificationWindow
    Inherits Window


#Region "Constructors"
    ''' <summary>
    ''' Private, so windows are only created through ShowNotifications.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
        ' Read once at construction; later changes to AppState.Flow do not reach an open
        ' window.
        Me.FlowDirection = AppState.Flow
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Sets the message text.
    ''' </summary>
    ''' <param name="dark">Selects which of the two texts is shown.</param>
    Public Sub SetMessage(ByVal dark As Boolean)

        ' The flag only picks between two resource keys; the text shown comes from the
        ' resource lookup.
        Dim input As String = CStr(IIf(dark, "Visual_Studio_2012_Dark", "Visual_Studio_2012_Light"))

        Me.MessageText.Text = UiHelpers.GetResourceString(input)
    End Sub
#End Region
#Region "Events"
    ''' <summary>
    ''' Handles the Click event of the Button control.
    ''' </summary>
    ''' <param name="sender">The source of the event.</param>
    ''' <param name="e">The <see cref="RoutedEventArgs" /> instance containing the event data.</param>
    Private Sub HandleClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim linkButton = DirectCast(sender, Button)

        Try
            ' Each link button carries its target in Tag; a missing Tag or a failed start is
            ' ignored and the window stays open.
            Process.Start(linkButton.Tag.ToString())
        Catch
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Shows the notification List.
    ''' </summary>
    ''' <param name="notifyTypes">The notify types which should be shown.</param>
    ''' <param name="isResetDontShowAgainMessages">Define if don't show messages should be reseted.</param>
    Public Shared Sub ShowNotifications(ByVal notifyTypes() As String, ByVal isResetDontShowAgainMessages As Boolean)
        Dim notificationListVM As New UrlCatalog()

        notificationListVM.FillFiltered(notifyTypes, isResetDontShowAgainMessages)

        ' Nothing is shown when the filtered list is empty.
        If notificationListVM.NotifyList.Count > 0 Then
            Dim dialog As New NotificationWindow()
            dialog.DataContext = notificationListVM
            ' The reset flag also selects the message text.
            dialog.SetMessage(isResetDontShowAgainMessages)
            dialog.ShowDialog()
        End If

    End Sub

    Public Shared Sub ShowNotificationsFromText(ByVal notify As String, ByVal isResetDontShowAgainMessages As Boolean)
        If Not String.IsNullOrEmpty(notify) Then
            ' Comma-separated types, e.g. "a,b" becomes {"a", "b"}; spaces around items are
            ' kept. Null or empty text shows nothing.
            ShowNotifications(notify.Split(","c), isResetDontShowAgainMessages)
        End If
    End Sub
End Class
