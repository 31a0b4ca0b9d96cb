' Lets the user view and save a catalog stored in an XML file whose path is fixed at construction.
' The Loaded handler rereads the file and rebinds the list box to the catalog's list, and the Load
' button reruns that same handler. SaveCatalog writes the in-memory catalog back to the same path.
Imports System.Printing
Imports System.Drawing.Printing
Imports Evdenex.Ex
Imports WindowsInput
Imports System.Threading.Thread
Imports Evdenex.Controls
Imports Evdenex.Cloud.Storage.View
Imports System.Printing.Interop
Imports Evdenex.DrawingLib
Imports System.Windows

Public NotInheritable Class CatalogPanel
    Private CatalogFile As String
    ''' <summary>
    ''' Stays Nothing until the first load, so saving before Loaded passes Nothing to SaveXML.
    ''' </summary>
    Private catalog As Evdenex.Res.FileLocationHelper.Catalog

    Sub New(CatalogFile As String)

        InitializeComponent()

        Me.CatalogFile = CatalogFile
    End Sub

    Friend Sub SaveCatalog()
        Try
            ' Write failures are reported as an error notification instead of being thrown, so
            ' callers need no handler of their own.
            Evdenex.Res.FileLocationHelper.LoadFiles.SaveXML(CatalogFile, catalog)
        Catch ex As Exception
            MainController2.GetInstance().NotifyWithKind(ex.Message, AppState.CurrentPath, WPFGrowlNotification.NotificationKind.Error)
        End Try
    End Sub

    Private Sub CatalogPanel_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        catalog = Evdenex.Res.FileLocationHelper.LoadFiles.LoadXML(CatalogFile)
        CatalogListBox.ItemsSource = catalog.CatalogList
    End Sub

    Private Sub LoadButton_Click(sender As Object, e As RoutedEventArgs) Handles LoadButton.Click
        CatalogPanel_Loaded(sender, e)
    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        SaveCatalog()
    End Sub

End Class
