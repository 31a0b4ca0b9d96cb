' Plain stand-in for PPTxParser, which renders the slides of a presentation into pictures. Rendering slides needs
' PowerPoint or a slide renderer, a host that is not here, so the parser reports itself unavailable and renders
' nothing; the board then tells the user that the presentation cannot be opened.
Public Class PPTxParser

    Public Shared ReadOnly Property IsAvailable As Boolean
        Get
            Return False
        End Get
    End Property

    Public Shared Function ReadAsPicture(sourceFile As String, outputFolder As String, withShapes As Boolean, slideSize As System.Windows.Size) As Boolean
        Return False
    End Function

End Class
