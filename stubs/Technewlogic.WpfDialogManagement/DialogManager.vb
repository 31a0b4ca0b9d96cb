' A small working replacement of Technewlogic.WpfDialogManagement, an outside library that is not served here,
' written from its callers: the manager that creates a window's dialogs and draws each one over the window's
' content, in the window's adorner layer.

''' <summary>Which buttons a dialog shows.</summary>
Public Enum DialogMode
    None
    Ok
    OkCancel
    YesNo
    YesNoCancel
    MessageYesNo
End Enum

''' <summary>Whether a button closes its dialog before its action runs, or only the caller's Close does.</summary>
Public Enum DialogCloseBehavior
    AutoClose
    ExplicitClose
End Enum

''' <summary>Creates dialogs shown inside one window and counts those that are open.</summary>
Public Class DialogManager
    Private ReadOnly _window As Window
    Private ReadOnly _dispatcher As Dispatcher
    Private _visibleCount As Integer

    ''' <summary>Raised with the number of open dialogs each time a dialog opens or closes.</summary>
    Public Event DialogVisibleChanged(sender As Object, visibleCount As Integer)

    Public Sub New(window As Window, dispatcher As Dispatcher)
        _window = window
        _dispatcher = dispatcher
    End Sub

    Friend ReadOnly Property Dispatcher As Dispatcher
        Get
            Return _dispatcher
        End Get
    End Property

    Public Function CreateMessageDialog(message As String, mode As DialogMode) As IMessageDialog
        Return CreateMessageDialog(message, Nothing, mode)
    End Function

    Public Function CreateMessageDialog(message As String, caption As String, mode As DialogMode) As IMessageDialog
        Return New MessageDialog(Me, message, caption, mode)
    End Function

    Public Function CreateCustomContentDialog(content As Object, mode As DialogMode) As ICustomContentDialog
        Return CreateCustomContentDialog(content, Nothing, mode)
    End Function

    Public Function CreateCustomContentDialog(content As Object, caption As String, mode As DialogMode) As ICustomContentDialog
        Return New CustomContentDialog(Me, content, caption, mode)
    End Function

    Public Function CreateProgressDialog(message As String, mode As DialogMode) As IProgressDialog
        Return New ProgressDialog(Me, message, mode)
    End Function

    Public Function CreateWaitDialog(mode As DialogMode) As IWaitDialog
        Return CreateWaitDialog(Nothing, mode)
    End Function

    Public Function CreateWaitDialog(message As String, mode As DialogMode) As IWaitDialog
        Return New WaitDialog(Me, message, mode)
    End Function

    Friend Sub Open(dialog As DialogBase)
        _visibleCount += 1
        Place(dialog)
        RaiseEvent DialogVisibleChanged(Me, _visibleCount)
    End Sub

    Friend Sub Remove(dialog As DialogBase)
        If dialog.Overlay IsNot Nothing Then
            Dim layer = TryCast(VisualTreeHelper.GetParent(dialog.Overlay), AdornerLayer)
            If layer IsNot Nothing Then layer.Remove(dialog.Overlay)
        End If
        _visibleCount -= 1
        RaiseEvent DialogVisibleChanged(Me, _visibleCount)
    End Sub

    Private Sub Place(dialog As DialogBase)
        Dim target = CType(_window.Content, FrameworkElement)
        Dim layer = AdornerLayer.GetAdornerLayer(target)
        If layer Is Nothing Then
            ' The window's content has no adorner layer before it is first laid out: the dialog is placed once it
            ' has loaded, if it is still open then.
            Dim onLoaded As RoutedEventHandler = Nothing
            onLoaded = Sub(s, e)
                           RemoveHandler target.Loaded, onLoaded
                           If dialog.IsShown Then Place(dialog)
                       End Sub
            AddHandler target.Loaded, onLoaded
            Return
        End If
        If dialog.Overlay Is Nothing Then dialog.Overlay = New OverlayAdorner(target, dialog.View)
        If VisualTreeHelper.GetParent(dialog.Overlay) Is Nothing Then layer.Add(dialog.Overlay)
    End Sub

End Class

''' <summary>Lays one dialog view over the whole of the element it adorns.</summary>
Friend NotInheritable Class OverlayAdorner
    Inherits Adorner

    Private ReadOnly _view As UIElement

    Public Sub New(adornedElement As UIElement, view As UIElement)
        MyBase.New(adornedElement)
        _view = view
        AddVisualChild(view)
    End Sub

    Protected Overrides ReadOnly Property VisualChildrenCount As Integer
        Get
            Return 1
        End Get
    End Property

    Protected Overrides Function GetVisualChild(index As Integer) As Visual
        Return _view
    End Function

    Protected Overrides Function MeasureOverride(constraint As Size) As Size
        _view.Measure(AdornedElement.RenderSize)
        Return AdornedElement.RenderSize
    End Function

    Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
        _view.Arrange(New Rect(AdornedElement.RenderSize))
        Return finalSize
    End Function

End Class
