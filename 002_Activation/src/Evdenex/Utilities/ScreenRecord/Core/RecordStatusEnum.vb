Namespace Global.Evdenex.Utilities.ScreenRecord.Core
''' <summary>
''' What a recording just did. Stopped_InQueue: the capture has stopped, and frames still wait for the encoder, which
''' finishes the video after the stop.
''' </summary>
Public Enum RecordStatusEnum
    Started
    Stopped
    Stopped_InQueue
End Enum

Public Delegate Sub RecordStateChangedEventHandler(sender As Object, e As RecordStatusEnum)
End Namespace
