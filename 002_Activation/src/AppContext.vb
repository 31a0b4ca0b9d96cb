''' <summary>
''' Plain stand-in for the slideshow host, which plays a PowerPoint slideshow behind the board: PowerPoint is a host
''' program that is not here. Activate reports Unavailable to the callback given to Initialize, so the board stays as it
''' is; with no show there is no step to go to and no pages to save.
''' </summary>
Friend NotInheritable Class AppContext

    Public Enum PapersSavedState
        Save
        UnSave
    End Enum

    Private _stateChanged As Action(Of SlideshowState)

    Public Sub New(owner As IntPtr)
    End Sub

    Public Sub Initialize(stateChanged As Action(Of SlideshowState))
        _stateChanged = stateChanged
    End Sub

    Public Sub Activate(fileName As String)
        _stateChanged(SlideshowState.Unavailable)
    End Sub

    Public Function CanPrev() As Boolean
        Return False
    End Function

    Public Function CanNext() As Boolean
        Return False
    End Function

    Public Sub PrevStep()
    End Sub

    Public Sub NextStep()
    End Sub

    ''' <summary>Called before the board asks whether the annotated pages are saved; no show runs here.</summary>
    Public Sub PrepareSavedStatePrompt()
    End Sub

    ''' <summary>Tells the show whether its annotated pages are saved; no show runs here.</summary>
    Public Sub SetPapersSavedState(state As PapersSavedState)
    End Sub
End Class

''' <summary>What the slideshow host reports: the show started, it was already running, or PowerPoint is not here.</summary>
Friend Enum SlideshowState
    Success
    AlreadyInitialized
    Unavailable
End Enum
