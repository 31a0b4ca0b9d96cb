' A small working replacement of Technewlogic.WpfDialogManagement, an outside library that is not served here,
' written from its callers: the message, custom content, wait and progress dialogs. Each is a box with its caption,
' its body and the buttons its DialogMode gives, centred on a cover that hides the window's content while it shows.

''' <summary>Caption, buttons and their actions, Show and Close, common to every dialog.</summary>
Public MustInherit Class DialogBase
    Implements IDialog

    Private ReadOnly _mode As DialogMode
    Private _isShown As Boolean

    Protected Sub New(manager As DialogManager, caption As String, mode As DialogMode)
        Me.Manager = manager
        Me.Caption = caption
        _mode = mode
    End Sub

    Protected ReadOnly Property Manager As DialogManager

    ''' <summary>The brush of the cover behind the box.</summary>
    Protected Property Cover As Brush = New SolidColorBrush(Color.FromArgb(&H80, 0, 0, 0))

    Friend Property View As FrameworkElement
    Friend Property Overlay As OverlayAdorner

    Friend ReadOnly Property IsShown As Boolean
        Get
            Return _isShown
        End Get
    End Property

    Public Property Caption As String Implements IDialog.Caption
    Public Property OkText As String = "OK" Implements IDialog.OkText
    Public Property CancelText As String = "Cancel" Implements IDialog.CancelText
    Public Property YesText As String = "Yes" Implements IDialog.YesText
    Public Property NoText As String = "No" Implements IDialog.NoText
    Public Property Ok As Action Implements IDialog.Ok
    Public Property Cancel As Action Implements IDialog.Cancel
    Public Property Yes As Action Implements IDialog.Yes
    Public Property No As Action Implements IDialog.No
    Public Property CloseBehavior As DialogCloseBehavior Implements IDialog.CloseBehavior

    ''' <summary>Shows the dialog over the window's content; a dialog already shown stays as it is.</summary>
    Public Sub Show() Implements IDialog.Show
        If _isShown Then Return
        If View Is Nothing Then View = BuildView()
        _isShown = True
        Manager.Open(Me)
    End Sub

    ''' <summary>Takes the dialog away; closing a dialog that is not shown does nothing.</summary>
    Public Sub Close() Implements IDialog.Close
        If Not _isShown Then Return
        _isShown = False
        Manager.Remove(Me)
    End Sub

    ''' <summary>What the box shows between its caption and its buttons.</summary>
    Protected MustOverride Function CreateBody() As UIElement

    Protected Shared Function CreateText(text As String) As TextBlock
        Return New TextBlock With {.Text = text, .TextWrapping = TextWrapping.Wrap, .MaxWidth = 480, .Margin = New Thickness(0, 0, 0, 12)}
    End Function

    Private Function BuildView() As FrameworkElement
        Dim box As New StackPanel With {.MinWidth = 280}
        If Not String.IsNullOrEmpty(Caption) Then
            box.Children.Add(New TextBlock With {.Text = Caption, .FontSize = 16, .FontWeight = FontWeights.Bold, .Margin = New Thickness(0, 0, 0, 12)})
        End If
        box.Children.Add(CreateBody())

        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Select Case _mode
            Case DialogMode.Ok
                AddButton(buttons, OkText, Sub() Press(Ok))
            Case DialogMode.OkCancel
                AddButton(buttons, OkText, Sub() Press(Ok))
                AddButton(buttons, CancelText, Sub() Press(Cancel))
            Case DialogMode.YesNo, DialogMode.MessageYesNo
                AddButton(buttons, YesText, Sub() Press(Yes))
                AddButton(buttons, NoText, Sub() Press(No))
            Case DialogMode.YesNoCancel
                AddButton(buttons, YesText, Sub() Press(Yes))
                AddButton(buttons, NoText, Sub() Press(No))
                AddButton(buttons, CancelText, Sub() Press(Cancel))
        End Select
        box.Children.Add(buttons)

        Dim frame As New Border With {
            .Child = box,
            .Background = Brushes.White,
            .BorderBrush = Brushes.Gray,
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(4),
            .Padding = New Thickness(20),
            .HorizontalAlignment = HorizontalAlignment.Center,
            .VerticalAlignment = VerticalAlignment.Center}
        Dim cover As New Grid With {.Background = Me.Cover}
        cover.Children.Add(frame)
        Return cover
    End Function

    Private Shared Sub AddButton(panel As StackPanel, text As String, onClick As Action)
        Dim button As New Button With {.Content = text, .MinWidth = 80, .Margin = New Thickness(8, 0, 0, 0), .Padding = New Thickness(8, 4, 8, 4)}
        AddHandler button.Click, Sub(s, e) onClick()
        panel.Children.Add(button)
    End Sub

    ''' <summary>A button closes the dialog first, unless the caller closes it, then runs its action.</summary>
    Private Sub Press(action As Action)
        If CloseBehavior <> DialogCloseBehavior.ExplicitClose Then Close()
        If action IsNot Nothing Then action()
    End Sub

End Class

Public Class MessageDialog
    Inherits DialogBase
    Implements IMessageDialog

    Private ReadOnly _message As String

    Friend Sub New(manager As DialogManager, message As String, caption As String, mode As DialogMode)
        MyBase.New(manager, caption, mode)
        _message = message
    End Sub

    Protected Overrides Function CreateBody() As UIElement
        Return CreateText(_message)
    End Function

End Class

Public Class CustomContentDialog
    Inherits DialogBase
    Implements ICustomContentDialog

    Private ReadOnly _content As Object

    Friend Sub New(manager As DialogManager, content As Object, caption As String, mode As DialogMode)
        MyBase.New(manager, caption, mode)
        _content = content
    End Sub

    Protected Overrides Function CreateBody() As UIElement
        Return New ContentControl With {.Content = _content, .Margin = New Thickness(0, 0, 0, 12)}
    End Function

End Class

''' <summary>Shows its message and a running bar while a worker runs on another thread.</summary>
Public Class WaitDialog
    Inherits DialogBase
    Implements IWaitDialog

    Protected Shared _current As WaitDialog
    Private ReadOnly _message As String

    Friend Sub New(manager As DialogManager, message As String, mode As DialogMode)
        MyBase.New(manager, Nothing, mode)
        _message = message
    End Sub

    ''' <summary>The wait or progress dialog last shown with Show(Action).</summary>
    Public Shared ReadOnly Property Current As WaitDialog
        Get
            Return _current
        End Get
    End Property

    Public Property BackgroundCover As Brush Implements IWaitDialog.BackgroundCover
        Get
            Return Cover
        End Get
        Set(value As Brush)
            Cover = value
        End Set
    End Property

    Public Property CloseWhenWorkerFinished As Boolean Implements IWaitDialog.CloseWhenWorkerFinished
    Public Property WorkerReady As Action Implements IWaitDialog.WorkerReady

    ''' <summary>
    ''' Shows the dialog and runs the worker on a pool thread. When it ends, WorkerReady runs on the window's
    ''' dispatcher, then the dialog closes if CloseWhenWorkerFinished is set.
    ''' </summary>
    Public Overridable Overloads Sub Show(worker As Action) Implements IWaitDialog.Show
        _current = Me
        Show()
        Threading.Tasks.Task.Run(worker).ContinueWith(Sub(t) Manager.Dispatcher.BeginInvoke(New Action(AddressOf OnWorkerFinished)))
    End Sub

    Private Sub OnWorkerFinished()
        If WorkerReady IsNot Nothing Then WorkerReady.Invoke()
        If CloseWhenWorkerFinished Then Close()
    End Sub

    Protected Overrides Function CreateBody() As UIElement
        Dim body As New StackPanel
        If Not String.IsNullOrEmpty(_message) Then body.Children.Add(CreateText(_message))
        body.Children.Add(CreateBar())
        Return body
    End Function

    Protected Overridable Function CreateBar() As ProgressBar
        Return New ProgressBar With {.IsIndeterminate = True, .Height = 12, .Margin = New Thickness(0, 0, 0, 12)}
    End Function

End Class

''' <summary>A wait dialog whose bar shows the Progress the caller sets, from 0 to 100.</summary>
Public Class ProgressDialog
    Inherits WaitDialog
    Implements IProgressDialog

    Private _progress As Integer
    Private _bar As ProgressBar

    Friend Sub New(manager As DialogManager, message As String, mode As DialogMode)
        MyBase.New(manager, message, mode)
    End Sub

    Public Property Progress As Integer Implements IProgressDialog.Progress
        Get
            Return _progress
        End Get
        Set(value As Integer)
            _progress = value
            If _bar IsNot Nothing Then _bar.Value = value
        End Set
    End Property

    ''' <summary>A progress dialog is driven by its caller: what Show is given is its cancel callback.</summary>
    Public Overrides Sub Show(cancel As Action)
        Me.Cancel = cancel
        _current = Me
        Show()
    End Sub

    Protected Overrides Function CreateBar() As ProgressBar
        _bar = New ProgressBar With {.Minimum = 0, .Maximum = 100, .Value = _progress, .Height = 12, .Margin = New Thickness(0, 0, 0, 12)}
        Return _bar
    End Function

End Class
