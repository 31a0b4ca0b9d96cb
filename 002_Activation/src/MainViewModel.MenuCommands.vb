' Binds the main view model's File, Edit and Insert menus to actions. Each menu property lazily
' creates a DelegateCommand whose action either calls the drawing board directly or calls one of
' the helper methods here. Insert requests run from OpenFileForInsert's filtered file dialog into
' Insert, which branches on resource kind: a CBF file replaces the document, class games and mind
' maps are inserted as app URLs, .ctt files are dropped, and images, audio and video are cached
' and then placed on the current paper. Exit, the companion-app launch, the updater, the start
' page and the About box reach windows, messages and dialogs through the MainController2
' singleton. Import works on a background thread that blocks saving of the current paper until its
' file loop ends.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports Evdenex.Ex.Commands
Imports Evdenex.Extend.BBT.View
Imports System.Threading
Imports Evdenex.Ex
Imports Evdenex.DrawingInterface
Imports Evdenex.AppBox
Imports Evdenex.Ex.Extensions
Imports Technewlogic.WpfDialogManagement
Imports Technewlogic.WpfDialogManagement.Contracts

Partial Friend NotInheritable Class MainViewModel
    Inherits ViewModelBase

#Region "插入菜单命令"
    ''' <summary>
    ''' 插入菜单命令，插入菜单命令可传递的参数为整数，以区分调用那个插入菜单。
    ''' </summary>
    ''' <param name="Param">
    ''' 0表示插入文件
    ''' 1表示插入图片
    ''' 2表示插入声音
    ''' 3表示插入视频
    ''' </param>
    ''' <remarks></remarks>
    Private Sub OpenFileForInsert(ByVal Param As Integer)
        ' Guard against re-entry: a second insert request while the file dialog is open
        ' returns at once, outside the Try. The Finally below clears the flag, even when the
        ' dialog or the insert throws, only for the request that set it, so the menu is never
        ' left locked.
        If Me._isInserting = True Then Exit Sub
        Try
            Me._isInserting = True

            ' The dialog result is a nullable Boolean because ShowDialog returns Nothing, False or
            ' True. The file name stays empty unless the user confirms a file.
            Dim fileName As String = String.Empty
            Dim dlg As New Microsoft.Win32.OpenFileDialog()
            Dim result As Boolean? '对话框结果

            ' Param chooses the filter. Case 0 also offers .cbf and .ctt besides the media types.
            ' For example, Param 2 shows only mp3, wav and wma files. Any value outside 0 to 3
            ' leaves Filter unset, so the dialog lists every file.
            Select Case Param
                Case 0
                    dlg.Filter = "All Supported Files(*.cbf;*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.mp3;*.wav;*.wma;*.mp4;*.mov;*.wmv;*.avi;*.ctt)|*.cbf;*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.mp3;*.wav;*.wma;*.mp4;*.mov;*.wmv;*.avi;*.ctt|Pic file(*.jpg;*.jpeg;*.png;*.bmp;*.gif)|*.jpg;*.jpeg;*.png;*.bmp;*.gif|Audio file(*.mp3;*.wav;*.wma)|*.mp3;*.wav;*.wma|Video file(*.mp4;*.mov;*.wmv;*.avi)|*.mp4;*.mov;*.wmv;*.avi"
                Case 1
                    dlg.Filter = "Pic file(*.jpg;*.jpeg;*.png;*.bmp;*.gif)|*.jpg;*.jpeg;*.png;*.bmp;*.gif"
                Case 2
                    dlg.Filter = "Audio file(*.mp3;*.wav;*.wma)|*.mp3;*.wav;*.wma"
                Case 3
                    dlg.Filter = "Video file(*.mp4;*.mov;*.wmv;*.avi)|*.mp4;*.mov;*.wmv;*.avi"
            End Select

            ' RestoreDirectory puts the process's current directory back after the dialog closes,
            ' so browsing here does not change where later relative paths resolve.
            dlg.RestoreDirectory = True
            ' Passing the main window as owner makes the dialog modal to it. The call blocks until
            ' the user confirms or cancels.
            result = dlg.ShowDialog(MainController2.GetInstance().GetMainWindow())

            ' A nullable comparison is used here: a False or Nothing result makes the condition
            ' false, so nothing is inserted on cancel.
            If result = True Then
                fileName = dlg.FileName
                ' Position and Size are passed as Nothing, so each insert branch falls back to its
                ' own default placement. The resource kind comes from UiHelpers.GetFileKind for
                ' the chosen path.
                Me.Insert(fileName, Nothing, Nothing, UiHelpers.GetFileKind(fileName))
            End If
        Catch ex As Exception
            Throw ex
        Finally
            Me._isInserting = False
        End Try
    End Sub

    ''' <summary>
    ''' 插入文件
    ''' </summary>
    ''' <param name="FilePath">文件路径</param>
    ''' <remarks></remarks>
    Public Sub Insert(ByVal FilePath As String, ByVal Position As System.Nullable(Of Point), ByVal Size As System.Nullable(Of Size), ByVal ftype As ResourceType)
        ' FileInfo does not need the file to exist to give its extension. The extension keeps its
        ' leading dot and is lowercased, so "Board.CTT" yields ".ctt" and matches the tests below.
        Dim fileinfo As New FileInfo(FilePath)
        Dim fileExt As String = fileinfo.Extension.ToLower()

        ' A Drawing kind is accepted only for a .ctt file. Any other extension shows a message and
        ' returns before anything is cached or inserted, and the tool is left unchanged.
        If ftype = ResourceType.Drawing AndAlso Not fileExt = ".ctt" Then
            MainController2.GetInstance().ShowMessage(String.Format("Invalid file type {0} cannot be opened in {1}", fileExt, UiHelpers.GetResourceString("Drawing")), String.Empty)
            Exit Sub
        End If

        ' A CBF file replaces the document rather than adding to the page: after the unsaved-changes
        ' prompt, ReopenFileWorker closes it, starts a new one with no file name and loads the pages.
        ' Page action and display mode are reset before the prompt. The early Exit Sub also skips
        ' the Pen reset at the end.
        If ftype = ResourceType.CBF Then
            MainController2.GetInstance().SetPageAction(MainController2.PageAction.Normal)
            MainController2.GetInstance().SetMode(DisplayMode.Normal)
            Dim worker As New ReopenFileWorker With {.Owner = Me, .JsonPath = FilePath}
            ConfirmUnsavedThen(AddressOf worker.ReopenFile)
            Exit Sub
        End If

        ' Class games and mind maps are not copied to the cache. The original path is escaped into
        ' the query, for example "C:\a b.x" becomes "C%3A%5Ca%20b.x". The scheme name is the
        ' lowercased enum name, so ResourceType.MindMap gives "mindmap".
        If ftype = ResourceType.ClassGame OrElse ftype = ResourceType.MindMap Then
            Dim url As AppUrlSchema = AppUrlSchema.Create(ftype.ToString().ToLower(), "from=deskpro&filename=" & Uri.EscapeDataString(FilePath))
            Dim title As String = url.GetTitle()
            ' The title read from the URL is escaped and written back as its own parameter. The
            ' value returned by UpdateParamValue replaces url, so only that returned value carries
            ' the title into InsertExternalFile.
            url = url.UpdateParamValue("title", Uri.EscapeDataString(title))
            _drawingBoard.DrawingPapers.CurrentPaper.InsertExternalFile(url.ToString(), Nothing)
        Else
            ' Every remaining kind inserts a cached copy. The Uri built below comes from the path
            ' these helpers return, not from FilePath. Images go through the scaling cache;
            ' everything else goes through the plain file cache.
            Dim fileName As String = String.Empty
            If ftype = ResourceType.Image Then
                fileName = UiHelpers.CacheScaledImage(FilePath)
            Else
                fileName = AppState.CacheFiles.GetCacheFile(FilePath)
            End If

            ' The .ctt test comes before the kind tests, so a .ctt file is always dropped,
            ' whatever ftype says. With no Position it is dropped at the middle of the board's view.
            If fileExt = ".ctt" Then
                ' The If operator evaluates ViewCentre only when Position is Nothing. That
                ' fallback casts CurrentPaper to DrawingPaper, so a paper of another type would
                ' throw here. DoDrop passes its argument through GetCacheFile once more before
                ' dropping.
                DoDrop(fileName, If(Position, CType(_drawingBoard.DrawingPapers.CurrentPaper, Evdenex.DrawingLib.Controls.DrawingPaper).ViewCentre()))
            ElseIf ftype = ResourceType.Image Then
                ' Position and Size are passed on unchanged, so a Nothing value leaves placement
                ' and size to the paper.
                _drawingBoard.DrawingPapers.CurrentPaper.InsertImage(New Uri(fileName), Position, Size, False, 0, False)
            ElseIf ftype = ResourceType.Audio Then
                ' Audio and video both go through InsertVideo with an empty rectangle; the final
                ' Boolean is True only for audio. A kind that matches none of these branches still
                ' gets cached, inserts nothing, and still resets the tool below.
                _drawingBoard.DrawingPapers.CurrentPaper.InsertVideo(New Uri(fileName), Rect.Empty, True)
            ElseIf ftype = ResourceType.Video Then
                _drawingBoard.DrawingPapers.CurrentPaper.InsertVideo(New Uri(fileName), Rect.Empty, False)
            End If
        End If

        ' The Pen tool is restored after every insert that reaches this point. The rejected
        ' Drawing case and the CBF case return earlier and keep the current tool.
        SetDrawingTool(ToolType.Pen, False)
    End Sub

    ''' <summary>
    ''' Converts the path to its cached copy and hands the paper a FileInfo for that copy at the
    ''' given point. Insert uses it for .ctt files, and it is public for other callers.
    ''' </summary>
    Public Sub DoDrop(ByVal FilePath As String, ByVal Position As Windows.Point)
        Dim fileName As String = AppState.CacheFiles.GetCacheFile(FilePath)
        _drawingBoard.DrawingPapers.CurrentPaper.DoDrop(Position, New IO.FileInfo(fileName))
    End Sub

#End Region

    Friend Sub [Exit]()
        ' While AppState.IsSlideshowLoaded is set, exit only asks Yes/No/Cancel and records the saved
        ' state. Yes marks the pages saved and No marks them unsaved. Cancel changes nothing. The
        ' application keeps running in all three cases.
        If AppState.IsSlideshowLoaded Then
            ' The host is prepared before the dialog is built, so the Yes and No handlers act on
            ' state the host has already set up for the prompt.
            _drawingHost.PrepareSavedStatePrompt()
            ' The message text, title and button captions come from resource lookups. YesNoCancel
            ' mode gives the three choices handled by the assignments below.
            Dim dialog As IMessageDialog = MainController2.GetInstance().GetDialogManager().CreateMessageDialog(String.Format(UiHelpers.GetResourceString(StringDecoder.GetString(-2143490227)), StringDecoder.GetString(-2143486912)), UiHelpers.GetResourceString(StringDecoder.GetString(-2143490178)), DialogMode.YesNoCancel)
            dialog.YesText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143490268))
            dialog.NoText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143490241))
            dialog.CancelText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143493260))
            dialog.No = Sub() SetDocumentSaved(False)
            dialog.Yes = Sub() SetDocumentSaved(True)
            dialog.Show()
            Return
        End If

        ' Outside a slideshow, shutdown runs only as the continuation of the unsaved-changes
        ' prompt. The order is: close the document, then save settings, mark the state ready,
        ' release the recorder and hot keys, force a collection, and shut down.
        ConfirmUnsavedThen(Sub()
                               ExitDocument()
                               AppSettings.Current.SaveSettings()
                               AppState.IsReady = True
                               DisposeRecorder()
                               MainController2.GetInstance().DisposeHotKeys()
                               ' The forced collection and the wait let pending finalizers run
                               ' before Shutdown is requested.
                               GC.Collect()
                               GC.WaitForPendingFinalizers()
                               ' Application.Current is Nothing when no WPF Application object
                               ' exists in the process, so Shutdown is skipped in that case.
                               If Application.Current IsNot Nothing Then
                                   Application.Current.Shutdown()
                               End If
                           End Sub)
    End Sub

    Private Sub LaunchCompanionApp()
        ' The first candidate path has the current culture language between two fixed fragments.
        ' If no file exists there, a single culture-neutral path is tried next.
        Dim appPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143491887) & Evdenex.Resources.LanguageManager.Current.CurrentCultureLanguage & StringDecoder.GetString(-2143491875))
        If Not File.Exists(appPath) Then
            appPath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143491864))
        End If

        ' If neither candidate exists, a message is shown and nothing is started.
        If Not File.Exists(appPath) Then
            MainController2.GetInstance().ShowMessage(UiHelpers.GetResourceString(StringDecoder.GetString(-2143491845)), String.Empty)
            Exit Sub
        End If

        Try
            ' The started process gets its main window moved to the application's saved window
            ' rectangle and set topmost. CInt rounds each coordinate to the nearest integer with
            ' ties to even, so a left of 100.5 becomes 100 and 101.5 becomes 102. Any exception
            ' from starting, moving or raising the process is shown as its message.
            Dim launched As Process = ProcessExtension.StartOneInstance(appPath)
            Dim bounds As Rect = AppState.WindowRect
            ProcessExtension.MoveMainWindow(launched, CInt(bounds.Left), CInt(bounds.Top), CInt(bounds.Width), CInt(bounds.Height))
            ProcessExtension.SetProcessTopmost(launched)
        Catch ex As Exception
            MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
        End Try
    End Sub

    Private Sub StartUpdaterAndExit()
        Dim checker As New UpdateChecker()
        ' Nothing happens unless an update is available. When one is, the updater starts first and
        ' then Exit runs. If a slideshow is loaded, Exit only asks the saved-state question, so
        ' the updater will have started while this application keeps running.
        If checker.CanUpdate() Then
            checker.StartUpdater(True)
            [Exit]()
        End If
    End Sub

    Private Sub ApplyStartupPage()
        ' The decoded value is the default start page. A non-empty value from the settings store
        ' replaces it. Any exception while reading the store is swallowed, so the default is kept.
        Dim startPage As String = StringDecoder.GetString(-2143491942)
        Try
            Dim store As New SettingsStore()
            Dim value As String = store.GetStartPage()
            If Not String.IsNullOrEmpty(value) Then
                startPage = value
            End If
        Catch ex As Exception
        End Try

        ' Presentation mode is entered only when the page opens successfully. On failure the
        ' display mode stays as it was.
        If UiHelpers.OpenFile(startPage) Then
            MainController2.GetInstance().SetMode(DisplayMode.Presentation)
        End If
    End Sub

    Private Sub ShowAboutDialog()
        Dim panel As New AboutPanel()
        ' The dialog is created before the handler is attached, because the handler closes this
        ' same dialog instance.
        Dim dialog = MainController2.GetInstance().GetDialogManager().CreateCustomContentDialog(panel, UiHelpers.GetResourceString(StringDecoder.GetString(-2143491905)), DialogMode.Ok)
        ' When the panel becomes invisible, it closes its host dialog, so the panel can dismiss
        ' the About box on its own as well as through OK.
        AddHandler panel.IsVisibleChanged, Sub(sender As Object, e As DependencyPropertyChangedEventArgs)
                                               If Not panel.IsVisible Then
                                                   dialog.Close()
                                               End If
                                           End Sub
        dialog.OkText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143489523))
        dialog.Show()
    End Sub

    ''' <summary>
    ''' Maps True to Save and False to UnSave on the host. This does nothing while _drawingHost is
    ''' Nothing.
    ''' </summary>
    Private Sub SetDocumentSaved(saved As Boolean)
        If Not _drawingHost Is Nothing Then
            _drawingHost.SetPapersSavedState(IIf(saved, AppContext.PapersSavedState.Save, AppContext.PapersSavedState.UnSave))
        End If
    End Sub

#Region "文件菜单命令"

    Public ReadOnly Property FileNewCommand() As ICommand
        Get
            ' Each command is created once, on first read, and the same instance is returned
            ' afterwards. Each backing field must stay tied to exactly one property. Otherwise two
            ' menu items would share one command.
            If _newFileCommand Is Nothing Then _newFileCommand = New DelegateCommand(AddressOf NewFile)
            Return _newFileCommand
        End Get
    End Property

    Public ReadOnly Property FileOpenCommand() As ICommand
        Get
            If _openFileCommand Is Nothing Then _openFileCommand = New DelegateCommand(AddressOf OpenFile)
            Return _openFileCommand
        End Get
    End Property

    Public ReadOnly Property FileCloseCommand() As ICommand
        Get
            If _closeFileCommand Is Nothing Then _closeFileCommand = New DelegateCommand(AddressOf CloseFile)
            Return _closeFileCommand
        End Get
    End Property

    Public ReadOnly Property FileSaveCommand() As ICommand
        Get
            ' Uses the same lazy single-instance pattern as the File New command, bound here to
            ' Save.
            If _saveCommand Is Nothing Then _saveCommand = New DelegateCommand(AddressOf Save)
            Return _saveCommand
        End Get
    End Property

    Public ReadOnly Property FileSaveAsCommand() As ICommand
        Get
            ' The Save As menu item is bound to SaveTemplate rather than to a separate save-as
            ' routine.
            If _saveAsCommand Is Nothing Then _saveAsCommand = New DelegateCommand(AddressOf SaveTemplate)
            Return _saveAsCommand
        End Get
    End Property

    ''' <summary>
    ''' Import can always execute. It offers BBT, collecting, PowerPoint, Word and Flash files,
    ''' allows several to be selected, and starts browsing at the desktop.
    ''' </summary>
    Public ReadOnly Property FileImportCommand() As ICommand
        Get
            If _importCommand Is Nothing Then
                _importCommand = New DelegateCommand(
                    Sub()
                        Dim dlg As New Microsoft.Win32.OpenFileDialog()
                        dlg.CheckFileExists = True
                        dlg.Filter = "BBT Files(*.bbt)|*.bbt|Collecting Files(*.xzw)|*.xzw|PowerPoint(*.ppt;*.pptx)|*.ppt;*.pptx|Word(*.doc;*.docx)|*.doc;*.docx|Flash(*.swf)|*.swf"
                        dlg.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                        dlg.Multiselect = True

                        If dlg.ShowDialog(MainController2.GetInstance().GetMainWindow()).GetValueOrDefault() Then
                            Dim fileImportWindow As FileImportWindow = New FileImportWindow()
                            ' The event starts unsignalled. Each importer that starts work
                            ' receives it and sets it when done, which releases the worker's
                            ' WaitOne.
                            Dim mark As New System.Threading.AutoResetEvent(False)
                            Dim dialog = MainController2.GetInstance().GetDialogManager().CreateProgressDialog(UiHelpers.GetResourceString("Importing"), DialogMode.None)
                            ' ExplicitClose keeps the progress dialog open until closeBothDialogs
                            ' runs at the end of the worker.
                            dialog.CloseBehavior = DialogCloseBehavior.ExplicitClose
                            dialog.Progress = 1

                            ' The action passed to Show forwards to
                            ' fileImportWindow.CancelOperation. DoEvents then pumps the dispatcher
                            ' so the dialog is drawn before the worker begins.
                            dialog.Show(Sub() fileImportWindow.CancelOperation())
                            DispatcherHelper.DoEvents()

                            ' Closes both the shared wait dialog and the progress dialog. It is a
                            ' Func so the worker can marshal it to the UI thread through
                            ' Dispatcher.Invoke.
                            Dim closeBothDialogs As Func(Of Boolean) = Function()
                                                                           Technewlogic.WpfDialogManagement.WaitDialog.Current.Close()
                                                                           dialog.Close()
                                                                           Return True
                                                                       End Function

                            ' Saving of the current paper is forbidden while the loop runs and
                            ' allowed again after it. The board and the paper are each checked for
                            ' Nothing before both changes.
                            Dim thread = New System.Threading.Thread(Sub()
                                                                  If _drawingBoard IsNot Nothing AndAlso _drawingBoard.DrawingPapers.CurrentPaper IsNot Nothing Then
                                                                      _drawingBoard.DrawingPapers.CurrentPaper.ForBidSave = True
                                                                  End If

                                                                  ' Empty entries are skipped. If several importer
                                                                  ' flags are set, one file goes to each enabled
                                                                  ' importer in turn. For example, with Word and Flash
                                                                  ' enabled and two files, up to four imports run one
                                                                  ' after another.
                                                                  For Each fileName As String In dlg.FileNames

                                                                      If Not String.IsNullOrEmpty(fileName) Then
                                                                          ' Each enabled importer reports whether it started
                                                                          ' work that will later signal mark. The thread waits
                                                                          ' for that signal before the next import starts, so
                                                                          ' each Set on the AutoResetEvent meets its own WaitOne
                                                                          ' and every file of the selection is waited for.
                                                                          If fileImportWindow.WordDoc = True Then
                                                                              fileImportWindow.WordDocHave = fileImportWindow.ImportOffice(Of DocHandle)(fileName, mark)
                                                                              If fileImportWindow.WordDocHave Then mark.WaitOne()
                                                                          End If

                                                                          If fileImportWindow.PptDoc = True Then
                                                                              fileImportWindow.PptDocHave = fileImportWindow.ImportOffice(Of PptHandle)(fileName, mark)
                                                                              If fileImportWindow.PptDocHave Then mark.WaitOne()
                                                                          End If

                                                                          If fileImportWindow.Flash = True Then
                                                                              fileImportWindow.FlashHave = fileImportWindow.ImportFlash(fileName, mark)
                                                                              If fileImportWindow.FlashHave Then mark.WaitOne()
                                                                          End If
                                                                      End If
                                                                  Next

                                                                  If _drawingBoard IsNot Nothing AndAlso _drawingBoard.DrawingPapers.CurrentPaper IsNot Nothing Then
                                                                      _drawingBoard.DrawingPapers.CurrentPaper.ForBidSave = False
                                                                  End If

                                                                  ' Invoke runs closeBothDialogs synchronously on the
                                                                  ' UI thread, so the worker ends only after both
                                                                  ' dialogs are closed.
                                                                  MainController2.GetInstance().GetMainWindow().Dispatcher.Invoke(closeBothDialogs)
                                                              End Sub)

                            ' A background thread does not keep the process alive, so shutdown
                            ' does not wait for an unfinished import.
                            thread.IsBackground = True
                            thread.Start()
                        End If
                    End Sub,
                    Function() True)
            End If
            Return _importCommand
        End Get
    End Property

    Public ReadOnly Property FileReadInCommand() As ICommand
        Get
            ' The CanExecute function returns False, so controls bound to this command stay
            ' disabled.
            If _readInCommand Is Nothing Then
                _readInCommand = New DelegateCommand(
                    Sub()
                    End Sub,
                    Function() False)
            End If
            Return _readInCommand
        End Get
    End Property

    Public ReadOnly Property FileExportCommand() As ICommand
        Get
            ' The Export item opens ShowCustomDialog. The Print item below opens
            ' ShowContentDialog.
            If _exportCommand Is Nothing Then _exportCommand = New DelegateCommand(Sub() ShowCustomDialog())
            Return _exportCommand
        End Get
    End Property

    Public ReadOnly Property FilePrintCommand() As ICommand
        Get
            If _printCommand Is Nothing Then _printCommand = New DelegateCommand(Sub() ShowContentDialog())
            Return _printCommand
        End Get
    End Property

    Public ReadOnly Property FileInfoCommand() As ICommand
        Get
            If _fileInfoCommand Is Nothing Then
                _fileInfoCommand = New DelegateCommand(
                    Sub()
                    End Sub)
            End If
            Return _fileInfoCommand
        End Get
    End Property

    Public ReadOnly Property FileExitCommand() As ICommand
        Get
            ' The Exit menu item runs the same [Exit] path that the updater uses.
            If _exitCommand Is Nothing Then _exitCommand = New DelegateCommand(AddressOf [Exit])
            Return _exitCommand
        End Get
    End Property
#End Region

#Region "编辑菜单命令"

    Public ReadOnly Property EditUndoCommand() As ICommand
        Get
            ' Undo and Redo report CanExecute as True whatever the board's history holds.
            If _undoCommand Is Nothing Then _undoCommand = New DelegateCommand(
                                            Sub() _drawingBoard.Undo(),
                                            Function() True)
            Return _undoCommand
        End Get
    End Property

    Public ReadOnly Property EditRedoCommand() As ICommand
        Get
            If _redoCommand Is Nothing Then _redoCommand = New DelegateCommand(
                                            Sub() _drawingBoard.Redo(),
                                            Function() True)
            Return _redoCommand
        End Get
    End Property

    Public ReadOnly Property EditCopyCommand() As ICommand
        Get
            ' Copy is enabled by CanCopy. Clone and Save As Image File use the same test.
            If _copyCommand Is Nothing Then _copyCommand = New DelegateCommand(
                                            Sub() _drawingBoard.Copy(),
                                            Function() _drawingBoard.CanCopy)
            Return _copyCommand
        End Get
    End Property

    Public ReadOnly Property EditCutCommand() As ICommand
        Get
            If _cutCommand Is Nothing Then _cutCommand = New DelegateCommand(
                                             Sub() _drawingBoard.Cut(),
                                             Function() _drawingBoard.CanCut)
            Return _cutCommand
        End Get
    End Property

    Public ReadOnly Property EditPasteCommand() As ICommand
        Get
            If _pasteCommand Is Nothing Then _pasteCommand = New DelegateCommand(
                                            Sub() _drawingBoard.Paste(),
                                            Function() _drawingBoard.CanPaste)
            Return _pasteCommand
        End Get
    End Property

    Public ReadOnly Property EditCloneCommand() As ICommand
        Get
            If _cloneCommand Is Nothing Then _cloneCommand = New DelegateCommand(
                                             Sub() _drawingBoard.Clone(),
                                             Function() _drawingBoard.CanCopy)
            Return _cloneCommand
        End Get
    End Property

    Public ReadOnly Property EditSelectAllCommand() As ICommand
        Get
            If _selectAllCommand Is Nothing Then _selectAllCommand = New DelegateCommand(
                                             Sub() _drawingBoard.SelectAll(),
                                             Function() _drawingBoard.CanSelectAll)
            Return _selectAllCommand
        End Get
    End Property

    Public ReadOnly Property EditRevSelectedCommand() As ICommand
        Get
            ' Inverse selection shares the CanSelectAll test with Select All.
            If _revSelectedCommand Is Nothing Then _revSelectedCommand = New DelegateCommand(
                                             Sub() _drawingBoard.Inverse(),
                                             Function() _drawingBoard.CanSelectAll)
            Return _revSelectedCommand
        End Get
    End Property

    Public ReadOnly Property EditUnSelectedCommand() As ICommand
        Get
            If _unSelectedCommand Is Nothing Then _unSelectedCommand = New DelegateCommand(
                                              Sub() _drawingBoard.DeSelectAll(),
                                              Function() _drawingBoard.CanDeSelectAll)
            Return _unSelectedCommand
        End Get
    End Property

    Public ReadOnly Property EditDeleteCommand() As ICommand
        Get
            If _deleteCommand Is Nothing Then _deleteCommand = New DelegateCommand(
                                             Sub() _drawingBoard.Del(),
                                             Function() _drawingBoard.CanDel)
            Return _deleteCommand
        End Get
    End Property

    Public ReadOnly Property EditClearCommand() As ICommand
        Get
            If _clearCommand Is Nothing Then
                _clearCommand = New DelegateCommand(
                    Sub()
                        ' The tool is recorded after the first Clear, so the tool restored at the
                        ' end is the one current at that moment.
                        _drawingBoard.Clear()

                        ' 记录工具
                        Dim et As ToolType = _drawingBoard.CurrentTool

                        ' The switch to Pen goes through SetDrawingTool, while the restore below
                        ' assigns CurrentTool on the board directly, so SetDrawingTool's extra
                        ' steps run only for the switch to Pen.
                        SetDrawingTool(ToolType.Pen, False)

                        ' 再次执行，清空内容是防止clear调用消息框导致橡皮挤出
                        _drawingBoard.Clear()

                        ' 清空之后将工具改回去
                        _drawingBoard.CurrentTool = et
                    End Sub,
                    Function() True)
            End If
            Return _clearCommand
        End Get
    End Property

    Public ReadOnly Property EditGroupCommand() As ICommand
        Get
            If _groupCommand Is Nothing Then _groupCommand = New DelegateCommand(
                                              Sub() _drawingBoard.Group(),
                                              Function() _drawingBoard.CanGroup)
            Return _groupCommand
        End Get
    End Property

    Public ReadOnly Property EditUnGroupCommand() As ICommand
        Get
            If _ungroupCommand Is Nothing Then _ungroupCommand = New DelegateCommand(
                                              Sub() _drawingBoard.Ungroup(),
                                              Function() _drawingBoard.CanUnGroup)
            Return _ungroupCommand
        End Get
    End Property

    Public ReadOnly Property EditLockCommand() As ICommand
        Get
            If _lockCommand Is Nothing Then _lockCommand = New DelegateCommand(
                                             Sub() _drawingBoard.Lock(),
                                             Function() _drawingBoard.CanLock)
            Return _lockCommand
        End Get
    End Property

    Public ReadOnly Property EditUnLockCommand() As ICommand
        Get
            If _unlockCommand Is Nothing Then _unlockCommand = New DelegateCommand(
                                             Sub() _drawingBoard.Unlock(),
                                             Function() _drawingBoard.CanUnLock)
            Return _unlockCommand
        End Get
    End Property

    Public ReadOnly Property EditMirrorLeftCommand() As ICommand
        Get
            ' The four mirror commands differ only in the MirrorDirection they pass. All of them
            ' are enabled by CanMirror.
            If _mirrorLeftCommand Is Nothing Then _mirrorLeftCommand = New DelegateCommand(
                                              Sub() _drawingBoard.Mirror(MirrorDirection.Left),
                                              Function() _drawingBoard.CanMirror)
            Return _mirrorLeftCommand
        End Get
    End Property

    Public ReadOnly Property EditMirrorRightCommand() As ICommand
        Get
            If _mirrorRightCommand Is Nothing Then _mirrorRightCommand = New DelegateCommand(
                                              Sub() _drawingBoard.Mirror(MirrorDirection.Right),
                                              Function() _drawingBoard.CanMirror)
            Return _mirrorRightCommand
        End Get
    End Property

    Public ReadOnly Property EditMirrorAboveCommand() As ICommand
        Get
            If _mirrorAboveCommand Is Nothing Then _mirrorAboveCommand = New DelegateCommand(
                                              Sub() _drawingBoard.Mirror(MirrorDirection.Top),
                                              Function() _drawingBoard.CanMirror)
            Return _mirrorAboveCommand
        End Get
    End Property

    Public ReadOnly Property EditMirrorBelowCommand() As ICommand
        Get
            If _mirrorBelowCommand Is Nothing Then _mirrorBelowCommand = New DelegateCommand(
                                              Sub() _drawingBoard.Mirror(MirrorDirection.Bottom),
                                              Function() _drawingBoard.CanMirror)
            Return _mirrorBelowCommand
        End Get
    End Property

    Public ReadOnly Property EditVertexCommand() As ICommand
        Get
            If _vertexCommand Is Nothing Then _vertexCommand = New DelegateCommand(
                                             Sub() _drawingBoard.EditShape(),
                                             Function() _drawingBoard.CanEditShape)
            Return _vertexCommand
        End Get
    End Property

    Public ReadOnly Property EditTextCommand() As ICommand
        Get
            If _editTextCommand Is Nothing Then _editTextCommand = New DelegateCommand(
                                             Sub() _drawingBoard.EditText(),
                                             Function() _drawingBoard.CanEditText)
            Return _editTextCommand
        End Get
    End Property

    Public ReadOnly Property EditBringToFrontCommand() As ICommand
        Get
            ' Bring to Front, Send to Back, Bring to Top and Send to Bottom are all enabled by the
            ' board's CanLock test.
            If _bringToFrontCommand Is Nothing Then _bringToFrontCommand = New DelegateCommand(
                                            Sub() _drawingBoard.BringToFront(),
                                            Function() _drawingBoard.CanLock)
            Return _bringToFrontCommand
        End Get
    End Property

    Public ReadOnly Property EditSendToBackCommand() As ICommand
        Get
            If _sendToBackCommand Is Nothing Then _sendToBackCommand = New DelegateCommand(
                                               Sub() _drawingBoard.SendToBack(),
                                               Function() _drawingBoard.CanLock)
            Return _sendToBackCommand
        End Get
    End Property

    Public ReadOnly Property EditBringToTopCommand() As ICommand
        Get
            If _bringToTopCommand Is Nothing Then _bringToTopCommand = New DelegateCommand(
                                               Sub() _drawingBoard.BringToTop(),
                                               Function() _drawingBoard.CanLock)
            Return _bringToTopCommand
        End Get
    End Property

    Public ReadOnly Property EditSendToBottomCommand() As ICommand
        Get
            If _sendToBottomCommand Is Nothing Then _sendToBottomCommand = New DelegateCommand(
                                               Sub() _drawingBoard.SendToBottom(),
                                               Function() _drawingBoard.CanLock)
            Return _sendToBottomCommand
        End Get
    End Property

    Public ReadOnly Property EditRenderNormalCommand() As ICommand
        Get
            ' Normal, Icon and Hidden rendering each pass their ElementShowKind to EditRender and
            ' have their own CanRender test.
            If _renderNormalCommand Is Nothing Then _renderNormalCommand = New DelegateCommand(
                                              Sub() _drawingBoard.EditRender(ElementShowKind.Normal),
                                              Function() _drawingBoard.CanRenderNormal)
            Return _renderNormalCommand
        End Get
    End Property

    Public ReadOnly Property EditRenderAsIconCommand() As ICommand
        Get
            If _renderAsIconCommand Is Nothing Then _renderAsIconCommand = New DelegateCommand(
                                              Sub() _drawingBoard.EditRender(ElementShowKind.Icon),
                                              Function() _drawingBoard.CanRenderAsIcon)
            Return _renderAsIconCommand
        End Get
    End Property

    Public ReadOnly Property EditRenderHiddenCommand() As ICommand
        Get
            If _renderHiddenCommand Is Nothing Then _renderHiddenCommand = New DelegateCommand(
                                              Sub() _drawingBoard.EditRender(ElementShowKind.Hidden),
                                              Function() _drawingBoard.CanRenderHidden)
            Return _renderHiddenCommand
        End Get
    End Property

    Public ReadOnly Property EditLinkedSoundCommand() As ICommand
        Get
            ' Enabled only when a current paper exists and exactly one element is selected. For
            ' example, CountSelections of 2 disables it, and a missing paper gives False without
            ' reading CountSelections.
            If _linkedSoundCommand Is Nothing Then
                _linkedSoundCommand = New DelegateCommand(
                    Sub()
                    End Sub,
                    Function() If(_drawingBoard.DrawingPapers.CurrentPaper Is Nothing, False, _drawingBoard.DrawingPapers.CurrentPaper.CountSelections = 1))
            End If
            Return _linkedSoundCommand
        End Get
    End Property

    Public ReadOnly Property EditLinkedHyperLinkCommand() As ICommand
        Get
            If _linkedHyperLinkCommand Is Nothing Then
                _linkedHyperLinkCommand = New DelegateCommand(
                    Sub()
                    End Sub,
                    Function() If(_drawingBoard.DrawingPapers.CurrentPaper Is Nothing, False, _drawingBoard.DrawingPapers.CurrentPaper.CountSelections = 1))
            End If
            Return _linkedHyperLinkCommand
        End Get
    End Property

    Public ReadOnly Property EditPlaybackNORefCommand() As ICommand
        Get
            If _playbackNoRefCommand Is Nothing Then
                _playbackNoRefCommand = New DelegateCommand(
                    Sub()
                    End Sub)
            End If
            Return _playbackNoRefCommand
        End Get
    End Property

    Public ReadOnly Property EditPlaybackWithRefCommand() As ICommand
        Get
            If _playbackWithRefCommand Is Nothing Then
                _playbackWithRefCommand = New DelegateCommand(
                    Sub()
                    End Sub)
            End If
            Return _playbackWithRefCommand
        End Get
    End Property

    Public ReadOnly Property EditPlaybackPageCommand() As ICommand
        Get
            If _playbackPageCommand Is Nothing Then
                _playbackPageCommand = New DelegateCommand(
                    Sub()
                    End Sub)
            End If
            Return _playbackPageCommand
        End Get
    End Property

    Public ReadOnly Property EditSaveAsImageFileCommand() As ICommand
        Get
            ' Exporting the selection as an image is enabled by the same CanCopy test as Copy.
            If _saveAsImageFileCommand Is Nothing Then _saveAsImageFileCommand = New DelegateCommand(
                                                Sub() ExportSelection(),
                                                Function() _drawingBoard.CanCopy)
            Return _saveAsImageFileCommand
        End Get
    End Property

#End Region

#Region "插入菜单命令"

    Public ReadOnly Property InsertCommand() As ICommand
        Get
            ' Argument 0 opens the dialog with the combined filter of every supported type,
            ' including .cbf and .ctt.
            If _insertCommand Is Nothing Then _insertCommand = New DelegateCommand(Sub() OpenFileForInsert(0))
            Return _insertCommand
        End Get
    End Property

    Public ReadOnly Property InsertElementCommand() As ICommand
        Get
            If _insertElementCommand Is Nothing Then
                _insertElementCommand = New DelegateCommand(
                    Sub()
                    End Sub)
            End If
            Return _insertElementCommand
        End Get
    End Property

    Public ReadOnly Property InsertImageCommand() As ICommand
        Get
            ' Arguments 1, 2 and 3 limit the dialog to pictures, audio or video respectively, as
            ' mapped in OpenFileForInsert.
            If _insertImageCommand Is Nothing Then _insertImageCommand = New DelegateCommand(Sub() OpenFileForInsert(1))
            Return _insertImageCommand
        End Get
    End Property

    Public ReadOnly Property InsertAudioCommand() As ICommand
        Get
            If _insertAudioCommand Is Nothing Then _insertAudioCommand = New DelegateCommand(Sub() OpenFileForInsert(2))
            Return _insertAudioCommand
        End Get
    End Property

    Public ReadOnly Property InsertVideoCommand() As ICommand
        Get
            If _insertVideoCommand Is Nothing Then _insertVideoCommand = New DelegateCommand(Sub() OpenFileForInsert(3))
            Return _insertVideoCommand
        End Get
    End Property

    Public ReadOnly Property InsertOtherCommand() As ICommand
        Get
            ' The null-conditional call does nothing while _drawingBoard is Nothing, unlike the
            ' other commands here, which call the board directly.
            If _insertOtherCommand Is Nothing Then _insertOtherCommand = New DelegateCommand(Sub() _drawingBoard?.InsertOther())
            Return _insertOtherCommand
        End Get
    End Property
#End Region

End Class
