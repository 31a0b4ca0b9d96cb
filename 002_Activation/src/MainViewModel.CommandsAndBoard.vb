' Supplies the view model's command properties for slideshows, homework publishing, help, updates
' and page handling, and connects the drawing board's events to handlers. Each command is created
' on the first read of its getter and cached in a backing field. Reading the Commands dictionary
' pulls each property once, so its keys map to those same cached instances.
' AppState.IsSlideshowLoaded and _drawingHost decide whether page navigation moves through
' slideshow steps or through papers. Board and paper property changes lead to
' RaiseCommandsCanExecuteChanged, which re-queries the add, previous and next page commands.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Ink
Imports System.Threading
Imports Evdenex.Ex
Imports Evdenex.Ex.Commands
Imports Evdenex.DrawingInterface
Imports System.Windows.Threading
Imports System.ComponentModel

Partial Friend NotInheritable Class MainViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Built once on first read. It can execute only while no slideshow is loaded and the slideshow
    ''' helper reports itself available.
    ''' </summary>
    Public ReadOnly Property UtilitySlideshowCommand As ICommand
        Get
            If _slideshowCommand Is Nothing Then
                _slideshowCommand = New DelegateCommand(
                    Sub()
                        Dim dlg = New Microsoft.Win32.OpenFileDialog
                        dlg.CheckFileExists = True
                        ' The file filter comes from StringDecoder. The same id is used by the
                        ' dual-screen slideshow command.
                        dlg.Filter = StringDecoder.GetString(-2143492326)

                        Dim rslt = dlg.ShowDialog
                        ' ShowDialog returns a nullable Boolean, and a cancelled or closed dialog
                        ' makes the condition False. The length check also skips an empty file
                        ' name.
                        If rslt AndAlso dlg.FileName.Length > 0 Then
                            PlaySlideshowFile(dlg.FileName)
                        End If
                    End Sub,
                    Function() AppState.IsSlideshowLoaded = False AndAlso Evdenex.OfficeAddIn.SlideshowHelperExtentions.IsAvailable)
            End If
            Return _slideshowCommand
        End Get
    End Property

    ''' <summary>
    ''' Open the specified ppt/pps/pptx/ppsx file and start it's slideshow in
    ''' background. The slideshow will be drawn as the background layer of DrawingBoard.
    ''' </summary>
    ''' <param name="filename">The file to open and be played.</param>
    Friend Sub PlaySlideshowFile(filename As String)
        ' The call is ignored while a slideshow is loaded or the file is missing, so a second call
        ' never replaces a live _drawingHost.
        If AppState.IsSlideshowLoaded = False AndAlso IO.File.Exists(filename) Then
            ' Saves the current dual-screen mode so the AlreadyInitialized branch of the callback
            ' can restore it.
            _dualScreenModeBeforeSlideshow = IsDualScreenMode
            MainController2.GetInstance().SetScreenBounds(Evdenex.Ex.WpfScreen.Primary.VirtualDeviceBounds)
            MainController2.GetInstance().GetCanvasOverlay().DockToEdge(StringDecoder.GetString(-2143492012))

            ' Initialize registers the result callback before Activate starts the file, so the
            ' callback is in place before the host is asked to open it.
            _drawingHost = New AppContext(IntPtr.Zero)
            _drawingHost.Initialize(
                Sub(reason)
                    ' The Success branch marks the slideshow as loaded, hides the overview canvas,
                    ' hides the drawing tools and switches to the pointer tool.
                    If reason = SlideshowState.Success Then
                        AppState.IsSlideshowLoaded = True

                        ' The background thread only marshals work to the UI dispatcher.
                        ' Dispatcher.Invoke blocks that thread, not this callback, until the
                        ' overview canvas is collapsed. IsBackground keeps the thread from holding
                        ' the process open.
                        Dim bw As Thread =
                            New Thread(
                                Sub()
                                    System.Windows.Application.Current.Dispatcher.Invoke(
                                        Sub()
                                            MainController2.GetInstance().GetMainWindow().GetOverviewCanvas().Visibility = Visibility.Collapsed
                                        End Sub)
                                End Sub) With {.IsBackground = True}
                        bw.Start()
                        MainController2.GetInstance().GetCanvasOverlay().SetDrawingToolsHidden(True)
                        Current.SetDrawingTool(ToolType.Pointer, False)
                    ElseIf reason = SlideshowState.AlreadyInitialized Then
                        AppState.IsSlideshowLoaded = False
                        MainController2.GetInstance().GetCanvasOverlay().SetDrawingToolsHidden(False)
                        _drawingHost = Nothing
                        ' Restores the board's own current tool in place of the pointer that the
                        ' Success branch selected.
                        Current.SetDrawingTool(_drawingBoard.CurrentTool, False)

                        DelegateCommandService.EnableAllCommands()

                        Dim showThread As Thread =
                            New Thread(
                                Sub()
                                    System.Windows.Application.Current.Dispatcher.Invoke(
                                        Sub()
                                            MainController2.GetInstance().GetMainWindow().GetOverviewCanvas().Visibility = Visibility.Visible
                                        End Sub)
                                End Sub) With {.IsBackground = True}
                        showThread.Start()
                        IsDualScreenMode = _dualScreenModeBeforeSlideshow
                    End If

                    ' Runs for every reason value, including any value that matches neither
                    ' branch, so the background mode is always re-applied.
                    MainController2.GetInstance().ApplyBackgroundMode()
                End Sub)

            ' Must follow Initialize, because the callback above is how this method learns whether
            ' the slideshow started.
            _drawingHost.Activate(filename)
        End If
    End Sub

    ''' <summary>
    ''' Starts PPTDualScreen.exe from the application base directory and passes the chosen file as
    ''' -p followed by the quoted path. For a selected file X, the argument is -p"X". The app then
    ''' switches to Desktop mode.
    ''' </summary>
    Public ReadOnly Property UtilityDualScreenSlideshowCommand As ICommand
        Get
            If _dualScreenSlideshowCommand Is Nothing Then
                ' Can execute only with at least two screens and no slideshow loaded. With one
                ' screen it returns False without checking the slideshow flag.
                _dualScreenSlideshowCommand = New DelegateCommand(
                    Sub()
                        ' The dialog and the process launch run as the action handed to
                        ' RunWithDualScreenCheck.
                        RunWithDualScreenCheck(
                            Sub()
                                Dim dlg = New Microsoft.Win32.OpenFileDialog
                                dlg.CheckFileExists = True
                                dlg.Filter = StringDecoder.GetString(-2143492326)

                                Dim rslt = dlg.ShowDialog
                                ' Unlike the single-screen slideshow command, this path only
                                ' checks the dialog result and not the file name length.
                                If rslt Then
                                    Dim path = IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "PPTDualScreen.exe")
                                    Dim param = "-p""" & dlg.FileName & """"
                                    Process.Start(path, param)

                                    MainController2.GetInstance().SetMode(DisplayMode.Desktop)
                                End If
                            End Sub)
                    End Sub,
                    Function() If(Evdenex.Ex.WpfScreen.AllScreens().Count() < 2, False, Not AppState.IsSlideshowLoaded)
                    )
            End If
            Return _dualScreenSlideshowCommand
        End Get
    End Property

    ''' <summary>
    ''' Opens the publisher settings dialog owned by the main window, then refreshes the board's
    ''' send-picture switch from the resulting configuration.
    ''' </summary>
    Public ReadOnly Property HomeworkPublishSettingCommand As ICommand
        Get
            If _homeworkPublishSettingCommand Is Nothing Then
                _homeworkPublishSettingCommand = New DelegateCommand(
                Sub()
                    Evdenex.Extend.HomeworkPublisher.Controller.Instance _
                        .ShowSettingsDialog(System.Windows.Application.Current.MainWindow)
                    RecheckHomeworkConfig()
                End Sub)
            End If
            Return _homeworkPublishSettingCommand
        End Get
    End Property

    Public Sub RecheckHomeworkConfig()
        ' Keeps the board's picture-sending feature enabled exactly when the publisher has a
        ' configuration.
        _drawingBoard.IsSendingPictureEnabled = Evdenex.Extend.HomeworkPublisher.Controller.Instance.HasConfig
    End Sub

    ''' <summary>
    ''' Called through PublishHomeworkFromCommand when the board raises SendingPicture. The sender's
    ''' ToString is used as the single file path, so sender must not be Nothing.
    ''' </summary>
    Public Sub HomeworkPublishProcessing(sender As Object)
        Dim path = sender.ToString
        Evdenex.Extend.HomeworkPublisher.Controller.Instance _
            .ShowPublishDialog(System.Windows.Application.Current.MainWindow, New String() {path})
    End Sub

    Public ReadOnly Property HelpContentCommand As ICommand
        Get
            If _helpContentCommand Is Nothing Then
                _helpContentCommand = New DelegateCommand(
                Sub()
                    ' When the last message equals ResourceKeys.Key21, this starts a process from
                    ' a decoded string and switches to Desktop mode. Any other message launches
                    ' the companion app instead.
                    If AppState.LastMessage = ResourceKeys.Key21 Then
                        Process.Start(StringDecoder.GetString(-2143494849))

                        MainController2.GetInstance().SetMode(DisplayMode.Desktop)
                    Else
                        LaunchCompanionApp()
                    End If
                End Sub)
            End If
            Return _helpContentCommand
        End Get
    End Property

    ''' <summary>
    ''' Lazily created wrapper that shows the about dialog.
    ''' </summary>
    Public ReadOnly Property HelpAboutCommand As ICommand
        Get
            If _aboutCommand Is Nothing Then
                _aboutCommand = New DelegateCommand(
                Sub()
                    ShowAboutDialog()
                End Sub)
            End If
            Return _aboutCommand
        End Get
    End Property

    ''' <summary>
    ''' Lazily created wrapper that calls StartUpdaterAndExit.
    ''' </summary>
    Public ReadOnly Property UpdateCheckCommand As ICommand
        Get
            If _updateCheckCommand Is Nothing Then
                _updateCheckCommand = New DelegateCommand(
                Sub()
                    StartUpdaterAndExit()
                End Sub)
            End If
            Return _updateCheckCommand
        End Get
    End Property

    ''' <summary>
    ''' Lazily created wrapper that runs ApplyStartupPage.
    ''' </summary>
    Public ReadOnly Property UpdateDownloadCenterCommand As ICommand
        Get
            If _downloadCenterCommand Is Nothing Then
                _downloadCenterCommand = New DelegateCommand(
                Sub()
                    ApplyStartupPage()
                End Sub)
            End If
            Return _downloadCenterCommand
        End Get
    End Property

    ''' <summary>
    ''' The map of dotted string keys to commands is built once on first read. Dictionary.Add throws
    ''' on a repeated key, so every key must stay unique. Reading each property here also forces
    ''' creation of its lazy command, including the three page commands that
    ''' RaiseCommandsCanExecuteChanged dereferences.
    ''' </summary>
    Public ReadOnly Property Commands As System.Collections.Generic.Dictionary(Of String, ICommand)
        Get
            If _commandMap Is Nothing Then
                _commandMap = New System.Collections.Generic.Dictionary(Of String, ICommand)
                _commandMap.Add("file.new", FileNewCommand)
                _commandMap.Add("file.open", FileOpenCommand)
                _commandMap.Add("file.close", FileCloseCommand)
                _commandMap.Add("file.save", FileSaveCommand)
                _commandMap.Add("file.saveas", FileSaveAsCommand)
                _commandMap.Add("file.import", FileImportCommand)
                _commandMap.Add("file.readin", FileReadInCommand)
                _commandMap.Add("file.export", FileExportCommand)
                _commandMap.Add("file.print", FilePrintCommand)
                _commandMap.Add("file.fileinfo", FileInfoCommand)
                _commandMap.Add("file.exit", FileExitCommand)

                _commandMap.Add("edit.undo", EditUndoCommand)
                _commandMap.Add("edit.redo", EditRedoCommand)
                _commandMap.Add("edit.copy", EditCopyCommand)
                _commandMap.Add("edit.cut", EditCutCommand)
                _commandMap.Add("edit.paste", EditPasteCommand)
                _commandMap.Add("edit.clone", EditCloneCommand)
                _commandMap.Add("edit.selectall", EditSelectAllCommand)
                _commandMap.Add("edit.reverseselect", EditRevSelectedCommand)
                _commandMap.Add("edit.unselectall", EditUnSelectedCommand)
                _commandMap.Add("edit.delete", EditDeleteCommand)
                _commandMap.Add("edit.clear", EditClearCommand)

                _commandMap.Add("edit.group", EditGroupCommand)
                _commandMap.Add("edit.ungroup", EditUnGroupCommand)
                _commandMap.Add("edit.lock", EditLockCommand)
                _commandMap.Add("edit.unlock", EditUnLockCommand)
                _commandMap.Add("edit.bringtofront", EditBringToFrontCommand)
                _commandMap.Add("edit.sendtoback", EditSendToBackCommand)
                _commandMap.Add("edit.bringtotop", EditBringToTopCommand)
                _commandMap.Add("edit.sendtobottom", EditSendToBottomCommand)
                _commandMap.Add("edit.saveasimage", EditSaveAsImageFileCommand)
                _commandMap.Add("edit.mirrorleft", EditMirrorLeftCommand)
                _commandMap.Add("edit.mirrorright", EditMirrorRightCommand)
                _commandMap.Add("edit.mirrorabove", EditMirrorAboveCommand)
                _commandMap.Add("edit.mirrorbelow", EditMirrorBelowCommand)

                _commandMap.Add("edit.vertex", EditVertexCommand)
                _commandMap.Add("edit.renderasnormal", EditRenderNormalCommand)
                _commandMap.Add("edit.renderasicon", EditRenderAsIconCommand)
                _commandMap.Add("edit.renderashidden", EditRenderHiddenCommand)
                _commandMap.Add("edit.linkedsound", EditLinkedSoundCommand)
                _commandMap.Add("edit.linkedhyperlink", EditLinkedHyperLinkCommand)
                ' The three playback keys share the edit.playback prefix, and two of them add a 2D
                ' suffix.
                _commandMap.Add("edit.playback.2D.noref", EditPlaybackNORefCommand)
                _commandMap.Add("edit.playback.2D.withref", EditPlaybackWithRefCommand)
                _commandMap.Add("edit.playback.3D", EditPlaybackPageCommand)

                _commandMap.Add("insert", InsertCommand)
                _commandMap.Add("insert.element", InsertElementCommand)
                _commandMap.Add("insert.image", InsertImageCommand)
                _commandMap.Add("insert.audio", InsertAudioCommand)
                _commandMap.Add("insert.video", InsertVideoCommand)
                _commandMap.Add("insert.other", InsertOtherCommand)

                ' Utility keys appear both here and in the last group below. Only the key strings
                ' must differ.
                _commandMap.Add("utility.slideshow", UtilitySlideshowCommand)
                _commandMap.Add("utility.twinslideshow", UtilityDualScreenSlideshowCommand)
                _commandMap.Add("homework.publish.setting", HomeworkPublishSettingCommand)
                _commandMap.Add("help.contents", HelpContentCommand)
                _commandMap.Add("help.about", HelpAboutCommand)
                _commandMap.Add("update.check", UpdateCheckCommand)
                _commandMap.Add("update.download", UpdateDownloadCenterCommand)

                _commandMap.Add("zoom.in", ZoomInCommand)
                _commandMap.Add("zoom.out", ZoomOutCommand)
                _commandMap.Add("zoom.100", Zoom100Command)
                _commandMap.Add("zoom.tofill", ZoomToFillCommand)
                _commandMap.Add("zoom.tofit", ZoomToFitCommand)

                _commandMap.Add("page.add", PageAddCommand)
                _commandMap.Add("page.del", PageDelCommand)
                _commandMap.Add("page.prev", PagePrevCommand)
                _commandMap.Add("page.next", PageNextCommand)
                _commandMap.Add("page.background.set", SetBackgroundCommand)
                _commandMap.Add("page.background.setcustomized", SetCustomBackgroundCommand)
                _commandMap.Add("page.background.more", MoreBackgroundCommand)
                _commandMap.Add("page.tool.set", SetCurrentToolCommand)
                _commandMap.Add("page.texture.set", SetTextureBrushCommand)
                _commandMap.Add("page.texture.more", MoreTextureCommand)
                _commandMap.Add("page.stamp.set", SetStampCommand)
                _commandMap.Add("page.stamp.more", MoreStampCommand)

                _commandMap.Add("utility.openutils", OpenUtilitiesCommand)
                _commandMap.Add("utility.annotationtoofficeapp", AnnotationToOfficeAppCommand)
                _commandMap.Add("utility.togglemode", ToggleDualScreenModeCommand)
            End If
            Return _commandMap
        End Get
    End Property

    ''' <summary>
    ''' The setter detaches handlers from the previous board before replacing it and attaches them
    ''' afterwards. Assigning the same board again therefore does not register any handler twice.
    ''' </summary>
    Public Property IDrawBoard As Evdenex.DrawingInterface.IDrawingBoard
        Get
            Return _drawingBoard
        End Get
        Set(value As Evdenex.DrawingInterface.IDrawingBoard)
            DetachDrawBoardEvents()
            _drawingBoard = value
            AttachDrawBoardEvents()
        End Set
    End Property

    ''' <summary>
    ''' The Nothing check covers the first assignment, when there is no previous board.
    ''' </summary>
    Private Sub DetachDrawBoardEvents()
        If _drawingBoard IsNot Nothing Then
            RemoveHandler _drawingBoard.PropertyChanged, AddressOf OnDrawBoardPropertyChanged
            RemoveHandler _drawingBoard.DrawingPapers.PropertyChanged, AddressOf OnDrawingPapersPropertyChanged
            RemoveHandler _drawingBoard.StrokeAnalyzingRequest, AddressOf RecognizeShapeStroke
            RemoveHandler _drawingBoard.FileNameRequest, AddressOf HandleImageExport
            RemoveHandler _drawingBoard.CacheFileRequest, AddressOf ResolveCacheFile
            RemoveHandler _drawingBoard.SendingPicture, AddressOf PublishHomeworkFromCommand
            RemoveHandler _drawingBoard.OnDragRelease, AddressOf IsFileDropAllowed
            ' Uses the same OS major version test as AttachDrawBoardEvents, so ViewFiles is
            ' removed only under the condition in which it was added.
            If System.Environment.OSVersion.Version.Major >= 6 Then
                RemoveHandler _drawingBoard.ViewFiles, AddressOf ShowMediaSurface
            End If
        End If
    End Sub

    Private Sub AttachDrawBoardEvents()
        AddHandler IDrawBoard.PropertyChanged, AddressOf OnDrawBoardPropertyChanged
        AddHandler IDrawBoard.DrawingPapers.PropertyChanged, AddressOf OnDrawingPapersPropertyChanged
        AddHandler IDrawBoard.StrokeAnalyzingRequest, AddressOf RecognizeShapeStroke
        AddHandler IDrawBoard.FileNameRequest, AddressOf HandleImageExport
        AddHandler IDrawBoard.CacheFileRequest, AddressOf ResolveCacheFile
        AddHandler IDrawBoard.SendingPicture, AddressOf PublishHomeworkFromCommand
        AddHandler IDrawBoard.OnDragRelease, AddressOf IsFileDropAllowed
        If System.Environment.OSVersion.Version.Major >= 6 Then
            AddHandler IDrawBoard.ViewFiles, AddressOf ShowMediaSurface
        End If
    End Sub

    ''' <summary>
    ''' Every board property name is re-raised unchanged on this view model first. Two specific
    ''' names then refresh overlay tool states and the background mode, and a third re-queries the
    ''' page commands and pumps pending dispatcher work.
    ''' </summary>
    Private Sub OnDrawBoardPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaisePropertyChanged(e.PropertyName)
        Select Case e.PropertyName
            Case StringDecoder.GetString(-2143496547), StringDecoder.GetString(-2143488216)
                MainController2.GetInstance().GetCanvasOverlay().RefreshToolStates()
                MainController2.GetInstance().ApplyBackgroundMode()
            Case StringDecoder.GetString(-2143496525)
                RaiseCommandsCanExecuteChanged()
                Evdenex.Ex.DispatcherHelper.DoEvents()
        End Select
    End Sub

    ''' <summary>
    ''' For one paper-collection property, AppState is disabled and the current paper is bound
    ''' unless a capture is running. Page commands are re-queried and the color set is refreshed.
    ''' For a second property, only the re-query runs.
    ''' </summary>
    Private Sub OnDrawingPapersPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case StringDecoder.GetString(-2143496628)
                AppState.IsEnabled = False
                If Not AppState.IsCapturing Then
                    BindCurrentPaper()
                End If
                RaiseCommandsCanExecuteChanged()
                RefreshColorSet()
            Case StringDecoder.GetString(-2143496597)
                RaiseCommandsCanExecuteChanged()
        End Select
    End Sub

    ''' <summary>
    ''' Posted with BeginInvoke at Background priority, so it may be called from non-UI threads such
    ''' as the task in PageAddCommand. It runs after higher-priority UI work. Nothing is posted when
    ''' Application.Current is Nothing. The three page command fields must already exist when the
    ''' callback runs.
    ''' </summary>
    Friend Sub RaiseCommandsCanExecuteChanged()
        If System.Windows.Application.Current IsNot Nothing Then
            System.Windows.Application.Current.Dispatcher.BeginInvoke(
                New Callback(
                    Sub()
                        _pageAddCommand.RaiseCanExecuteChanged()
                        _pagePreviousCommand.RaiseCanExecuteChanged()
                        _pageNextCommand.RaiseCanExecuteChanged()
                    End Sub),
                System.Windows.Threading.DispatcherPriority.Background)
        End If
    End Sub

    ''' <summary>
    ''' Asks the board to rebuild its color set. It runs after the current paper changes.
    ''' </summary>
    Private Sub RefreshColorSet()
        Me.IDrawBoard.ChangeColorSet()
    End Sub

    ''' <summary>
    ''' Does nothing when there is no current paper. Otherwise the overlay grid binds to that paper,
    ''' the background mode is re-applied and the paper's own DualScreenMode becomes the view
    ''' model's mode.
    ''' </summary>
    Private Sub BindCurrentPaper()
        If IDrawBoard.DrawingPapers.CurrentPaper IsNot Nothing Then
            MainController2.GetInstance().GetMainWindow().GetOverlayGrid().DataContext = IDrawBoard.DrawingPapers.CurrentPaper
            MainController2.GetInstance().ApplyBackgroundMode()
            IsDualScreenMode = IDrawBoard.DrawingPapers.CurrentPaper.DualScreenMode
        End If
    End Sub

    ''' <summary>
    ''' A result of -1 or 1 shows one of two resource messages. Any other value, such as 0, shows
    ''' nothing.
    ''' </summary>
    Private Sub OnPromptResult(result As Integer, e As System.ComponentModel.CancelEventArgs)
        Select Case result
            Case -1
                System.Windows.MessageBox.Show(UiHelpers.GetResourceString(StringDecoder.GetString(-2143496577)))
            Case 1
                System.Windows.MessageBox.Show(UiHelpers.GetResourceString(StringDecoder.GetString(-2143496665)))
        End Select
    End Sub

    ''' <summary>
    ''' Returns True only when a shape is recognized and consumed by one of two tools. It returns
    ''' False when no shape is found, another tool is active, or the shape name matches neither pair
    ''' of Lineament cases.
    ''' </summary>
    Private Function RecognizeShapeStroke(inkStroke As Stroke) As Boolean
        Dim shape = IAExtender.SimpleShapeRecognition.AnalyzeStroke(inkStroke)
        If shape IsNot Nothing Then
            ' With the GeoMagic tool, the recognized shape takes the board's current stroke color,
            ' thickness and dash style before it is inserted at its own bounds.
            If Me.IDrawBoard.CurrentTool = ToolType.Icaros_GeoMagic Then
                shape.shape.Stroke = New SolidColorBrush(Me.IDrawBoard.StrokeColor)
                shape.shape.StrokeThickness = Me.IDrawBoard.StrokeThickness
                shape.shape.StrokeDashArray = Me.IDrawBoard.StrokeStyle
                ' Insert the shape.
                Me.IDrawBoard.DrawingPapers.CurrentPaper.InsertShape(shape.shape, shape.bounds, 0, False)
                Return True
            ElseIf Me.IDrawBoard.CurrentTool = ToolType.Icaros_Lineament Then
                ' With the Lineament tool, the shape bounds are shifted by the paper's viewport
                ' offset. Bounds at (10,20) with an offset of (100,50) become (110,70). Two pairs
                ' of shape names each map to one tool command name.
                Dim offset = Me.IDrawBoard.DrawingPapers.CurrentPaper.OffsetFromViewport
                Dim shapeRect = shape.bounds
                shapeRect.Offset(offset.X, offset.Y)
                Select Case shape.name
                    Case StringDecoder.GetString(-2143496242), StringDecoder.GetString(-2143496226)
                        ExecuteToolCommand(StringDecoder.GetString(-2143496314), shapeRect)
                        Return True
                    Case StringDecoder.GetString(-2143496213), StringDecoder.GetString(-2143496203)
                        ExecuteToolCommand(StringDecoder.GetString(-2143496298), shapeRect)
                        Return True
                End Select
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' The default name works as a selector. One value runs the save-as-image command and returns
    ''' String.Empty, another exports only the current page and returns Nothing, and every other
    ''' value returns String.Empty.
    ''' </summary>
    Private Function HandleImageExport(sender As Object, defaultName As String) As String
        If defaultName = StringDecoder.GetString(-2143496284) Then
            Me.EditSaveAsImageFileCommand.Execute(Nothing)
            Return String.Empty
        ElseIf defaultName = StringDecoder.GetString(-2143496262) Then
            ' Exports a one-element index array. A current paper with Index 3 becomes
            ' ExportItems({3}).
            Dim indexes = New List(Of Int32)()
            indexes.Add(IDrawBoard.DrawingPapers.CurrentPaper.Index)
            ExportItems(indexes.ToArray())
            Return Nothing
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' A source file that is an image is replaced by a scaled cached copy. Every other path,
    ''' including non-source files, goes through AppState.CacheFiles.
    ''' </summary>
    Private Function ResolveCacheFile(path As String, isSourceFile As Boolean) As String
        If isSourceFile = True AndAlso UiHelpers.IsImageFile(path) = True Then
            Return UiHelpers.CacheScaledImage(path)
        Else
            Return AppState.CacheFiles.GetCacheFile(path)
        End If
    End Function

    Private Sub PublishHomeworkFromCommand(sender As Object)
        HomeworkPublishProcessing(sender)
    End Sub

    ''' <summary>
    ''' Builds one MediaAlbum per entry, with all file names first and then all image media, each
    ''' group in its original order. Both arrays must be non-Nothing for the loops.
    ''' </summary>
    Private Sub ShowMediaSurface(fileNames As String(), imageMedias As String())
        Dim mcol = New System.Collections.Generic.List(Of Evdenex.Show.MediaAlbum)()
        For Each fileName As String In fileNames
            mcol.Add(New Evdenex.Show.MediaAlbum(fileName, String.Empty, String.Empty))
        Next
        For Each imageMedia In imageMedias
            mcol.Add(New Evdenex.Show.MediaAlbum(imageMedia, String.Empty, String.Empty))
        Next
        ' The window is topmost and borderless and matches AppState.WindowRect. It follows the
        ' current language's right-to-left setting and is owned by the main window.
        Dim surface = New Evdenex.Show.SurfaceWindow1() With {
            .Topmost = True,
            .ShowInTaskbar = False,
            .WindowStyle = WindowStyle.None,
            .WindowState = WindowState.Normal,
            .MediaCollection = New System.Collections.ObjectModel.ObservableCollection(Of Evdenex.Show.MediaAlbum)(mcol),
            .Left = AppState.WindowRect.Left,
            .Top = AppState.WindowRect.Top,
            .Width = AppState.WindowRect.Width,
            .Height = AppState.WindowRect.Height,
            .FlowDirection = IIf(Evdenex.Resources.LanguageManager.Current.IsRTL(), System.Windows.FlowDirection.RightToLeft, System.Windows.FlowDirection.LeftToRight),
            .Owner = MainController2.GetInstance().GetMainWindow()
            }
        ' The Closed handler is attached before Show so that stylus flicks on the main window are
        ' re-enabled whenever the surface closes.
        AddHandler surface.Closed, New EventHandler(
            Sub(o, a)
                Stylus.SetIsFlicksEnabled(MainController2.GetInstance().GetMainWindow(), True)
            End Sub)
        ' Flicks stay disabled on the main window for as long as the surface window is open.
        Stylus.SetIsFlicksEnabled(MainController2.GetInstance().GetMainWindow(), False)
        surface.Show()
    End Sub

    ''' <summary>
    ''' Returns False for every position and file list, whatever is dropped.
    ''' </summary>
    Private Function IsFileDropAllowed(pos As Point, files As String()) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' The setter has no equality check, so each assignment raises the change notification even
    ''' when the value is unchanged.
    ''' </summary>
    Public Property WaterMark As String
        Get
            Return Me._waterMark
        End Get
        Set(value As String)
            _waterMark = value
            RaisePropertyChanged(StringDecoder.GetString(-2143496369))
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the board's value and returns False without a board. The setter writes and
    ''' saves AppSettings and raises a decoded name with the same id as one of the board cases in
    ''' OnDrawBoardPropertyChanged.
    ''' </summary>
    Public Property HideCursorOnWriting As Boolean
        Get
            Return If(_drawingBoard Is Nothing, False, _drawingBoard.HideCursorOnWriting)
        End Get
        Set(value As Boolean)
            AppSettings.Current.HideCursorOnWriting = value
            AppSettings.Current.SaveSettings()
            RaisePropertyChanged(StringDecoder.GetString(-2143488216))
        End Set
    End Property

    ''' <summary>
    ''' A NaN value is dropped without saving or notifying. Any other value, such as 1.5, is stored
    ''' and saved as-is, and the overlay toolbar is rescaled before listeners are notified.
    ''' </summary>
    Public Property ToolbarScale As Double
        Get
            Return AppSettings.Current.View_ToolbarScaleFactor
        End Get
        Set(value As Double)
            If Double.IsNaN(value) Then
                Return
            End If
            AppSettings.Current.View_ToolbarScaleFactor = value
            AppSettings.Current.SaveSettings()
            MainController2.GetInstance().GetCanvasOverlay().RefreshToolbarScale(value)
            RaisePropertyChanged(StringDecoder.GetString(-2143496353))
        End Set
    End Property

    ''' <summary>
    ''' Writes through to AppSettings and saves the settings on every assignment.
    ''' </summary>
    Public Property IsFinePenEnabled As Boolean
        Get
            Return AppSettings.Current.FinePenEnabled
        End Get
        Set(value As Boolean)
            AppSettings.Current.FinePenEnabled = value
            AppSettings.Current.SaveSettings()
            RaisePropertyChanged(StringDecoder.GetString(-2143496334))
        End Set
    End Property

    ''' <summary>
    ''' Writes the palm rejection mode to AppSettings and saves it immediately on every assignment.
    ''' </summary>
    Public Property PalmRecognition As PalmRejectionMode
        Get
            Return AppSettings.Current.PalmRecognition
        End Get
        Set(value As PalmRejectionMode)
            AppSettings.Current.PalmRecognition = value
            AppSettings.Current.SaveSettings()
            RaisePropertyChanged(StringDecoder.GetString(-2143490044))
        End Set
    End Property

    ''' <summary>
    ''' Returns the held list itself, so changes made by a caller are seen by every other holder of
    ''' it.
    ''' </summary>
    Friend Function GetSelectedPages() As List(Of Integer)
        Return _selectedPages
    End Function

    ''' <summary>
    ''' Stores the caller's list reference as the selection without copying it.
    ''' </summary>
    Friend Sub SetSelectedPages(pgs As List(Of Integer))
        _selectedPages = pgs
    End Sub

    ''' <summary>
    ''' Writes through to AppSettings and saves the settings on every assignment.
    ''' </summary>
    Public Property AllowAutoUpdate As Boolean
        Get
            Return AppSettings.Current.AllowAutoUpdate
        End Get
        Set(value As Boolean)
            AppSettings.Current.AllowAutoUpdate = value
            AppSettings.Current.SaveSettings()
            RaisePropertyChanged(StringDecoder.GetString(-2143489857))
        End Set
    End Property

    ''' <summary>
    ''' Takes an optional background and adds a page after the selected one. Its can-execute depends
    ''' only on CanSaveChanges.
    ''' </summary>
    Public ReadOnly Property PageAddCommand As ICommand
        Get
            If _pageAddCommand Is Nothing Then
                _pageAddCommand = New DelegateCommand(Of Evdenex.DrawingInterface.PaperBackground)(
                    Sub(bg)
                        ' Prevent the re entry to this command execution.
                        ' Return if the previous add operation is not finished yet.
                        If _isBusy = True Then Return

                        ' The busy flag is set before any work, so a re-entrant call that arrives
                        ' during creation or the following delay returns at once.
                        _isBusy = True
                        _pageAddCommand.RaiseCanExecuteChanged()
                        Try
                            ' A missing background falls back to the board default. An
                            ' image-file-based background gets the current screen capture file as
                            ' its image.
                            Dim bgg = bg
                            ' When no background is passed, the board's default background is
                            ' used. Image-file backgrounds have their ImageURIString set to
                            ' the screen capture file.
                            If bgg Is Nothing Then
                                bgg = IDrawBoard.DefaultBackground
                            End If
                            If IsNothing(bgg) = False AndAlso bgg.Type = Evdenex.DrawingInterface.BgType.ImageFileBase Then
                                bgg.ImageURIString = AppState.ScreenCaptureFile
                            End If

                            ' The new page is marked dual-screen only in Board mode, and only when
                            ' the view model is currently in dual-screen mode.
                            Dim asDualScreen = False
                            If MainController2.GetInstance().GetMode() = DisplayMode.Board Then
                                asDualScreen = IsDualScreenMode
                            End If

                            ' Create page size based on the current mode.
                            Dim pageSize = AppState.WindowRect
                            ' Desktop mode sizes the page to the stroke window's screen bounds.
                            ' Every other mode uses AppState.WindowRect.
                            If MainController2.GetInstance().GetMode() = DisplayMode.Desktop Then
                                pageSize = MainController2.GetWindowScreenBounds(MainController2.GetInstance().GetStrokeWindow())
                            End If

                            ' Inserts right after the selected page. With SelectedIndex 2 and 5
                            ' papers, ind is 3, so the page is inserted at 3. With 3 papers, ind
                            ' equals the count and the page is appended. SelectedIndex -1 gives 0.
                            Dim ind = _drawingBoard.DrawingPapers.SelectedIndex + 1
                            If ind < _drawingBoard.DrawingPapers.PaperCount Then
                                _drawingBoard.DrawingPapers.InsertPaper(ind, pageSize.Width,
                                                                     pageSize.Height,
                                                                     bgg,
                                                                     New Thickness,
                                                                     asDualScreen)
                            Else
                                _drawingBoard.DrawingPapers.AddPaper(pageSize.Width,
                                                                  pageSize.Height,
                                                                  bgg,
                                                                  New Thickness,
                                                                  asDualScreen)
                            End If
                        Catch
                        Finally
                            ' Finally runs even when page creation throws and the exception is
                            ' swallowed. The busy flag clears 500 ms later on a task thread, and
                            ' the page commands are then re-queried through the dispatcher.
                            Task.Factory.StartNew(
                                Sub()
                                    System.Threading.Thread.Sleep(500)
                                    _isBusy = False
                                    RaiseCommandsCanExecuteChanged()
                                End Sub)
                        End Try
                    End Sub,
                    Function(bg) CanSaveChanges(),
                    True)
            End If

            Return _pageAddCommand
        End Get
    End Property

    ''' <summary>
    ''' Takes a page index. A page with any elements or pinned tools is deleted only after Yes in a
    ''' confirmation dialog, while an empty page is deleted at once.
    ''' </summary>
    Public ReadOnly Property PageDelCommand As ICommand
        Get
            If _pageRemoveCommand Is Nothing Then
                _pageRemoveCommand = New DelegateCommand(Of Integer)(
                        Sub(ind)
                            Dim paper = _drawingBoard.DrawingPapers.GetPaper(ind)
                            If paper.CountElements > 0 OrElse paper.PinnedToolCount > 0 Then
                                Dim msgDlg = MainController2.GetInstance().GetDialogManager().CreateMessageDialog(
                                    UiHelpers.GetResourceString(StringDecoder.GetString(-2143494421)),
                                    Technewlogic.WpfDialogManagement.DialogMode.MessageYesNo)
                                msgDlg.YesText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143490268))
                                msgDlg.NoText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143490241))
                                msgDlg.Yes = Sub()
                                                 RemovePaper(ind, True)
                                             End Sub
                                msgDlg.Show()
                            Else
                                RemovePaper(ind, True)
                            End If
                        End Sub)
            End If
            Return _pageRemoveCommand
        End Get
    End Property

    ''' <summary>
    ''' Removes one page and cleans it up. If that leaves no pages, a blank page sized to WindowRect
    ''' with a default background and no dual-screen mode is added, so the board never ends with
    ''' zero papers.
    ''' </summary>
    Private Sub RemovePaper(ind As Integer, clean As Boolean)
        _drawingBoard.DrawingPapers.RemovePaperAt(ind, clean)

        If _drawingBoard.DrawingPapers.PaperCount = 0 Then
            _drawingBoard.DrawingPapers.AddPaper(AppState.WindowRect.Width,
                                              AppState.WindowRect.Height,
                                              New Evdenex.DrawingInterface.PaperBackground,
                                              New Thickness,
                                              False)
        End If
    End Sub

    ''' <summary>
    ''' Removes several pages in one call and applies the same rule that an empty board gets one
    ''' fresh blank page.
    ''' </summary>
    Private Sub RemovePapers(inds As Integer(), clean As Boolean)
        _drawingBoard.DrawingPapers.RemovePaperAt(inds, clean)

        If _drawingBoard.DrawingPapers.PaperCount = 0 Then
            _drawingBoard.DrawingPapers.AddPaper(AppState.WindowRect.Width,
                                              AppState.WindowRect.Height,
                                              New Evdenex.DrawingInterface.PaperBackground,
                                              New Thickness,
                                              False)
        End If
    End Sub

    ''' <summary>
    ''' While a slideshow is loaded, the command steps the slideshow back. Otherwise it goes to the
    ''' previous paper, and the call is ignored until page loading completes.
    ''' </summary>
    Public ReadOnly Property PagePrevCommand As ICommand
        Get
            If _pagePreviousCommand Is Nothing Then
                _pagePreviousCommand = New DelegateCommand(
                    Sub()
                        If AppState.IsSlideshowLoaded Then
                            _drawingHost.PrevStep()
                        Else
                            If Not _drawingBoard.IsPageLoadingCompleted Then Return
                            _drawingBoard.DrawingPapers.GoPrev()
                        End If
                    End Sub,
                    Function()
                        ' Can-execute defers to the slideshow host while one is loaded. Otherwise
                        ' it needs a current paper with Index above 0 and completed loading, so
                        ' Index 0 disables it.
                        If AppState.IsSlideshowLoaded Then
                            Return _drawingHost.CanPrev()
                        ElseIf _drawingBoard.DrawingPapers.CurrentPaper Is Nothing Then
                            Return False
                        Else
                            Return (_drawingBoard.DrawingPapers.CurrentPaper.Index > 0) AndAlso _drawingBoard.IsPageLoadingCompleted
                        End If
                    End Function, True)
            End If
            Return _pagePreviousCommand
        End Get
    End Property

    ''' <summary>
    ''' While a slideshow is loaded, the command steps the slideshow forward. Otherwise it advances
    ''' papers, and the call is ignored until page loading completes.
    ''' </summary>
    Public ReadOnly Property PageNextCommand As ICommand
        Get
            If _pageNextCommand Is Nothing Then
                _pageNextCommand = New DelegateCommand(
                    Sub()
                        If AppState.IsSlideshowLoaded Then
                            _drawingHost.NextStep()
                        Else
                            If Not _drawingBoard.IsPageLoadingCompleted Then Return
                            _drawingBoard.DrawingPapers.GoNext()
                        End If
                    End Sub,
                    Function()
                        ' Without a slideshow, it needs Index below PaperCount - 1. With 5 papers,
                        ' Index 4 disables it, and so does any unfinished page loading.
                        If AppState.IsSlideshowLoaded Then
                            Return _drawingHost.CanNext()
                        ElseIf _drawingBoard.DrawingPapers.CurrentPaper Is Nothing Then
                            Return False
                        Else
                            Return (_drawingBoard.DrawingPapers.CurrentPaper.Index < (_drawingBoard.DrawingPapers.PaperCount - 1)) AndAlso _drawingBoard.IsPageLoadingCompleted
                        End If
                    End Function, True)
            End If
            Return _pageNextCommand
        End Get
    End Property

End Class
