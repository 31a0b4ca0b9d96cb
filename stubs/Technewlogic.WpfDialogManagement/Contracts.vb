' A small working replacement of Technewlogic.WpfDialogManagement, an outside library that is not served here,
' written from its callers: the dialog contracts that the board's code holds its dialogs by.
Namespace Contracts

    ''' <summary>What every dialog has: caption, button texts and actions, close behaviour, Show and Close.</summary>
    Public Interface IDialog
        Property Caption As String
        Property OkText As String
        Property CancelText As String
        Property YesText As String
        Property NoText As String
        Property Ok As Action
        Property Cancel As Action
        Property Yes As Action
        Property No As Action
        Property CloseBehavior As DialogCloseBehavior
        Sub Show()
        Sub Close()
    End Interface

    Public Interface IMessageDialog
        Inherits IDialog
    End Interface

    Public Interface ICustomContentDialog
        Inherits IDialog
    End Interface

    ''' <summary>A dialog that stays while a worker runs on another thread.</summary>
    Public Interface IWaitDialog
        Inherits IDialog
        Property BackgroundCover As Brush
        Property CloseWhenWorkerFinished As Boolean
        Property WorkerReady As Action
        Overloads Sub Show(worker As Action)
    End Interface

    Public Interface IProgressDialog
        Inherits IWaitDialog
        Property Progress As Integer
    End Interface

End Namespace
