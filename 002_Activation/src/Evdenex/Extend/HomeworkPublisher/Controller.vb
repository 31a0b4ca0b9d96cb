Imports System.Windows
Namespace Global.Evdenex.Extend.HomeworkPublisher
''' <summary>
''' Plain stand-in for the homework publisher, the client of a homework server that is not here. It holds no server
''' configuration, so the board keeps picture sending off, and its dialogs say that no server is available.
''' </summary>
Public NotInheritable Class Controller
    Private Const NoServer As String = "No homework server is available."

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property Instance As New Controller()

    Public ReadOnly Property HasConfig As Boolean = False

    Public Sub ShowSettingsDialog(owner As Window)
        MessageBox.Show(NoServer)
    End Sub

    Public Sub ShowPublishDialog(owner As Window, files As String())
        MessageBox.Show(NoServer)
    End Sub
End Class
End Namespace
