''' <summary>
''' What MainViewModel.ConfirmDialogWorker confirms: Browser is checked with Validate() before the dialog closes, and
''' Action's Callback runs after. No code creates this state or the worker, so nothing names the types of the two
''' fields; they are bound late.
''' </summary>
Friend NotInheritable Class ConfirmationState
    Public Browser As Object
    Public Action As Object
End Class
