Imports System.Windows
Namespace Global.Evdenex.Cloud.Storage
''' <summary>
''' Plain stand-in for the client of the cloud storage server, which is not here: the storage and download panels
''' say that no cloud storage is available.
''' </summary>
Public Class CloudService
    Private Const NoServer As String = "No cloud storage is available."

    Public Sub OpenStorage()
        MessageBox.Show(NoServer)
    End Sub

    Public Sub OpenDownload()
        MessageBox.Show(NoServer)
    End Sub
End Class
End Namespace
