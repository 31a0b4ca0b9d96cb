Namespace Global.Evdenex.Ex.Commands
''' <summary>
''' Turns every delegate command off and on at once (while a dialog covers the board). The commands are held
''' weakly, so the ones no longer referenced are dropped.
''' </summary>
Public NotInheritable Class DelegateCommandService
    Private Shared ReadOnly _commands As New List(Of WeakReference(Of DelegateCommandBase))
    Private Shared _isEnabled As Boolean = True

    ''' <summary>
    ''' False between DisableAllCommands and EnableAllCommands: then no delegate command can execute.
    ''' </summary>
    Public Shared ReadOnly Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
    End Property

    Friend Shared Sub Register(command As DelegateCommandBase)
        SyncLock _commands
            _commands.RemoveAll(Function(r) Not r.TryGetTarget(Nothing))
            _commands.Add(New WeakReference(Of DelegateCommandBase)(command))
        End SyncLock
    End Sub

    Public Shared Sub DisableAllCommands()
        SetEnabled(False)
    End Sub

    Public Shared Sub EnableAllCommands()
        SetEnabled(True)
    End Sub

    Private Shared Sub SetEnabled(value As Boolean)
        _isEnabled = value
        Dim live As New List(Of DelegateCommandBase)
        SyncLock _commands
            For Each r In _commands
                Dim target As DelegateCommandBase = Nothing
                If r.TryGetTarget(target) Then live.Add(target)
            Next
        End SyncLock
        For Each target In live
            target.RaiseCanExecuteChanged()
        Next
    End Sub
End Class
End Namespace
