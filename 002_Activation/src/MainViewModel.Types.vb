Partial Friend NotInheritable Class MainViewModel

    ''' <summary>
    ''' The page-selection dialog of FileExportCommand (ShowCustomDialog): on OK the pages chosen in Archive are exported
    ''' by Host.
    ''' </summary>
    Friend NotInheritable Class AboutDialogState
        Public Host As MainViewModel
        Public Archive As PaperSelectionPanel

        Friend Sub ApplyArchive()
            Archive.CollectSelectedPapers()
            Host.ExportItems(Archive.GetSelectedPapers())
        End Sub
    End Class

End Class
