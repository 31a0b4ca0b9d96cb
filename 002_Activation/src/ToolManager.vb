Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Watches the touch frames of the whole application and tells its handlers when a contact turns the touch into an
''' eraser and when that ends: a contact larger than AppState.HandSize.FistSize in both directions, the rule the board
''' window uses for a fist or palm. Each handler gets whether it is erasing now and the size of the largest such
''' contact (Size.Empty when it ends).
''' </summary>
Friend NotInheritable Class ToolManager
    Public Delegate Sub ToolEventHandler(isErasing As Boolean, size As Size)

    Private Event ToolChanged As ToolEventHandler
    Private isErasing As Boolean = False

    Public Sub New()
        AddHandler Touch.FrameReported, AddressOf OnFrameReported
    End Sub

    Public Sub AddToolHandler(handler As ToolEventHandler)
        AddHandler ToolChanged, handler
    End Sub

    Private Sub OnFrameReported(sender As Object, e As TouchFrameEventArgs)
        Dim eraserSize As Size = Size.Empty
        Dim fist As Size = AppState.HandSize.FistSize
        For Each point As TouchPoint In e.GetTouchPoints(Nothing)
            If point.Action <> TouchAction.Up AndAlso point.Size.Width > fist.Width AndAlso point.Size.Height > fist.Height AndAlso
                (eraserSize.IsEmpty OrElse point.Size.Width * point.Size.Height > eraserSize.Width * eraserSize.Height) Then
                eraserSize = point.Size
            End If
        Next
        Dim erasing As Boolean = Not eraserSize.IsEmpty
        If erasing <> isErasing Then
            isErasing = erasing
            RaiseEvent ToolChanged(isErasing, eraserSize)
        End If
    End Sub
End Class
