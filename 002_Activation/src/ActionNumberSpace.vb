''' <summary>
''' Numbered board actions. SendingWindowManager hands AutoPasteSendFileAction to MainViewModel.ExecuteToolCommand,
''' which takes it as text.
''' </summary>
Friend Enum ActionNumberSpace
    AutoPasteSendFileAction
End Enum
