Partial Friend NotInheritable Class MainViewModel

    ''' <summary>
    ''' The page-selection dialog of FileExportCommand (ShowCustomDialog): on OK the pages chosen in SelectionPanel are exported
    ''' by Host.
    ''' </summary>
    Friend NotInheritable Class PageExportDialogState
        Public Host As MainViewModel
        Public SelectionPanel As PaperSelectionPanel

        Friend Sub ExportSelectedPapers()
            SelectionPanel.CollectSelectedPapers()
            Host.ExportItems(SelectionPanel.GetSelectedPapers())
        End Sub
    End Class

End Class
