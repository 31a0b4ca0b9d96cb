Namespace Global.Evdenex.OfficeAddIn
''' <summary>
''' Plain stand-in for the PowerPoint add-in's helpers: slideshows play in PowerPoint, a host program that is not here,
''' so none is available. The slideshow host itself is AppContext.
''' </summary>
Public NotInheritable Class SlideshowHelperExtentions
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property IsAvailable As Boolean = False
End Class
End Namespace
