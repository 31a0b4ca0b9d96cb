' Loads documents into the drawing board and runs the background, cloud storage and save, export
' and import steps around them. Ink files and JSON page sets become new pages with their strokes
' and backgrounds, and background messages are routed to the background commands. Small nested
' classes carry captured values into callbacks that run later from the dispatcher, timers, tasks
' or dialog events. Many of them hold an Owner reference back to MainViewModel, and callers must
' set their public fields before invoking their methods. Several paths end by calling
' RaiseCommandsCanExecuteChanged so that command availability matches the new page set.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports DWORD = System.UInt32

Imports Evdenex.AutoUpdate
Imports Evdenex.Cloud.Storage
Imports Evdenex.Cloud.Storage.View
Imports Evdenex.DrawingInterface
Imports Evdenex.Ex
Imports Evdenex.Ex.Commands
Imports Evdenex.OfficeAddIn
Imports Evdenex.OfficeAnnotation
Imports Evdenex.Res.FileLocationHelper
Imports Evdenex.ScreenLock
Imports Evdenex.Show
Imports Evdenex.UI.Buttons
Imports Evdenex.UI.Resources
Imports Evdenex.Utilities
Imports Evdenex.Utilities.IO.Ex
Imports Evdenex.Utilities.Ex
Imports Evdenex.Utilities.ImageCropper
Imports Evdenex.Utilities.ScreenRecord.Core

Imports I = Evdenex.Utilities.Interops.Interops
Imports O = Evdenex.OfficeAnnotation.OfficeWindow
Imports Evdenex.Controls
Imports Evdenex.Extend.BBT
Imports Technewlogic.WpfDialogManagement.Contracts
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports System.ComponentModel
Imports System.Windows.Threading

Partial Friend NotInheritable Class MainViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Read by CanSaveChanges; while it is True, saving is refused.
    ''' </summary>
    Private _isSaving As Boolean


    ''' <summary>
    ''' Opens the file with FileMode.Open, so a missing file throws before any page is added, and
    ''' data that is not valid ink also throws from the StrokeCollection constructor. After loading,
    ''' it switches the controller to the draw page action and cursor mode, sets the bounds to the
    ''' primary screen's virtual device bounds, and docks the canvas overlay.
    ''' </summary>
    Friend Sub LoadInkFile(ByVal path As String)
        Dim strokes As StrokeCollection
        ' The stream is closed as soon as the constructor returns, because the StrokeCollection
        ' has already read all stroke data from it by then.
        Using fs As New FileStream(path, FileMode.Open)
            strokes = New StrokeCollection(fs)
        End Using

        If strokes IsNot Nothing Then
            ' A new page is added first, so that InsertStrokes puts the loaded strokes on that
            ' page instead of on the page that was current before.
            Me.PageAddCommand.Execute(Nothing)
            Me.IDrawBoard.InsertStrokes(strokes)
            MainController2.GetInstance().SetPageAction(MainController2.PageAction.Draw)
            MainController2.GetInstance().SetMode(DisplayMode.Cursor)
            MainController2.GetInstance().SetScreenBounds(WpfScreen.Primary.VirtualDeviceBounds)

            MainController2.GetInstance().GetCanvasOverlay().DockToEdge(StringDecoder.GetString(-2143492012))


        End If
    End Sub

    ''' <summary>
    ''' Splits the message at the first occurrence of any character of the separator string, with a
    ''' limit of two parts. For example, "k&lt;sep&gt;a&lt;sep&gt;b" gives kind "k" and value
    ''' "a&lt;sep&gt;b". A message with no separator gives only one element, so p(1) throws
    ''' IndexOutOfRangeException. A kind that matches no case does nothing.
    ''' </summary>
    Friend Sub ApplyBackgroundMessage(ByVal background As String)
        Dim p = background.Split(StringDecoder.GetString(-2143495053).ToCharArray, 2)
        Dim kind = p(0)
        Dim value = p(1)

        Select Case kind
            Case StringDecoder.GetString(-2143495045)
                'Colored Background
                Current.SetCustomBackgroundCommand.Execute(New PaperBackground With {.Type = BgType.Color, .ColorString = value})
            Case StringDecoder.GetString(-2143495161)
                Current.SetBackgroundCommand.Execute(value)
            Case StringDecoder.GetString(-2143495149)
                ' The value arrives URL-escaped. It is unescaped, the image is cached through
                ' UiHelpers.CacheImageFile, and the location it returns becomes the page's image
                ' URI.
                Current.SetCustomBackgroundCommand.Execute(New PaperBackground With {.Type = BgType.ImgUri, .ImageURIString = UiHelpers.CacheImageFile(Uri.UnescapeDataString(value))})
        End Select
    End Sub


    ''' <summary>
    ''' Reads the whole file as one JSON object, and its type token selects one of two page layouts.
    ''' Every page stores its strokes as base64 ink data. An unrecognised type loads nothing. Pages
    ''' are appended to the existing document, because nothing here clears it.
    ''' </summary>
    Private Sub LoadPagesFromJson(ByVal path As String)
        Using sr As New StreamReader(path, Encoding.UTF8)
            Using jr = New JsonTextReader(sr)


                Dim pageData = JObject.Load(jr)
                Dim type = pageData.SelectToken(StringDecoder.GetString(-2143495137)).ToObject(Of String)
                Select Case type
                    Case StringDecoder.GetString(-2143495131)
                        ' Values flattens the children of every token that matches, so each entry
                        ' of the pages array is handled as one page.
                        Dim pages = pageData.SelectTokens(StringDecoder.GetString(-2143495117)).Values

                        For Each page In pages
                            Dim ink As MemoryStream
                            Dim background = page.SelectToken(StringDecoder.GetString(-2143495105)).ToObject(Of String)
                            Dim drawData = page.SelectToken(StringDecoder.GetString(-2143494710)).ToObject(Of String)
                            ink = New MemoryStream(Convert.FromBase64String(drawData))
                            Dim strokes As New StrokeCollection(ink)
                            ink.Dispose()
                            ' The color background is applied through the command after AddPaper,
                            ' so it acts on whichever page is current at that moment.
                            Me.IDrawBoard.DrawingPapers.AddPaper(False)
                            Current.SetCustomBackgroundCommand.Execute(New PaperBackground With {.Type = BgType.Color, .ColorString = background})
                            Me.IDrawBoard.InsertStrokes(strokes)
                        Next
                    Case StringDecoder.GetString(-2143494701)
                        Dim pages = pageData.SelectTokens(StringDecoder.GetString(-2143495117)).Values

                        For Each page In pages
                            Dim ink As MemoryStream
                            ' This layout stores an explicit width and height for each page, and
                            ' they are passed to AddPaper.
                            Dim width = page.SelectToken(StringDecoder.GetString(-2143486178)).ToObject(Of Integer)
                            Dim height = page.SelectToken(StringDecoder.GetString(-2143486170)).ToObject(Of Integer)
                            Dim background = page.SelectToken(StringDecoder.GetString(-2143494695)).ToObject(Of String)
                            Dim drawData = page.SelectToken(StringDecoder.GetString(-2143494710)).ToObject(Of String)
                            ' Base64 decoding and stroke reading sit outside the Try below, so a
                            ' corrupt drawData aborts the whole load. A failure inside the Try
                            ' skips only that page.
                            ink = New MemoryStream(Convert.FromBase64String(drawData))
                            Dim strokes As New StrokeCollection(ink)
                            ink.Dispose()
                            Try
                                Dim pb As PaperBackground = Nothing

                                ' A background that starts with the data-URI prefix is decoded,
                                ' and its bytes are saved to the cache folder under a hash-based
                                ' name with an extension built from the content type. Any other
                                ' text is used as a color string.
                                If background.StartsWith(StringDecoder.GetString(-2143494682)) Then
                                    Dim duri = DataURI.Parse(background)
                                    pb = New PaperBackground With {.PicturePosition = PicturePositionEnum.Contain,
                                                                     .Type = BgType.ImgUri,
                                                                     .ImageURIString = CacheFilesManager.SaveFileWithHashName(duri.Bin, AppState.CacheFiles.CacheFolder, StringDecoder.GetString(-2143492725) & duri.ContentType)}
                                Else
                                    pb = New PaperBackground With {.Type = BgType.Color,
                                                                     .ColorString = background}
                                End If

                                Me.IDrawBoard.DrawingPapers.AddPaper(width, height, pb)
                                Me.IDrawBoard.InsertStrokes(strokes)
                            Catch
                            End Try


                        Next
                End Select

            End Using
        End Using
    End Sub


#Region "Cloud Storage"

    ''' <summary>
    ''' Created on first access and cached in _cloudStorageCommand, so every binding gets the same
    ''' command instance.
    ''' </summary>
    Public ReadOnly Property CloudStorageCommand As System.Windows.Input.ICommand
        Get
            If _cloudStorageCommand Is Nothing Then
                _cloudStorageCommand = New DelegateCommand(
                Sub()
                    ' When the last message equals ResourceKeys.Key21, it starts an external
                    ' process and switches to ScreenShot mode instead of opening storage. In that
                    ' case page-select mode is left unchanged.
                    If AppState.LastMessage = ResourceKeys.Key21 Then
                        Process.Start(StringDecoder.GetString(-2143494155))
                        MainController2.GetInstance().SetMode(DisplayMode.ScreenShot)
                        Return
                    Else
                        Me.InPageSelectMode = False
                        _cloudService.OpenStorage()
                    End If
                End Sub
                )
            End If
            Return _cloudStorageCommand
        End Get
    End Property


    ''' <summary>
    ''' Works like CloudStorageCommand, with its own cached instance. The only difference is that
    ''' the normal branch calls OpenDownload.
    ''' </summary>
    Public ReadOnly Property CloudDownloadCommand As System.Windows.Input.ICommand
        Get
            If _cloudDownloadCommand Is Nothing Then
                _cloudDownloadCommand = New DelegateCommand(
                Sub()
                    If AppState.LastMessage = ResourceKeys.Key21 Then
                        Process.Start(StringDecoder.GetString(-2143494155))
                        MainController2.GetInstance().SetMode(DisplayMode.ScreenShot)
                        Return
                    Else
                        Me.InPageSelectMode = False
                        _cloudService.OpenDownload()
                    End If
                End Sub
                )
            End If
            Return _cloudDownloadCommand
        End Get
    End Property

#End Region

    Private Sub ResetFileName()
        FileName = String.Empty
    End Sub

    Private Function CanSaveChanges() As Boolean
        ' Saving is allowed only when IsSlideshowLoaded is false and no save is in progress.
        Return Not AppState.IsSlideshowLoaded AndAlso Not _isSaving
    End Function


    ''' <summary>
    ''' Holds thirty shared delegate slots of assorted signatures and one shared instance. Because
    ''' the fields are Shared, each slot holds a single value for the whole process, no matter how
    ''' many MainViewModel instances exist.
    ''' </summary>
    <Serializable>
    Friend NotInheritable Class CachedDelegates
        Public Shared ReadOnly CachedInstance As New CachedDelegates()
        Public Shared CachedDelegate01 As Action
        Public Shared CachedDelegate02 As Action
        Public Shared CachedDelegate03 As Action
        Public Shared CachedDelegate04 As Action
        Public Shared CachedDelegate05 As Func(Of Boolean)
        Public Shared CachedDelegate06 As Action
        Public Shared CachedDelegate07 As Func(Of Boolean)
        Public Shared CachedDelegate08 As Action
        Public Shared CachedDelegate09 As Func(Of Boolean)
        Public Shared CachedDelegate10 As Func(Of Boolean)
        Public Shared CachedDelegate11 As Func(Of Boolean)
        Public Shared CachedDelegate12 As Action
        Public Shared CachedDelegate13 As Action
        Public Shared CachedDelegate14 As Action
        Public Shared CachedDelegate15 As Action
        Public Shared CachedDelegate16 As Action
        Public Shared CachedDelegate17 As Action
        Public Shared CachedDelegate18 As Func(Of Boolean)
        Public Shared CachedDelegate19 As Action
        Public Shared CachedDelegate20 As ThreadStart
        Public Shared CachedDelegate21 As Action
        Public Shared CachedDelegate22 As ThreadStart
        Public Shared CachedDelegate23 As Action
        Public Shared CachedDelegate24 As Func(Of Boolean)
        Public Shared CachedDelegate25 As EventHandler
        Public Shared CachedDelegate26 As Action
        Public Shared CachedDelegate27 As System.Drawing.Image.GetThumbnailImageAbort
        Public Shared CachedDelegate28 As Action(Of String)
        Public Shared CachedDelegate29 As Evdenex.Utilities.ImageCropper.Delegates.CustomEventHandler
        Public Shared CachedDelegate30 As Func(Of Boolean)
    End Class

    ''' <summary>
    ''' Captures the page indexes chosen for deletion. The copy constructor copies only
    ''' SelectedIndexes, so Owner must be set separately before RemovePagesAndRefresh runs, and
    ''' SelectedIndexes must not be Nothing.
    ''' </summary>
    Friend NotInheritable Class PageSelectionClosure
        Public SelectedIndexes As List(Of Integer)
        Public Owner As MainViewModel

        Public Sub New(ByVal other As PageSelectionClosure)
            If other IsNot Nothing Then
                SelectedIndexes = other.SelectedIndexes
            End If
        End Sub

        Friend Sub RemovePagesAndRefresh()
            Owner.RemovePapers(SelectedIndexes.ToArray(), True)
            ' The can-execute refresh is queued on a thread-pool task. It runs after this method
            ' returns and is not tied to the UI thread.
            Task.Factory.StartNew(Sub() Owner.RaiseCommandsCanExecuteChanged())
        End Sub
    End Class

    ''' <summary>
    ''' Saves the lottery control's state whenever a routed settings event fires. The text list is
    ''' stored under CacheMaxCapacityKey, and the font size is converted with CStr and stored under
    ''' AutoSaveWorkingBasePathKey. TextControl must be set before the event is wired.
    ''' </summary>
    Friend NotInheritable Class LotteryContext
        Public TextControl As Evdenex.Utilities.LotteryControl

        Friend Sub OnSettingsChanged(ByVal sender As Object, ByVal e As RoutedEventArgs)
            SaveTextSettings()
        End Sub

        Friend Sub SaveTextSettings()
            SettingsStore2.GetInstance().SetSetting(AppSettings.CacheMaxCapacityKey, TextControl.TextList)
            SettingsStore2.GetInstance().SetSetting(AppSettings.AutoSaveWorkingBasePathKey, CStr(TextControl.FontEmSize))
        End Sub
    End Class

    Friend NotInheritable Class DialogCloseClosure
        Public DialogHost As AboutPanel
        Public Dialog As ICustomContentDialog

        Friend Sub OnVisibilityChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
            CloseIfHidden()
        End Sub

        Friend Sub CloseIfHidden()
            ' Only Visibility.Hidden closes the dialog. A change to Collapsed or Visible leaves it
            ' open.
            If DialogHost.Visibility = Visibility.Hidden Then
                Dialog.Close()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Moves an import between threads. WaitForSignal blocks the calling thread, and
    ''' BeginProgressUpdate posts ImportFiles to the UI dispatcher, which sets ProgressSignal when
    ''' it finishes. WaitForSignal must therefore run on a different thread from the dispatcher that
    ''' runs ImportFiles. The copy constructor copies only the signal and the dialog.
    ''' </summary>
    Friend NotInheritable Class ProgressWorker
        Public ProgressSignal As AutoResetEvent
        Public ProgressDialog As IProgressDialog
        Public OpenState As ImportDialogState
        Public Callback As Callback

        Public Sub New(ByVal other As ProgressWorker)
            If other IsNot Nothing Then
                ProgressSignal = other.ProgressSignal
                ProgressDialog = other.ProgressDialog
            End If
        End Sub

        Friend Sub WaitForSignal()
            ProgressSignal.WaitOne()
        End Sub

        ''' <summary>
        ''' The delegate is created once and reused in Callback. BeginInvoke queues it
        ''' asynchronously with no arguments, so ImportFiles runs on the UI thread some time after
        ''' this call returns.
        ''' </summary>
        Friend Sub BeginProgressUpdate()
            Dim handler As Callback = Callback
            If handler Is Nothing Then
                handler = New Callback(AddressOf ImportFiles)
                Callback = handler
            End If
            Application.Current.Dispatcher.BeginInvoke(handler, New Object() {})
        End Sub

        Friend Sub ImportFiles()
            Dim bounds As Rect = Nothing

            ' Filter index 2 (OpenFileDialog filter indexes start at 1) selects the image import.
            ' Each chosen file becomes its own page, sized to AppState.WindowRect, showing a
            ' scaled cached copy of the image.
            If OpenState.OpenDialog.FilterIndex = 2 Then
                ' The total is one more than the file count and the index starts at 1, so progress
                ' is never 0. For three files it moves through 50, 75 and 100.
                Dim total As Integer = OpenState.OpenDialog.FileNames.Count() + 1
                Dim index As Integer = 1
                For Each imageFile As String In OpenState.OpenDialog.FileNames
                    OpenState.Owner._drawingBoard.DrawingPapers.AddPaper(AppState.WindowRect.Width, AppState.WindowRect.Height, New PaperBackground(), New Thickness(), False)
                    OpenState.Owner._drawingBoard.DrawingPapers.CurrentPaper.InsertImage(New Uri(UiHelpers.CacheScaledImage(imageFile)), Nothing, Nothing, False, 0, False)
                    index += 1
                    ProgressDialog.Progress = CInt(Math.Ceiling(index / total * 100))
                    Thread.Sleep(50)
                Next
                ProgressSignal.Set()
                OpenState.Owner.RaiseCommandsCanExecuteChanged()
                Return
            End If

            ' Otherwise a single slide file is rendered to pictures in a fresh temporary folder
            ' named by a GUID. If rendering fails, the thrown exception jumps to the empty Catch,
            ' and Finally still deletes the folder.
            If OpenState.OpenDialog.FileName.Length > 0 Then
                Dim sourceFile As String = OpenState.OpenDialog.FileName
                If Not PPTxParser.IsAvailable Then
                    MessageBox.Show(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493901)), AppState.CurrentPath, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                Else
                    Dim tempFolder As String = Path.GetTempPath() & Guid.NewGuid().ToString()
                    Directory.CreateDirectory(tempFolder)
                    Try
                        If Not PPTxParser.ReadAsPicture(sourceFile, tempFolder, True, AppState.WindowRect.Size) Then
                            MessageBox.Show(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493901)), AppState.CurrentPath, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                            Throw New Exception()
                        End If
                        Dim pictures As String() = Directory.GetFiles(tempFolder)
                        ' Pictures are placed in file-name order. Each name is split on
                        ' underscores: part 1 is the page number, and part 2 is a tag that says
                        ' whether the rectangle text sits in part 3 or part 4.
                        Array.Sort(pictures)
                        Dim total As Integer = pictures.Length + 1
                        Dim index As Integer = 1
                        Dim lastPage As Integer = -1
                        For Each picture As String In pictures
                            Try
                                Dim parts As String() = Path.GetFileNameWithoutExtension(picture).Split(New Char() {"_"c})
                                Dim pageNumber As Integer = Integer.Parse(parts(1))
                                Dim pictureSize As Size = Nothing
                                Dim skip As Boolean = False
                                ' Rect.Parse expects the rectangle as text in its
                                ' "x,y,width,height" form. A file with any other tag is skipped
                                ' but still counts toward progress.
                                If parts(2) = StringDecoder.GetString(-2143493982) Then
                                    bounds = Rect.Parse(parts(3))
                                    pictureSize = bounds.Size
                                ElseIf parts(2) = StringDecoder.GetString(-2143493965) Then
                                    bounds = Rect.Parse(parts(4))
                                    pictureSize = bounds.Size
                                Else
                                    skip = True
                                End If
                                If Not skip Then
                                    ' A new page is added only when the page number changes, so
                                    ' consecutive pictures from the same slide stack on one page.
                                    If pageNumber <> lastPage Then
                                        OpenState.Owner.IDrawBoard.DrawingPapers.AddPaper(OpenState.Owner.IsDualScreenMode)
                                        lastPage = pageNumber
                                    End If
                                    OpenState.Owner.Insert(picture, bounds.Location, pictureSize, ResourceType.Image)
                                End If
                            Catch
                            End Try
                            index += 1
                            ProgressDialog.Progress = CInt(Math.Ceiling(index / total * 100))
                            Thread.Sleep(10)
                        Next
                    Catch
                    Finally
                        Try
                            Directory.Delete(tempFolder, True)
                        Catch
                        End Try
                    End Try
                End If
                ' The signal is set after the file is processed, even when the parser is
                ' unavailable, so WaitForSignal returns whenever a file name was given.
                ProgressSignal.Set()
                OpenState.Owner.RaiseCommandsCanExecuteChanged()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Exports the pages listed in Context. One Format value saves a package, and every other value
    ''' exports images with Format used as the file extension. The copy constructor leaves Context
    ''' unset.
    ''' </summary>
    Friend NotInheritable Class ExportPagesWorker
        Public Format As String
        Public OutputFolder As String
        Public FileNamePrefix As String
        Public Context As ExportContext

        Public Sub New()
        End Sub

        Public Sub New(ByVal other As ExportPagesWorker)
            If other IsNot Nothing Then
                Format = other.Format
                OutputFolder = other.OutputFolder
                FileNamePrefix = other.FileNamePrefix
            End If
        End Sub

        Friend Sub RunExport()
            Try
                ' In the package case the untyped page numbers are converted to integers, the
                ' pages are saved as one package at PackagePath, and any notification text from
                ' Apps is shown afterwards.
                If Format = StringDecoder.GetString(-2143488826) Then
                    Dim pages As New List(Of Integer)(Context.PageNumbers.Length)
                    For i As Integer = 0 To Context.PageNumbers.Length - 1
                        pages.Add(CInt(Context.PageNumbers(i)))
                    Next
                    Context.Owner._drawingBoard.FileSavePackage(Context.PackagePath, pages, True)
                    MainController2.GetInstance().NotifyWithKind(UiHelpers.GetResourceString(StringDecoder.GetString(-2143494092)), String.Empty, WPFGrowlNotification.NotificationKind.Information)
                    NotificationWindow.ShowNotificationsFromText(Context.Owner._drawingBoard.Apps(Nothing), False)
                Else
                    ' A single page goes straight to PackagePath. Several pages go to
                    ' OutputFolder, named by the prefix plus the 1-based page number padded to the
                    ' digit count of the selection size.
                    If Context.PageNumbers.Length = 1 Then
                        Context.Owner._drawingBoard.ExportPage(CInt(Context.PageNumbers(0)), Format, Context.PackagePath)
                    Else
                        ' For example, 12 selected pages give 2 digits, so page index 4 is written
                        ' as prefix & "05" & Format. The padding follows the count, not the
                        ' largest page number.
                        Dim digits As Integer = Context.PageNumbers.Length.ToString().Length
                        For Each pageNumber As Object In Context.PageNumbers
                            Dim pageIndex As Integer = CInt(pageNumber)
                            Context.Owner._drawingBoard.ExportPage(pageIndex, Format, Path.Combine(OutputFolder, FileNamePrefix & CStr(pageIndex + 1).PadLeft(digits, "0"c) & Format))
                        Next
                    End If
                    MainController2.GetInstance().NotifyWithKind(UiHelpers.GetResourceString(StringDecoder.GetString(-2143494092)), String.Empty, WPFGrowlNotification.NotificationKind.Information)
                End If
            Catch ex As Exception
                MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class ReopenFileWorker
        Public JsonPath As String
        Public Owner As MainViewModel

        Friend Sub ReopenFile()
            ' The current document is closed and a new one started before loading. FileName is
            ' cleared, so the loaded pages have no file path. Load errors are shown as a message,
            ' and any pages loaded before the failure stay.
            Owner.ExitDocument()
            Owner._drawingBoard.FileNew()
            Owner.FileName = String.Empty
            Try
                Owner.LoadPagesFromJson(JsonPath)
            Catch ex As Exception
                MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class OpenFileState
        Public FilePath As String
        Public OnComplete As Action
        Public Owner As MainViewModel

        Friend Sub OpenPackage()
            ' The current working folder is remembered so that it can be restored if opening
            ' fails, or deleted if opening succeeds.
            Dim previousPath As String = Owner._drawingBoard.LanuchPath
            Try
                Owner._drawingBoard.CurrentTool = ToolType.Select
                ' The package is opened into a new unique folder under the auto-save base path,
                ' with AppState.IsCapturing set to True while the open runs.
                Owner._drawingBoard.LanuchPath = Path.Combine(AppSettings.Current.AutoSave_WorkingBasePath, Guid.NewGuid().ToString())
                AppState.IsCapturing = True
                If Owner._drawingBoard.FileOpenPackage(FilePath, True) Then
                    Owner.FileName = FilePath
                    Try
                        ' In Visual Basic a Nothing string compares equal to String.Empty, so a
                        ' missing previous path is skipped as well. Delete errors are ignored so
                        ' that they cannot undo a successful open.
                        If previousPath <> String.Empty AndAlso Directory.Exists(previousPath) Then
                            Directory.Delete(previousPath, True)
                        End If
                    Catch
                    End Try
                    ' OnComplete runs only after a successful open, and before the board UI is
                    ' shown again.
                    If OnComplete IsNot Nothing Then
                        OnComplete.Invoke()
                    End If
                    Owner._drawingBoard.HideUI(False)
                Else
                    Owner._drawingBoard.LanuchPath = previousPath
                End If
            Catch ex As Exception
                Owner._drawingBoard.LanuchPath = previousPath
                MainController2.GetInstance().ShowMessage(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493751)), String.Empty)
            Finally
                ' Finally always clears IsCapturing, moves to the first page, and rebinds the
                ' current paper, whether the open succeeded or failed.
                Dim timerHandler As New RefreshTimerHandler()
                timerHandler.OpenState = Me
                AppState.IsCapturing = False
                Owner._drawingBoard.DrawingPapers.GoFirst()
                Owner.BindCurrentPaper()
                ' A one-shot timer refreshes command state and focus 500 ms later. It is handled
                ' by RefreshTimerHandler, which stores its own delegate so that it can unsubscribe
                ' exactly that handler.
                Dim timer As New DispatcherTimer()
                timerHandler.TickHandler = New EventHandler(AddressOf timerHandler.OnRefreshTick)
                timer.Interval = TimeSpan.FromMilliseconds(500)
                AddHandler timer.Tick, timerHandler.TickHandler
                timer.Start()
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Holds the file dialog whose choices ProgressWorker.ImportFiles reads. The copy constructor
    ''' copies only the dialog, not Owner.
    ''' </summary>
    Friend NotInheritable Class ImportDialogState
        Public OpenDialog As Microsoft.Win32.OpenFileDialog
        Public Owner As MainViewModel

        Public Sub New(ByVal other As ImportDialogState)
            If other IsNot Nothing Then
                OpenDialog = other.OpenDialog
            End If
        End Sub
    End Class

    ''' <summary>
    ''' PageNumbers is untyped, and its elements are converted with CInt, so they must be numeric.
    ''' They are page indexes starting at 0, which is why image file names add 1. The copy
    ''' constructor leaves Owner unset.
    ''' </summary>
    Friend NotInheritable Class ExportContext
        Public PageNumbers As Array
        Public PackagePath As String
        Public Owner As MainViewModel

        Public Sub New()
        End Sub

        Public Sub New(ByVal other As ExportContext)
            If other IsNot Nothing Then
                PageNumbers = other.PageNumbers
                PackagePath = other.PackagePath
            End If
        End Sub
    End Class

    Friend NotInheritable Class RecorderContext
        Public Recorder As ScreenRecorderWindow
        Public Owner As MainViewModel

        Public Sub New(ByVal other As RecorderContext)
            If other IsNot Nothing Then
                Recorder = other.Recorder
            End If
        End Sub

        Friend Sub OnRecorderClosing(ByVal sender As Object, ByVal e As CancelEventArgs)
            DetachRecorder()
        End Sub

        ''' <summary>
        ''' Unsubscribes the owner's state handler, clears _isRecorderActive and drops the
        ''' reference. Recorder must still be set when this runs.
        ''' </summary>
        Friend Sub DetachRecorder()
            RemoveHandler Recorder.RecordStateChanged, AddressOf Owner.OnRecorderWindowStateChanged
            Owner._isRecorderActive = False
            Recorder = Nothing
        End Sub
    End Class

    Friend NotInheritable Class RefreshTimerHandler
        Public TickHandler As EventHandler
        Public OpenState As OpenFileState

        ''' <summary>
        ''' The first tick stops the timer and removes the handler, so the refresh runs once. Errors
        ''' from refreshing or from focusing the main window are ignored.
        ''' </summary>
        Friend Sub OnRefreshTick(ByVal sender As Object, ByVal e As EventArgs)
            Dim timer As DispatcherTimer = DirectCast(sender, DispatcherTimer)
            timer.Stop()
            RemoveHandler timer.Tick, TickHandler
            Try
                OpenState.Owner.RaiseCommandsCanExecuteChanged()
                Application.Current.MainWindow.Focus()
            Catch
            End Try
        End Sub
    End Class

    Friend NotInheritable Class SaveAsWorker
        Public SavePath As String
        Public Owner As MainViewModel

        Friend Sub TrySave()
            ' The notification appears only when SaveByExtension returns True. A False result
            ' shows nothing here.
            If Owner.SaveByExtension(SavePath) Then
                MainController2.GetInstance().NotifyWithKind(UiHelpers.GetResourceString(StringDecoder.GetString(-2143494132)), String.Empty, WPFGrowlNotification.NotificationKind.Information)
            End If
        End Sub
    End Class

    Friend NotInheritable Class BackgroundSelectionWorker
        Public BackgroundButton As SplitButton
        Public BackgroundSource As PaperBackgroundPicker
        Public Owner As MainViewModel

        ''' <summary>
        ''' The background item is added only when a button exists and the background is not an
        ''' image file. The type check runs before ImgFile is changed to ImgUri below, so image-file
        ''' backgrounds never get a button.
        ''' </summary>
        Friend Sub ApplyBackgroundSelection()
            Try
                If BackgroundButton IsNot Nothing AndAlso BackgroundSource.Background().Type <> BgType.ImgFile Then
                    Dim button As CustomRadioButton = Owner.AddBackgroundItem(DirectCast(BackgroundButton.PopupContent, IList), BackgroundSource.Background())
                    If button IsNot Nothing Then
                        button.IsChecked = True
                    End If
                    If MainController2.GetInstance().GetCanvasOverlay() IsNot Nothing Then
                        ' The same button is also passed to the canvas overlay, if one exists, so
                        ' both places list the new background.
                        MainController2.GetInstance().GetCanvasOverlay().AddBackgroundItem(button)
                    End If
                End If
                If BackgroundSource.Background().Type = BgType.ImgFile Then
                    BackgroundSource.Background().Type = BgType.ImgUri
                End If
                ' The background is applied in every case that does not throw, including when no
                ' button was added. Any exception is shown as a message.
                Owner.SetCustomBackgroundCommand.Execute(BackgroundSource.Background())
            Catch ex As Exception
                MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class ConfirmDialogWorker
        Public Dialog As ICustomContentDialog
        Public ConfirmState As ConfirmationState

        Friend Sub CloseDialog()
            Dialog.Close()
        End Sub

        Friend Sub ConfirmAndClose()
            ' When validation fails, the dialog stays open and the callback does not run. On
            ' success the dialog closes first, and then the callback is invoked.
            If ConfirmState.Browser.Validate() Then
                Dialog.Close()
                ConfirmState.Action.Callback.Invoke()
            End If
        End Sub
    End Class

    Friend NotInheritable Class SaveState
        Public FilePathToSave As String
        Public OnSaved As Action
        Public Owner As MainViewModel

        Friend Sub SaveAndNotify()
            Try
                ' The board UI is hidden before saving. When RemoveEmptyPagesOnSave is set, empty
                ' pages are removed first, so they are left out of the selected pages that get
                ' saved.
                Owner._drawingBoard.HideUI(True)
                If AppState.RemoveEmptyPagesOnSave Then
                    Owner.RemoveEmptyPages()
                End If
                Owner._drawingBoard.FileSavePackage(FilePathToSave, Owner.GetSelectedPages(), False)
                ' FileName is updated only after FileSavePackage returns. A failed save leaves the
                ' previous name in place.
                Owner.FileName = FilePathToSave
                MainController2.GetInstance().NotifyWithKind(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493953)), String.Empty, WPFGrowlNotification.NotificationKind.Information)
                NotificationWindow.ShowNotificationsFromText(Owner._drawingBoard.Apps(Nothing), False)
            Catch ex As Exception
                MainController2.GetInstance().ShowMessage(ex.Message, UiHelpers.GetResourceString(StringDecoder.GetString(-2143494047)))
                Exit Sub
            End Try
            ' OnSaved runs only after the save succeeded.
            If OnSaved IsNot Nothing Then
                OnSaved.Invoke()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Closes its dialog on every visibility change, in either direction. DialogCloseClosure, by
    ''' contrast, closes only on Hidden.
    ''' </summary>
    Friend NotInheritable Class ContentDialogState
        Public Dialog As ICustomContentDialog

        Friend Sub OnDialogVisibilityChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
            CloseDialogOnChange()
        End Sub

        Friend Sub CloseDialogOnChange()
            Dialog.Close()
        End Sub
    End Class

    Friend NotInheritable Class AnnotationExportState
        Public InsertRects As List(Of Rect)
        Public ImagePaths As List(Of String)
        Public Owner As MainViewModel

        Public Sub New(ByVal other As AnnotationExportState)
            If other IsNot Nothing Then
                InsertRects = other.InsertRects
                ImagePaths = other.ImagePaths
            End If
        End Sub

        ''' <summary>
        ''' Each call records one picture. Its position and size are scaled by the DPI factors and
        ''' shifted by the window origin; for example, a position of (100, 50) at a scale of 1.5
        ''' with the window at (200, 0) gives (350, 75). The batch is inserted only when current
        ''' equals total, so current must count from 1 up to total. Both lists must be created
        ''' before the first call.
        ''' </summary>
        Friend Sub InsertPicturesAtRects(ByVal current As Integer, ByVal total As Integer, ByVal slide As Integer, ByVal position As Point, ByVal width As Double, ByVal height As Double, ByVal imagePath As String)
            Try
                Dim target As New Rect(New Point(position.X * ScreenDPI.ScaleX, position.Y * ScreenDPI.ScaleY), New Size(width * ScreenDPI.ScaleX, height * ScreenDPI.ScaleY))
                target.Offset(AppState.WindowRect.Left, AppState.WindowRect.Top)
                InsertRects.Add(target)
                ImagePaths.Add(imagePath)
                If current = total Then
                    Owner.SetDrawingTool(ToolType.Select, False)
                    ' The board is cleared and the main window is hidden while every recorded
                    ' rectangle is passed to O.InsertPicture. Only calls that return True count
                    ' toward the success notification.
                    Owner.IDrawBoard.Clear()
                    MainController2.GetInstance().GetMainWindow().Hide()
                    Dim inserted As Integer = 0
                    For i As Integer = 0 To ImagePaths.Count - 1
                        Dim area As Rect = InsertRects(i)
                        If O.InsertPicture(area.Location, ImagePaths(i), CSng(area.Width), CSng(area.Height)) Then
                            inserted += 1
                        End If
                    Next
                    MainController2.GetInstance().GetMainWindow().Show()
                    If inserted > 0 Then
                        MainController2.GetInstance().NotifyWithKind(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493668)), String.Empty, WPFGrowlNotification.NotificationKind.Information)
                    End If
                End If
            Catch ex As Exception
                ' A failed insertion shows the main window again and reports the error.
                MainController2.GetInstance().GetMainWindow().Show()
                MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class CloudReadState
        Public FilePath As String
        Public Owner As MainViewModel

        Friend Sub OpenFileAndReset()
            ' FileOpen receives a callback that clears FileName, so the opened cloud file is not
            ' kept as the save path.
            Owner.FileOpen(FilePath, Sub() Owner.FileName = String.Empty)
        End Sub
    End Class

    Partial Friend NotInheritable Class PageDeleteContext
        Public Id As Integer
        Public Owner As MainViewModel
    End Class


End Class
