Namespace Global.Evdenex.Controls

    ''' <summary>
    ''' A context menu that holds ordinary controls (such as a tab control of colour pickers) as they are, not
    ''' wrapped in menu items, so using them does not close the menu. It stays open until it is closed, unless
    ''' StaysOpen is cleared, in which case a click outside closes it as well.
    ''' </summary>
    Public Class StaysOpenContextMenu
        Inherits ContextMenu

        Shared Sub New()
            StaysOpenProperty.OverrideMetadata(GetType(StaysOpenContextMenu), New FrameworkPropertyMetadata(True))
        End Sub

        Public Sub CloseContextMenu()
            IsOpen = False
        End Sub

        Protected Overrides Function IsItemItsOwnContainerOverride(item As Object) As Boolean
            Return TypeOf item Is UIElement
        End Function

    End Class

End Namespace
