' Holds the single main view model that creates, opens, appends, saves and closes drawing
' packages, and exports pages to office, PDF and image files. The close, open, new and cloud-read
' actions go through ConfirmUnsavedThen, which may run SaveFile first and continue with the
' pending action only after a successful save. Long opens, saves and exports are handed to small
' state or worker objects, and their methods run as the worker of a wait dialog that closes when
' the worker finishes. Multi-page office and PDF exports first write every page as an image into a
' temporary folder, and then one writer function packs those images into the target file.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports Evdenex.DrawingInterface
Imports Evdenex.Ex
Imports Evdenex.Ex.Commands

Partial Friend NotInheritable Class MainViewModel
    Inherits ViewModelBase

    Private _commandMap As Dictionary(Of String, ICommand)
    ''' <summary>
    ''' An empty name means the document has no file path yet, so SaveFile asks for one with a save
    ''' dialog instead of overwriting a file.
    ''' </summary>
    Private _fileName As String = String.Empty
    Private _newFileCommand As DelegateCommand
    Private _openFileCommand As DelegateCommand
    Private _closeFileCommand As DelegateCommand
    Private _saveCommand As DelegateCommand
    Private _saveAsCommand As DelegateCommand
    Private _importCommand As DelegateCommand
    Private _readInCommand As DelegateCommand
    Private _exportCommand As DelegateCommand
    Private _printCommand As DelegateCommand
    Private _fileInfoCommand As DelegateCommand
    Private _undoCommand As DelegateCommand
    Private _exitCommand As DelegateCommand
    Private _redoCommand As DelegateCommand
    Private _copyCommand As DelegateCommand
    Private _cutCommand As DelegateCommand
    Private _pasteCommand As DelegateCommand
    Private _cloneCommand As DelegateCommand
    Private _selectAllCommand As DelegateCommand
    Private _revSelectedCommand As DelegateCommand
    Private _unSelectedCommand As DelegateCommand
    Private _deleteCommand As DelegateCommand
    Private _clearCommand As DelegateCommand
    Private _groupCommand As DelegateCommand
    Private _ungroupCommand As DelegateCommand
    Private _lockCommand As DelegateCommand
    Private _unlockCommand As DelegateCommand
    Private _bringToFrontCommand As DelegateCommand
    Private _sendToBackCommand As DelegateCommand
    Private _bringToTopCommand As DelegateCommand
    Private _sendToBottomCommand As DelegateCommand
    Private _saveAsImageFileCommand As DelegateCommand
    Private _mirrorLeftCommand As DelegateCommand
    Private _mirrorRightCommand As DelegateCommand
    Private _mirrorAboveCommand As DelegateCommand
    Private _mirrorBelowCommand As DelegateCommand
    Private _vertexCommand As DelegateCommand
    Private _editTextCommand As DelegateCommand
    Private _renderNormalCommand As DelegateCommand
    Private _renderAsIconCommand As DelegateCommand
    Private _renderHiddenCommand As DelegateCommand
    Private _linkedSoundCommand As DelegateCommand
    Private _linkedHyperLinkCommand As DelegateCommand
    Private _playbackNoRefCommand As DelegateCommand
    Private _playbackWithRefCommand As DelegateCommand
    Private _playbackPageCommand As DelegateCommand
    Private _insertCommand As DelegateCommand
    Private _insertElementCommand As DelegateCommand
    Private _insertImageCommand As DelegateCommand
    Private _insertAudioCommand As DelegateCommand
    Private _insertVideoCommand As DelegateCommand
    Private _insertOtherCommand As DelegateCommand
    Private _slideshowCommand As DelegateCommand
    Private _dualScreenSlideshowCommand As DelegateCommand
    Private _homeworkPublishSettingCommand As DelegateCommand
    Private _helpContentCommand As DelegateCommand
    Private _aboutCommand As DelegateCommand
    Private _updateCheckCommand As DelegateCommand
    Private _downloadCenterCommand As DelegateCommand
    Private _annotationToOfficeCommand As DelegateCommand
    ''' <summary>
    ''' Holds a dual screen mode setting kept while a slideshow runs.
    ''' </summary>
    Private _dualScreenModeBeforeSlideshow As Boolean
    Private _drawingHost As AppContext
    Private _drawingBoard As IDrawingBoard
    Private _waterMark As String
    Private _selectedPages As List(Of Integer)
    Private _pageAddCommand As DelegateCommand(Of PaperBackground)
    Private _isBusy As Boolean = False
    Private _pageRemoveCommand As DelegateCommand(Of Integer)
    Private _pagePreviousCommand As DelegateCommand
    Private _pageNextCommand As DelegateCommand
    Private _waitDialog As Technewlogic.WpfDialogManagement.Contracts.IWaitDialog
    ''' <summary>
    ''' Page-select mode and the page index before it started are kept together; ExportItems turns
    ''' the mode off before it starts its export.
    ''' </summary>
    Private _inPageSelectMode As Boolean = False
    Private _pageIndexBeforeSelect As Integer = 0
    Private _removeItemsCmd As DelegateCommand(Of Object)
    Private _exportItemsCmd As DelegateCommand(Of Object)
    Private _setCurrentToolCommand As DelegateCommand(Of String)
    Private _zoomInCommand As DelegateCommand
    Private _zoomOutCommand As DelegateCommand
    Private _zoom100Command As DelegateCommand
    Private _zoomToFillCommand As DelegateCommand
    Private _zoomToFitCommand As DelegateCommand
    Private _setBackgroundCommand As DelegateCommand(Of String)
    Private _applyBackgroundCommand As DelegateCommand(Of PaperBackground)
    Private _moreBackgroundCmd As DelegateCommand(Of Object)
    Private _setTextureBrushCommand As DelegateCommand(Of String)
    Private _moreTextureCmd As DelegateCommand(Of Object)
    Private _setStampCommand As DelegateCommand(Of String)
    Private _moreStampCmd As DelegateCommand(Of Object)
    Private _openUtilitiesCommand As DelegateCommand(Of String)
    Private _password As String = String.Empty
    Private _isRecorderActive As Boolean = False
    Private _isReadOnly As Boolean = False
    Private _dualScreenMode As Boolean = False
    Private _dualScreenAllowed As Boolean = False
    Private _isOnPrimaryScreen As Boolean = True
    Private _toggleDualScreenModeCommand As ICommand
    ''' <summary>
    ''' Created together with the view model, so the cloud service exists before any cloud command
    ''' runs.
    ''' </summary>
    Private _cloudService As New CloudService()
    Private _cloudStorageCommand As DelegateCommand
    Private _cloudDownloadCommand As DelegateCommand

    'Define single instance properties
    Private Shared _instance As MainViewModel = Nothing
    ''' <summary>
    ''' Shared, like the instance, so its value is the same however the view model is reached.
    ''' </summary>
    Private Shared _isInserting As Boolean = False

#Region " Constructors "
    'Private Constructor
    Private Sub New()
        'Confirm there are no instances constructed previously
        If _instance IsNot Nothing Then
            ' A second construction is refused, so every caller shares the one instance that
            ' Current hands out.
            Throw New InvalidOperationException(StringDecoder.GetString(-2143493710))
        Else : _instance = Me
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Creates the instance on first read. The constructor stores itself in _instance, so the
    ''' assignment here and the check in New refer to the same object.
    ''' </summary>
    Public Shared ReadOnly Property Current As MainViewModel
        Get
            If _instance Is Nothing Then _instance = New MainViewModel
            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' An empty path does nothing at all, and onComplete is not called in that case. Otherwise the
    ''' current document is closed first with no unsaved-changes prompt, because callers such as
    ''' OpenFile have already asked.
    ''' </summary>
    Public Sub FileOpen(filePath As String, onComplete As Action)
        Dim state As New OpenFileState
        state.Owner = Me
        state.FilePath = filePath
        state.OnComplete = onComplete

        If state.FilePath.Length > 0 Then
            ExitDocument()

            ' Notifications built from the board's Apps result for the new path are shown before
            ' the package itself is loaded.
            NotificationWindow.ShowNotificationsFromText(_drawingBoard.Apps(state.FilePath), True)

            Dim wd = MainController2.GetInstance().GetDialogManager().CreateWaitDialog(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493787)), Technewlogic.WpfDialogManagement.DialogMode.None)
            wd.BackgroundCover = System.Windows.Media.Brushes.LightGray
            wd.CloseWhenWorkerFinished = True
            ' The package is opened in OpenFileState.OpenPackage, which runs as the wait dialog's
            ' worker; the state object carries the path, this view model and the completion
            ' action.
            wd.WorkerReady = AddressOf state.OpenPackage

            ' The delegate handed to Show only sleeps for one second. The real loading work is the
            ' WorkerReady method set above.
            wd.Show(Sub() System.Threading.Thread.Sleep(1000))
        End If

    End Sub

    ''' <summary>
    ''' Reading a cloud file counts as replacing the document, so the user is asked about unsaved
    ''' work before CloudReadState opens the file.
    ''' </summary>
    Public Sub ReadCloudFile(filePath As String)
        Dim state As New CloudReadState
        state.Owner = Me
        state.FilePath = filePath
        ConfirmUnsavedThen(AddressOf state.OpenFileAndReset)
    End Sub

    ''' <summary>
    ''' Adds a package to the open document without closing it (FileOpenPackage is called with
    ''' False). An empty path or a missing file is silently ignored, and filePath must not be
    ''' Nothing because its Length is read.
    ''' </summary>
    Public Sub FileAppend(filePath As String)
        If filePath.Length > 0 Then
            If System.IO.File.Exists(filePath) Then
                Try
                    _drawingBoard.FileOpenPackage(filePath, False)
                Catch
                    ' Any failure while opening is reduced to a fixed localized message; the
                    ' exception itself is not shown or rethrown.
                    MainController2.GetInstance().ShowMessage(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493751)), String.Empty)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The setter is private, so only the save, new and open paths in this class change the name
    ''' that SaveFile checks.
    ''' </summary>
    Public Property FileName As String
        Get
            Return _fileName
        End Get
        Private Set(value As String)
            _fileName = value
        End Set
    End Property

    ''' <summary>
    ''' The prompt appears only when the app is not closing and ActionRunner.GetInstance().IsRunningCommand() returns
    ''' False; otherwise the action runs at once, and a Nothing action is skipped. If the dialog
    ''' returns anything other than Yes or No, the action never runs.
    ''' </summary>
    Friend Sub ConfirmUnsavedThen(action As Action)

        ' When the app is closing or a command is running, no dialog appears and the action runs
        ' directly.
        If AppState.IsClosing = False AndAlso ActionRunner.GetInstance().IsRunningCommand() = False Then
            ' Closes all other dialogs of this process first, so the confirm dialog is not hidden
            ' behind or mixed with another open dialog.
            DialogCloser.CloseAllDialogs(Process.GetCurrentProcess())
            Dim dlg As New ConfirmDialog
            dlg.ShowDialog()
            Select Case dlg.GetResult()
                Case MessageBoxResult.Yes
                    ' The checkbox state is stored in AppState.RemoveEmptyPagesOnSave, which SaveFile reads
                    ' to decide whether empty pages are removed before saving.
                    AppState.RemoveEmptyPagesOnSave = dlg.GetIsChecked()
                    SaveFile(action)
                Case MessageBoxResult.No
                    action()
            End Select

        Else
            If action IsNot Nothing Then action()
        End If
    End Sub

    ''' <summary>
    ''' Closing ends the board's document and resets the file name, so the next save asks for a path
    ''' again.
    ''' </summary>
    Private Sub CloseFile()
        ConfirmUnsavedThen(Sub()
                               ExitDocument()
                               ResetFileName()
                           End Sub)
    End Sub

    Friend Sub SaveToDefaultPath()
        ' Writes to a fixed file name inside the board's LanuchPath, with no dialog and no
        ' unsaved-changes check.
        _drawingBoard.FileSave(System.IO.Path.Combine(_drawingBoard.LanuchPath, StringDecoder.GetString(-2143493881)), Nothing, False)
    End Sub

    Private Sub Save()
        SaveFile(Nothing)
    End Sub

    Private Sub SaveFile(onSaved As Action)
        Dim state As New SaveState
        state.Owner = Me
        state.OnSaved = onSaved
        state.FilePathToSave = String.Empty

        ' Without a current file name the user picks a target. If that dialog is cancelled,
        ' FilePathToSave stays empty, so nothing is saved and onSaved does not run.
        If FileName.Length = 0 Then
            Dim sfn As New Microsoft.Win32.SaveFileDialog
            sfn.AddExtension = True
            sfn.DefaultExt = AppState.DefaultPath
            ' The filter is formatted from AppState.DefaultPath and AppState.CurrentPath, and
            ' DefaultPath is also used as the default extension.
            sfn.Filter = String.Format(StringDecoder.GetString(-2143493866), AppState.DefaultPath, AppState.CurrentPath)
            sfn.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            sfn.RestoreDirectory = True

            If sfn.ShowDialog(MainController2.GetInstance().GetMainWindow()) = True Then state.FilePathToSave = sfn.FileName
        Else
            state.FilePathToSave = FileName
        End If

        If state.FilePathToSave.Length > 0 Then
            ' On the home screen the save runs in SaveState.SaveAndNotify as a wait-dialog worker,
            ' and this method returns at once. The direct save below, its error message and the
            ' onSaved call here are then skipped, and the state object carries onSaved to the
            ' worker.
            If MainController2.GetInstance().GetMode() = DisplayMode.HomeScreen Then
                Dim wd = MainController2.GetInstance().GetDialogManager().CreateWaitDialog(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493434)), Technewlogic.WpfDialogManagement.DialogMode.None)
                wd.CloseWhenWorkerFinished = True
                wd.WorkerReady = AddressOf state.SaveAndNotify
                wd.Show(Sub() System.Threading.Thread.Sleep(2000))
                Exit Sub
            End If

            Try
                If AppState.RemoveEmptyPagesOnSave Then RemoveEmptyPages()
                ' Only the pages returned by GetSelectedPages are written, and FileName is updated
                ' only after the write returns without an exception.
                _drawingBoard.FileSavePackage(state.FilePathToSave, GetSelectedPages(), False)
                FileName = state.FilePathToSave
                NotificationWindow.ShowNotificationsFromText(_drawingBoard.Apps(Nothing), False)
            Catch ex As Exception
                ' A failed save is shown, and the pending action (open, close, exit) does not run,
                ' so the unsaved work stays open.
                MainController2.GetInstance().ShowMessage(ex.Message, UiHelpers.GetResourceString(StringDecoder.GetString(-2143494047)))
                Exit Sub
            End Try

            ' Runs only after the save above succeeded.
            If state.OnSaved IsNot Nothing Then state.OnSaved.Invoke()
        End If
    End Sub

    Private Sub ExitDocument()
        ' Safe to call before a board is attached; with no board it does nothing.
        If _drawingBoard IsNot Nothing Then _drawingBoard.FileExit()
    End Sub

    ''' <summary>
    ''' Asks about unsaved work first. A cancelled open dialog leaves the name empty, so FileOpen
    ''' does nothing and the old document has not been closed.
    ''' </summary>
    Private Sub OpenFile()
        ConfirmUnsavedThen(Sub()
                               Dim OpenFileName As String = String.Empty

                               Dim ofn As New Microsoft.Win32.OpenFileDialog
                               ofn.DefaultExt = AppState.DefaultPath
                               ofn.Filter = String.Format(StringDecoder.GetString(-2143494668), AppState.DefaultPath, AppState.CurrentPath)
                               ofn.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                               ofn.RestoreDirectory = True

                               If ofn.ShowDialog(MainController2.GetInstance().GetMainWindow()) = True Then OpenFileName = ofn.FileName

                               FileOpen(OpenFileName, Nothing)
                               ' Runs after FileOpen, so bound commands re-check whether they can
                               ' execute for the newly loaded document.
                               RaiseCommandsCanExecuteChanged()
                           End Sub)
    End Sub

    ''' <summary>
    ''' A new document gets one page at once through PageAddCommand with a Nothing background.
    ''' Clearing FileName makes the first save ask for a path.
    ''' </summary>
    Private Sub NewFile()
        ConfirmUnsavedThen(Sub()
                               ExitDocument()

                               _drawingBoard.FileNew()
                               PageAddCommand.Execute(Nothing)
                               FileName = String.Empty
                           End Sub)
    End Sub

    ''' <summary>
    ''' Saves a copy through SaveAsWorker.TrySave in a wait dialog. It does not ask about unsaved
    ''' work and does not change FileName.
    ''' </summary>
    Private Sub SaveTemplate()
        Dim state As New SaveAsWorker
        state.Owner = Me
        state.SavePath = String.Empty

        Dim sfn As New Microsoft.Win32.SaveFileDialog
        sfn.DefaultExt = StringDecoder.GetString(-2143493405)
        sfn.Filter = StringDecoder.GetString(-2143493394)
        sfn.FilterIndex = 0
        sfn.InitialDirectory = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Desktop)

        If sfn.ShowDialog(MainController2.GetInstance().GetMainWindow()) = True Then
            state.SavePath = sfn.FileName
            If state.SavePath.Length > 0 Then
                Dim wd = MainController2.GetInstance().GetDialogManager().CreateWaitDialog(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493621)), Technewlogic.WpfDialogManagement.DialogMode.None)
                wd.CloseWhenWorkerFinished = True
                wd.WorkerReady = AddressOf state.TrySave

                wd.Show(Sub() System.Threading.Thread.Sleep(2000))
            End If
        End If
    End Sub

#Region "Office专用导出"

    ''' <summary>
    ''' Chooses how to write by the lowercased extension, so upper- and lower-case file names are
    ''' handled alike. Two extensions save the native package directly, with the last argument True.
    ''' Every other extension goes through per-page images. An unknown extension exports the images
    ''' and then returns False without a message.
    ''' </summary>
    Friend Function SaveByExtension(filePath As String) As Boolean
        Dim dir As String = System.IO.Path.GetDirectoryName(filePath)
        Dim nameWithoutExtension As String = System.IO.Path.GetFileNameWithoutExtension(filePath)
        Dim extension As String = System.IO.Path.GetExtension(filePath).ToLower
        Dim tempFolder As String = Nothing
        Try
            If extension = StringDecoder.GetString(-2143488826) OrElse extension = StringDecoder.GetString(-2143493592) Then
                _drawingBoard.FileSavePackage(filePath, Nothing, True)
                NotificationWindow.ShowNotificationsFromText(_drawingBoard.Apps(Nothing), False)
                Return True
            End If

            Dim list = New ArrayList
            Dim imageFormat As String = StringDecoder.GetString(-2143488172)
            tempFolder = Path.Combine(System.IO.Path.GetTempPath, System.IO.Path.GetRandomFileName())
            If Not Directory.Exists(tempFolder) Then Directory.CreateDirectory(tempFolder)

            ' Page numbers are zero-padded to the digit count of the page total, so the files sort
            ' in page order. With 12 pages digitCount is 2, giving name01 … name12, and name02
            ' sorts before name10. With no pages the loop does not run and the writers get an
            ' empty array.
            Dim digitCount As Integer = _drawingBoard.DrawingPapers.PaperCount.ToString.Length
            For i As Integer = 0 To _drawingBoard.DrawingPapers.PaperCount - 1
                ' imageFormat serves both as the format argument of ExportPage and as the file
                ' suffix, so the image names match the format written.
                Dim fullName As String = System.IO.Path.Combine(tempFolder, nameWithoutExtension + CStr(i + 1).PadLeft(digitCount, "0"c) + imageFormat)
                _drawingBoard.ExportPage(i, imageFormat, fullName)
                list.Add(fullName)
            Next

            Dim result = False
            ' ArrayList.ToArray with GetType(String) gives a typed String array, which the writer
            ' functions take.
            Dim splitImages As String() = DirectCast(list.ToArray(GetType(String)), String())
            Select Case extension
                Case StringDecoder.GetString(-2143493577)
                    result = WriteWordDocument(splitImages, filePath)
                Case StringDecoder.GetString(-2143493181)
                    result = WritePresentation(splitImages, filePath)
                Case StringDecoder.GetString(-2143493169)
                    result = WriteSpreadsheet(splitImages, filePath)
                Case StringDecoder.GetString(-2143492206)
                    result = WritePdfDocument(splitImages, filePath)
                Case StringDecoder.GetString(-2143493405)
                    result = ExportWordFile(splitImages, filePath)
                Case StringDecoder.GetString(-2143493157), StringDecoder.GetString(-2143493146), StringDecoder.GetString(-2143493139)
                    result = ExportPowerPointFile(splitImages, filePath)
            End Select
            ' Exceptions thrown by any writer end up in the Catch below, which shows the message
            ' and returns False. This is why the Write functions themselves can always return
            ' True.
            Return result
        Catch ex As Exception
            MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
            Return False
        Finally
            ' The temporary folder is deleted also when a page export or the writing throws. A
            ' failure to delete it is ignored, so it never changes the returned result.
            Try
                If Directory.Exists(tempFolder) Then Directory.Delete(tempFolder, True)
            Catch
            End Try
        End Try

    End Function

    ''' <summary>
    ''' Page size comes from AppState.WindowRect rather than from the images. A False result from
    ''' the OfficeWord helper is shown as a fixed localized message and passed on.
    ''' </summary>
    Private Function ExportWordFile(imageFiles As String(), filePath As String) As Boolean
        Dim size As System.Windows.Rect = AppState.WindowRect
        Dim result As Boolean = Evdenex.OfficeAnnotation.OfficeWord.ToFile(size.Width, size.Height, imageFiles, filePath)
        If result = False Then MainController2.GetInstance().ShowMessage(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493128)), String.Empty)
        Return result
    End Function

    ''' <summary>
    ''' Same pattern as ExportWordFile, using the OfficePPT helper and its own failure message.
    ''' </summary>
    Private Function ExportPowerPointFile(ByVal imageFiles As String(), ByVal filePath As String) As Boolean
        Dim size As System.Windows.Rect = AppState.WindowRect
        Dim result As Boolean = Evdenex.OfficeAnnotation.OfficePPT.ToFile(size.Width, size.Height, imageFiles, filePath)
        If result = False Then MainController2.GetInstance().ShowMessage(UiHelpers.GetResourceString(StringDecoder.GetString(-2143493211)), String.Empty)
        Return result
    End Function

    ''' <summary>
    ''' Any existing file is deleted first, so the new document never merges with an old one. Each
    ''' image fills the whole page at 0,0 at window size.
    ''' </summary>
    Private Function WriteWordDocument(imageFiles As String(), filePath As String) As Boolean
        Dim size As System.Windows.Rect = AppState.WindowRect

        If System.IO.File.Exists(filePath) Then System.IO.File.Delete(filePath)
        Using co = OpenXMLDocument.WordDocumentHelper.CreateDocument(filePath, CUInt(size.Width), CUInt(size.Height))
            For i As Integer = 0 To imageFiles.Count - 1
                OpenXMLDocument.WordDocumentHelper.AddImage(co, imageFiles(i), 0, 0, CLng(size.Width), CLng(size.Height))
                ' A page break is appended between images but not after the last one, so N images
                ' give exactly N pages and no trailing blank page.
                If i <> imageFiles.Count - 1 Then OpenXMLDocument.WordDocumentHelper.AppendPage(co)
            Next
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Mirrors WriteWordDocument with slides: each image fills the last slide, and a new slide is
    ''' appended only when more images follow.
    ''' </summary>
    Private Function WritePresentation(imageFiles As String(), filePath As String) As Boolean
        Dim size As System.Windows.Rect = AppState.WindowRect

        If System.IO.File.Exists(filePath) Then System.IO.File.Delete(filePath)
        Using co = OpenXMLDocument.PresentationDocumentHelper.CreateDocument(filePath, CInt(size.Width), CInt(size.Height))
            For i As Integer = 0 To imageFiles.Count - 1
                OpenXMLDocument.PresentationDocumentHelper.AddImageToLastSlide(co, imageFiles(i), 0, 0, CLng(size.Width), CLng(size.Height))
                If i <> imageFiles.Count - 1 Then OpenXMLDocument.PresentationDocumentHelper.AppendSlide(co)
            Next
        End Using

        Return True
    End Function

    ''' <summary>
    ''' The workbook is created without a size. Each image is placed at 0,0 at window size on the
    ''' last sheet, and a sheet is appended between images only.
    ''' </summary>
    Private Function WriteSpreadsheet(imageFiles As String(), filePath As String) As Boolean
        Dim size As System.Windows.Rect = AppState.WindowRect
        If System.IO.File.Exists(filePath) Then System.IO.File.Delete(filePath)
        Using co = OpenXMLDocument.SheetDocumentHelper.CreateDocument(filePath)
            For i As Integer = 0 To imageFiles.Count - 1
                OpenXMLDocument.SheetDocumentHelper.AddImageToLastSheet(co, imageFiles(i), 0, 0, CLng(size.Width), CLng(size.Height))
                If i <> imageFiles.Count - 1 Then OpenXMLDocument.SheetDocumentHelper.AppendSheet(co)
            Next
        End Using
        Return True
    End Function

    ''' <summary>
    ''' The document's default size comes from the window rect, but every page is sized to its own
    ''' image, so pages of different sizes keep their proportions.
    ''' </summary>
    Private Function WritePdfDocument(imageFiles As String(), filePath As String) As Boolean
        Dim size As System.Windows.Rect = AppState.WindowRect
        If System.IO.File.Exists(filePath) Then System.IO.File.Delete(filePath)
        Using co = New PdfFileWriter.PdfDocument(size.Width, size.Height, PdfFileWriter.UnitOfMeasure.Point, filePath)
            Dim img As PdfFileWriter.PdfImage
            Dim width As Double
            Dim heigth As Double

            Dim pag As PdfFileWriter.PdfPage

            For i As Integer = 0 To imageFiles.Count - 1
                img = New PdfFileWriter.PdfImage(co, imageFiles(i), Nothing)
                ' Converts pixels to points at 72 per inch using the screen DPI. For example, 960
                ' px at 96 DPI gives 960 * 72 / 96 = 720 points.
                width = CDbl(img.WidthPix * 72 / Evdenex.Ex.ScreenDPI.X)
                heigth = CDbl(img.HeightPix * 72 / Evdenex.Ex.ScreenDPI.Y)

                pag = New PdfFileWriter.PdfPage(co, width, heigth)
                Dim pd As New PdfFileWriter.PdfContents(pag)
                ' The image is drawn from 0,0 at exactly the page size, so it fills the page with
                ' no margin.
                pd.DrawImage(img, 0, 0, width, heigth)
            Next
            ' The PDF is written only after all pages are built, so an exception in the loop
            ' leaves no output from this call.
            co.CreateFile()
        End Using
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Shows a page-selection panel in an OK/Cancel dialog. The state object keeps both the panel
    ''' and this view model, so the OK handler can read which papers were chosen.
    ''' </summary>
    Private Sub ShowCustomDialog()
        Dim state As New PageExportDialogState
        state.Host = Me
        state.SelectionPanel = New PaperSelectionPanel()

        Dim dlg = MainController2.GetInstance().GetDialogManager().CreateCustomContentDialog(state.SelectionPanel, UiHelpers.GetResourceString(StringDecoder.GetString(-2143493295)), Technewlogic.WpfDialogManagement.DialogMode.OkCancel)
        dlg.OkText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143489523))
        dlg.CancelText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143493260))
        ' ExportSelectedPapers runs only when the dialog is confirmed with OK.
        dlg.Ok = AddressOf state.ExportSelectedPapers
        dlg.Show()
    End Sub

    ''' <summary>
    ''' Nothing or an empty page list returns before any dialog is shown.
    ''' </summary>
    Private Sub ExportItems(pageNumbers As Array)
        Dim context As New ExportContext
        context.Owner = Me
        context.PageNumbers = pageNumbers
        Dim worker As ExportPagesWorker = Nothing

        If pageNumbers Is Nothing OrElse pageNumbers.Length = 0 Then Exit Sub
        context.PackagePath = String.Empty

        Dim ofn As New Microsoft.Win32.SaveFileDialog
        ofn.DefaultExt = StringDecoder.GetString(-2143486643)
        ofn.Filter = StringDecoder.GetString(-2143493358)
        ofn.FilterIndex = 0
        ofn.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)

        If ofn.ShowDialog(MainController2.GetInstance().GetMainWindow()) = True Then
            context.PackagePath = ofn.FileName

            If context.PackagePath.Length > 0 Then
                worker = New ExportPagesWorker
                worker.Context = context
                ' Page-select mode is left before the export starts, whether or not the worker
                ' succeeds.
                InPageSelectMode = False
                ' Folder, name prefix and format all come from the chosen path. For example,
                ' C:\out\notes.png gives folder C:\out, prefix notes and format ".png", with the
                ' dot kept as Path.GetExtension returns it.
                worker.OutputFolder = System.IO.Path.GetDirectoryName(worker.Context.PackagePath)
                worker.FileNamePrefix = System.IO.Path.GetFileNameWithoutExtension(worker.Context.PackagePath)
                worker.Format = System.IO.Path.GetExtension(worker.Context.PackagePath)

                Dim wd = MainController2.GetInstance().GetDialogManager().CreateWaitDialog(UiHelpers.GetResourceString(StringDecoder.GetString(-2143490829)), Technewlogic.WpfDialogManagement.DialogMode.None)
                wd.CloseWhenWorkerFinished = True
                wd.WorkerReady = AddressOf worker.RunExport

                wd.Show(Sub() System.Threading.Thread.Sleep(2000))
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Ok dialog is stored in the state before the handler is attached, so
    ''' OnDialogVisibilityChanged can reach the dialog when the preview's hit-test visibility
    ''' changes.
    ''' </summary>
    Private Sub ShowContentDialog()
        Dim state As New ContentDialogState
        Dim preview As New PrintPreviewControl
        state.Dialog = MainController2.GetInstance().GetDialogManager().CreateCustomContentDialog(preview, UiHelpers.GetResourceString(StringDecoder.GetString(-2143490928)), Technewlogic.WpfDialogManagement.DialogMode.Ok)
        state.Dialog.OkText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143490892))
        AddHandler preview.IsHitTestVisibleChanged, AddressOf state.OnDialogVisibilityChanged
        state.Dialog.Show()
    End Sub

    ''' <summary>
    ''' Exports only the board's selected elements. The chosen extension, with its leading dot,
    ''' decides the format passed to ExportSelectedElements.
    ''' </summary>
    Private Sub ExportSelection()
        Dim OpenFileName As String = String.Empty

        Dim ofn As New Microsoft.Win32.SaveFileDialog
        ofn.DefaultExt = StringDecoder.GetString(-2143486643)
        ofn.Filter = StringDecoder.GetString(-2143490996)
        ofn.FilterIndex = 0

        If ofn.ShowDialog(MainController2.GetInstance().GetMainWindow()) = True Then
            OpenFileName = ofn.FileName

            If OpenFileName.Length > 0 Then
                Dim dir As String = System.IO.Path.GetDirectoryName(OpenFileName)
                Dim nameWithoutExtension As String = System.IO.Path.GetFileNameWithoutExtension(OpenFileName)
                Dim extension As String = System.IO.Path.GetExtension(OpenFileName)

                Try
                    ' The information notification is shown only when the export returns normally;
                    ' any exception is shown as its message instead.
                    _drawingBoard.ExportSelectedElements(extension, OpenFileName)
                    MainController2.GetInstance().NotifyWithKind(UiHelpers.GetResourceString(StringDecoder.GetString(-2143491047)), String.Empty, WPFGrowlNotification.NotificationKind.Information)
                Catch ex As Exception
                    MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
                End Try
            End If
        End If
    End Sub

End Class
