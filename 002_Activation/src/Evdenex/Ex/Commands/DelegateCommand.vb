Imports System.Windows.Input
Namespace Global.Evdenex.Ex.Commands
''' <summary>
''' What the two delegate commands share: CanExecuteChanged, raised on request and, unless automatic requery is
''' disabled, also whenever WPF suggests a requery; and the switch of DelegateCommandService.
''' </summary>
Public MustInherit Class DelegateCommandBase
    Implements ICommand

    Private ReadOnly _isAutomaticRequeryDisabled As Boolean
    ' Kept here as strong references: CommandManager.RequerySuggested holds its handlers weakly.
    Private ReadOnly _handlers As New List(Of EventHandler)

    Protected Sub New(isAutomaticRequeryDisabled As Boolean)
        _isAutomaticRequeryDisabled = isAutomaticRequeryDisabled
        DelegateCommandService.Register(Me)
    End Sub

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            SyncLock _handlers
                _handlers.Add(value)
            End SyncLock
            If Not _isAutomaticRequeryDisabled Then AddRequery(value)
        End AddHandler
        RemoveHandler(value As EventHandler)
            SyncLock _handlers
                _handlers.Remove(value)
            End SyncLock
            If Not _isAutomaticRequeryDisabled Then RemoveRequery(value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            Dim copy As EventHandler()
            SyncLock _handlers
                copy = _handlers.ToArray()
            End SyncLock
            For Each handler In copy
                handler(sender, e)
            Next
        End RaiseEvent
    End Event

    ' CommandManager is WPF's; it is only touched here, when a handler is added or removed.
    Private Shared Sub AddRequery(value As EventHandler)
        AddHandler CommandManager.RequerySuggested, value
    End Sub

    Private Shared Sub RemoveRequery(value As EventHandler)
        RemoveHandler CommandManager.RequerySuggested, value
    End Sub

    ''' <summary>
    ''' Tells the bound controls to ask CanExecute again; call it on the thread that owns them.
    ''' </summary>
    Public Sub RaiseCanExecuteChanged()
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
    End Sub

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
        Return DelegateCommandService.IsEnabled AndAlso CanExecuteCore(parameter)
    End Function

    Public Sub Execute(parameter As Object) Implements ICommand.Execute
        ExecuteCore(parameter)
    End Sub

    Protected MustOverride Function CanExecuteCore(parameter As Object) As Boolean
    Protected MustOverride Sub ExecuteCore(parameter As Object)
End Class

''' <summary>
''' A command that runs an action, while an optional predicate allows it.
''' </summary>
Public Class DelegateCommand
    Inherits DelegateCommandBase

    Private ReadOnly _executeMethod As Action
    Private ReadOnly _canExecuteMethod As Func(Of Boolean)

    Public Sub New(executeMethod As Action)
        Me.New(executeMethod, Nothing, False)
    End Sub

    Public Sub New(executeMethod As Action, canExecuteMethod As Func(Of Boolean))
        Me.New(executeMethod, canExecuteMethod, False)
    End Sub

    Public Sub New(executeMethod As Action, canExecuteMethod As Func(Of Boolean), isAutomaticRequeryDisabled As Boolean)
        MyBase.New(isAutomaticRequeryDisabled)
        _executeMethod = executeMethod
        _canExecuteMethod = canExecuteMethod
    End Sub

    Protected Overrides Function CanExecuteCore(parameter As Object) As Boolean
        Return _canExecuteMethod Is Nothing OrElse _canExecuteMethod()
    End Function

    Protected Overrides Sub ExecuteCore(parameter As Object)
        _executeMethod()
    End Sub
End Class

''' <summary>
''' A command whose action and predicate take the command parameter as T.
''' </summary>
Public Class DelegateCommand(Of T)
    Inherits DelegateCommandBase

    Private ReadOnly _executeMethod As Action(Of T)
    Private ReadOnly _canExecuteMethod As Func(Of T, Boolean)

    Public Sub New(executeMethod As Action(Of T))
        Me.New(executeMethod, Nothing, False)
    End Sub

    Public Sub New(executeMethod As Action(Of T), canExecuteMethod As Func(Of T, Boolean), isAutomaticRequeryDisabled As Boolean)
        MyBase.New(isAutomaticRequeryDisabled)
        _executeMethod = executeMethod
        _canExecuteMethod = canExecuteMethod
    End Sub

    Protected Overrides Function CanExecuteCore(parameter As Object) As Boolean
        Return _canExecuteMethod Is Nothing OrElse _canExecuteMethod(CType(parameter, T))
    End Function

    Protected Overrides Sub ExecuteCore(parameter As Object)
        _executeMethod(CType(parameter, T))
    End Sub
End Class
End Namespace
