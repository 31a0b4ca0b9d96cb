Partial Friend NotInheritable Class MainController2

    ''' <summary>
    ''' The page that the switch from CarbonPaper to HomeScreen adds (OnDBNoteTypeChanged): Normal a page over a
    ''' fresh screen capture with the strokes drawn over the desktop, Whiteboard a white page, Screen none and the
    ''' tool left as it is. Draw is set by LoadInkFile, which has already added its page and strokes: no page is
    ''' added, and the tool goes back to Brush as after Normal. Normal is the default.
    ''' </summary>
    Friend Enum PageAction
        Normal
        Whiteboard
        Screen
        Draw
    End Enum

    ''' <summary>
    ''' Plain stand-in for the plug-in host whose hooks the controller and the toolbar call: the writer plug-ins told
    ''' around a screen capture, the image-capture and brush-editor plug-ins that the tool commands close, and the two
    ''' fast-input helpers a catalog window asks for. No plug-in is part of this program, so none is loaded, and
    ''' there is nothing to tell, open or close.
    ''' </summary>
    Partial Public NotInheritable Class Placeholder

        Public Shared Sub OnWriterPluginsOpenUI()
        End Sub

        Public Shared Sub OnWriterPluginsCloseUI()
        End Sub

        Public Shared Sub CloseImageCapture()
        End Sub

        Public Shared Sub CloseBrushEditor()
        End Sub

        Public Shared Sub OpenFirstFastInput()
        End Sub

        Public Shared Sub OpenSecondFastInput()
        End Sub
    End Class

End Class
