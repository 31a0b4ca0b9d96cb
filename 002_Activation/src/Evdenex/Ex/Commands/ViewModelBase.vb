Imports System.ComponentModel
Namespace Global.Evdenex.Ex.Commands
''' <summary>
''' Base of the view models: raises PropertyChanged. RaisePropertyChanged, OnPropertyChanged, NotifyChanged and
''' Notify are the names the view models call it by; all four do the same.
''' </summary>
Public MustInherit Class ViewModelBase
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Sub OnPropertyChanged(propertyName As String)
        RaisePropertyChanged(propertyName)
    End Sub

    Protected Sub NotifyChanged(propertyName As String)
        RaisePropertyChanged(propertyName)
    End Sub

    Protected Sub Notify(propertyName As String)
        RaisePropertyChanged(propertyName)
    End Sub
End Class
End Namespace
