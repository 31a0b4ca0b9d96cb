' A small working replacement of WPFGrowlNotification, an outside library that is not served here, written from
' its callers: one short message for GrowlNotifications to show.

''' <summary>What a notification tells of; the board passes 2 for failures and 3 for work done.</summary>
Public Enum NotificationKind
    Normal = 0
    [Error] = 2
    Information = 3
End Enum

Public Class Notification

    Public Property Title As String
    Public Property Message As String
    Public Property Kind As NotificationKind

    Public Shared Function CreateNotification(message As String) As Notification
        Return CreateNotification(message, Nothing, NotificationKind.Normal)
    End Function

    Public Shared Function CreateNotification(message As String, title As String, kind As NotificationKind) As Notification
        Return New Notification With {.Message = message, .Title = title, .Kind = kind}
    End Function

End Class
