Imports System.Collections.Concurrent
Imports System.Drawing
Imports System.IO
Imports System.Threading
Namespace Global.Evdenex.Utilities.ScreenRecord.Core
''' <summary>
''' The process's one screen recorder. Start captures an area of the screen FramesPerSecond times a second on a
''' background thread; the frames queue up for the encoder, which writes them on a thread of its own, so a slow
''' encoder never holds up the capture. Each recording is a video named by its start time in VideoFolder.
''' </summary>
Public NotInheritable Class MainController
    Implements IDisposable

    Private Const FramesPerSecond As Integer = 5
    Private Shared _current As MainController
    Private _stop As ManualResetEvent
    Private _capture As Thread
    Private _writer As Thread
    Private _frames As BlockingCollection(Of Bitmap)

    Public Shared ReadOnly Property Current As MainController
        Get
            If _current Is Nothing Then _current = New MainController()
            Return _current
        End Get
    End Property

    Public ReadOnly Property VideoFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyVideos), "ScreenRecord")

    Public ReadOnly Property IsRecording As Boolean
        Get
            Return _capture IsNot Nothing
        End Get
    End Property

    ''' <summary>The recorded videos, newest first.</summary>
    Public Function GetVideos() As FileInfo()
        If Not Directory.Exists(VideoFolder) Then Return New FileInfo() {}
        Return New DirectoryInfo(VideoFolder).GetFiles("*" & VideoEncoder.Extension).OrderByDescending(Function(f) f.CreationTime).ToArray()
    End Function

    ''' <summary>Starts recording the area, in device pixels, into a new video. Does nothing while recording.</summary>
    Public Sub Start(area As Rectangle)
        If IsRecording Then Return
        Directory.CreateDirectory(VideoFolder)
        Dim video As String = Path.Combine(VideoFolder, DateTime.Now.ToString("yyyyMMdd_HHmmss") & VideoEncoder.Extension)
        Dim encoder As New VideoEncoder(video, area.Width, area.Height, FramesPerSecond)
        Dim frames As New BlockingCollection(Of Bitmap)()
        Dim [stop] As New ManualResetEvent(False)
        _frames = frames
        _stop = [stop]
        _writer = New Thread(Sub()
                                 Using encoder
                                     For Each frame In frames.GetConsumingEnumerable()
                                         Using frame
                                             encoder.AddFrame(frame)
                                         End Using
                                     Next
                                 End Using
                             End Sub) With {.IsBackground = True}
        _capture = New Thread(Sub()
                                  Do
                                      Dim frame As New Bitmap(area.Width, area.Height)
                                      Try
                                          Using g = Graphics.FromImage(frame)
                                              g.CopyFromScreen(area.Location, Point.Empty, area.Size)
                                          End Using
                                          frames.Add(frame)
                                      Catch ex As ComponentModel.Win32Exception
                                          ' The screen cannot be read while the desktop is locked: that frame is skipped.
                                          frame.Dispose()
                                      End Try
                                  Loop Until [stop].WaitOne(1000 \ FramesPerSecond)
                              End Sub) With {.IsBackground = True}
        _writer.Start()
        _capture.Start()
    End Sub

    ''' <summary>Stops the capture. Stopped_InQueue when the encoder still has frames to write.</summary>
    Public Function [Stop]() As RecordStatusEnum
        If Not IsRecording Then Return RecordStatusEnum.Stopped
        _stop.Set()
        _capture.Join()
        _capture = Nothing
        _frames.CompleteAdding()
        Return If(_frames.Count > 0, RecordStatusEnum.Stopped_InQueue, RecordStatusEnum.Stopped)
    End Function

    ''' <summary>Stops any recording and waits until its video is written.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        If _writer IsNot Nothing Then _writer.Join()
        _writer = Nothing
        _current = Nothing
    End Sub
End Class
End Namespace
