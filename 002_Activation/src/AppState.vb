Imports System.IO
Imports System.Windows
Imports Evdenex.DrawingInterface
Imports Evdenex.Ex

''' <summary>
''' Process-wide settings and flags kept as shared fields, read and written directly from anywhere
''' in the assembly without an instance. Initial values come from the field initializers when the
''' type is first used. Nothing here synchronizes access, so callers on different threads share the
''' same unguarded values.
''' </summary>
Friend NotInheritable Class AppState
    Public Shared ReadOnly DefaultPath As String = StringDecoder.GetString(-2143488826)
    Public Shared CurrentPath As String
    Public Shared Mode As Integer
    Public Shared ShareName As String
    Public Shared LastMessage As String
    Public Shared IsBusy As Boolean = False
    Public Shared CacheFiles As CacheFilesManager
    Public Shared IsSlideshowLoaded As Boolean = False
    Public Shared IsClosing As Boolean = False
    Public Shared ScreenCaptureFile As String
    Public Shared IsDirty As Boolean = False
    Public Shared WindowRect As Rect
    Public Shared IsReady As Boolean = False
    Public Shared PalmEraseState As EraseState = EraseState.None
    ''' <summary>
    ''' Resolved against the application's base directory rather than the current working directory,
    ''' so the folder follows the install location.
    ''' </summary>
    Public Shared MaterialLibraryFolderPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143488814))
    Public Shared InputMode As PalmRejectionMode = PalmRejectionMode.Disable
    Public Shared HandSize As HandSizeInfo = New HandSizeInfo() With {
        .IconSize = New Size(40, 40),
        .FistSize = New Size(40, 40),
        .PalmSize = New Size(113, 113),
        .MaxSize = New Size(2000, 2000)
    }
    Public Shared PenSize As Size = New Size(5, 9)
    Public Shared IsFinePenTouch As Boolean = False
    Public Shared RemoveEmptyPagesOnSave As Boolean = False
    Public Shared IsCapturing As Boolean = False
    ''' <summary>
    ''' Nullable so Nothing can mean not yet determined, separate from a known True or False.
    ''' </summary>
    Public Shared IsInkAnalysisSupported As Boolean? = Nothing
    Public Shared IsEnabled As Boolean = False
    Public Shared HelperProcessIds As New List(Of Integer)()
    Public Shared Counter As Integer = 0
    Public Shared Flow As FlowDirection = FlowDirection.LeftToRight
End Class
