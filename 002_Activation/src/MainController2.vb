' Coordinates the application's windows through one lazily created instance: the main drawing
' board window with its page toolbar overlay, a stroke window for CarbonPaper mode, a zero-sized
' key input window, one floating toolbar, an optional carbon window on a secondary screen, and a
' tray icon. Initialize must run first, because it builds the board window and the drawing board
' that almost every other method reads. It then restores or starts a session, replays settings,
' starts autosave, registers hot keys and usually enters CarbonPaper mode. SetMode drives every
' mode change through OnDBNoteTypeChanged, which moves strokes and positions between windows and
' may capture the screen and add a page. Screen captures pass through InvokeWhenUIHided, which
' hides a helper window and, on request, this application's own toolbars around the capture.
Imports System.IO
Imports System.ComponentModel
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Evdenex.Ex
Imports Evdenex.Ex.Commands
Imports Evdenex.DrawingInterface
Imports Evdenex.DrawingLib.Controls
Imports Evdenex.Carbon
Imports Technewlogic.WpfDialogManagement
Imports Technewlogic.WpfDialogManagement.Contracts

Partial Friend NotInheritable Class MainController2
    ''' <summary>
    ''' The single instance, created on the first GetInstance call; handlers that call GetInstance
    ''' all reach this same object.
    ''' </summary>
    Private Shared sDrawingBoardApp As MainController2
    ''' <summary>
    ''' The board window is replaced by CreateDrawingBoardUI, so a reference kept from before
    ''' RecreateDrawingBoardUI points to a closed window.
    ''' </summary>
    Private mDrawingBoardUI As ToolbarWindow
    ''' <summary>
    ''' Created once and moved into the toolbar canvas of each new board window, so its event
    ''' handlers are attached only once.
    ''' </summary>
    Private mDrawingBoardFullScreenHostUI As PageToolbar
    ''' <summary>
    ''' Created on demand when entering CarbonPaper, if it is Nothing or no longer loaded; its Close
    ''' action only hides it, so it is normally reused.
    ''' </summary>
    Private mStrokeWindow As ToolbarWindow2
    ''' <summary>
    ''' Zero-sized window that owns the stroke window and forwards its key presses to it; its
    ''' InkEraser strokes are copied into the stroke window when CarbonPaper is left.
    ''' </summary>
    Private mKeyInputWindow As InkBoardWindow
    Private mDialogManager As DialogManager
    ''' <summary>
    ''' Starts as HomeScreen, so a first SetMode(HomeScreen) does nothing because SetMode ignores a
    ''' change to the current mode.
    ''' </summary>
    Private mDBNoteType As DisplayMode = DisplayMode.HomeScreen
    ''' <summary>
    ''' Chooses the page added when leaving CarbonPaper: Normal adds a screenshot page with the
    ''' copied strokes, Whiteboard adds a white page and Screen adds none.
    ''' </summary>
    Private mDrawingPaperPageAddType As PageAction = PageAction.Normal
    ''' <summary>
    ''' When True, leaving CarbonPaper adds no page and skips the tool reset.
    ''' </summary>
    Private mIsSuppressed As Boolean = False
    ''' <summary>
    ''' Last toolbar position, taken from the stroke window or the overlay's placement; it positions
    ''' the stroke window on entering CarbonPaper and the overlay on returning to HomeScreen.
    ''' </summary>
    Private mMousePosition As Point
    ''' <summary>
    ''' Hot keys are released by DisposeHotKeys, which disposes each one that is not Nothing.
    ''' </summary>
    Private mHotKey_Capture As HotKey = Nothing
    Private mHotKey_CapturePage As HotKey = Nothing
    Private mHotKey_OpenFileCapturePage As HotKey = Nothing
    Private mHotKey_ScreenLock As HotKey = Nothing
    Private mToolManager As ToolManager
    Private mTimer As DispatcherTimer
    ''' <summary>
    ''' True while the dialog manager reports at least one visible dialog; it is set by the
    ''' DialogVisibleChanged handler in CreateDrawingBoardUI.
    ''' </summary>
    Private mIsModal As Boolean
    Private mNotifyIcon As System.Windows.Forms.NotifyIcon
    Private notifyItem_toggleTop As System.Windows.Forms.ToolStripItem
    Private notifyItem_showSettings As System.Windows.Forms.ToolStripItem
    Private notifyItem_exitApp As System.Windows.Forms.ToolStripItem
    ''' <summary>
    ''' Only one floating toolbar is referenced at a time; ShowOnScreens closes it before creating a
    ''' replacement on another screen.
    ''' </summary>
    Private mFloatingToolbar As DraggablePopup
    ''' <summary>
    ''' Cleared by OnCarbonWindowClosed and by CloseCarbonWindow, so Nothing means no carbon window
    ''' is open.
    ''' </summary>
    Private mCarbonWindow As CarbonPaperWindow

    ''' <summary>
    ''' user32 SwitchToThisWindow, imported under the name ShowWindow; it brings the window with the
    ''' given handle to the foreground.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SwitchToThisWindow")>
    Public Shared Sub ShowWindow(hWnd As IntPtr, fAltTab As Boolean)
    End Sub

    ''' <summary>
    ''' user32 ShowWindow, imported as SetWindowShowState; InvokeWhenUIHided passes
    ''' ToolbarWindow2.ShowCommand values to hide the helper window and then restore it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="ShowWindow", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SetWindowShowState(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' user32 FindWindow; InvokeWhenUIHided passes Nothing as the class name, so the window is
    ''' matched by its title alone.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="FindWindow", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function FindWindow(lpClassName As String, lpWindowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' The constructor is private, so instances come only from GetInstance; the shutdown handler
    ''' removes the tray icon.
    ''' </summary>
    Private Sub New()
        '防止从右击任务栏图标-退出，进行Shutdown时窗口闪烁一下
        AddHandler Dispatcher.CurrentDispatcher.ShutdownStarted, AddressOf OnShutdownStarted
    End Sub

    Public Function GetLastPoint() As Point
        Return Me.mMousePosition
    End Function

    Public Sub SetLastPoint(value As Point)
        Me.mMousePosition = value
    End Sub

    Public Function IsSuppressed() As Boolean
        Return Me.mIsSuppressed
    End Function

    Public Sub SetSuppressed(value As Boolean)
        Me.mIsSuppressed = value
    End Sub

    Public Function GetMainWindow() As ToolbarWindow
        Return Me.mDrawingBoardUI
    End Function

    Public Function GetCanvasOverlay() As PageToolbar
        Return Me.mDrawingBoardFullScreenHostUI
    End Function

    Public Function GetStrokeWindow() As ToolbarWindow2
        Return Me.mStrokeWindow
    End Function

    Public Function GetKeyInputWindow() As InkBoardWindow
        Return Me.mKeyInputWindow
    End Function

    Public Function GetDialogManager() As DialogManager
        Return Me.mDialogManager
    End Function

    Private Sub SetDialogManager(value As DialogManager)
        Me.mDialogManager = value
    End Sub

    ''' <summary>
    ''' Runs when the dispatcher starts shutting down and removes the tray icon through ClearTray.
    ''' </summary>
    Private Sub OnShutdownStarted(sender As Object, e As EventArgs)
        ClearTray()
    End Sub

    ''' <summary>
    ''' Creates the instance on the first call, and every later call returns that same object.
    ''' </summary>
    Public Shared Function GetInstance() As MainController2
        If (sDrawingBoardApp Is Nothing) Then
            sDrawingBoardApp = New MainController2()
        End If
        Return sDrawingBoardApp
    End Function

    ''' <summary>
    ''' Posts a growl notification through the board window, so it needs CreateDrawingBoardUI to
    ''' have run; the window field is used without a null check.
    ''' </summary>
    Public Sub Notify(ByVal message As String)
        Me.mDrawingBoardUI.GetNotifications().AddNotification(WPFGrowlNotification.Notification.CreateNotification(message))
    End Sub

    ''' <summary>
    ''' The integer kind is cast to NotificationKind; CapturePageCacheFilesManager_MaxCapacityNow
    ''' passes an enum value, which widens to Integer here.
    ''' </summary>
    Public Sub NotifyWithKind(ByVal message As String, ByVal title As String, ByVal growlNotificationKind As Integer)
        Me.mDrawingBoardUI.GetNotifications().AddNotification(WPFGrowlNotification.Notification.CreateNotification(message, title, CType(growlNotificationKind, WPFGrowlNotification.NotificationKind)))
    End Sub

    ''' <summary>
    '''  显示对话框
    ''' </summary>
    ''' <param name="messageBoxText"></param>
    ''' <param name="caption"></param>
    Public Sub ShowMessage(messageBoxText As String, caption As String)
        ' In HomeScreen the message appears as an in-window dialog, which disables all commands
        ' while it is open; in other modes the board may be hidden, so a Windows Forms message box
        ' is used.
        If (Me.GetMode() = DisplayMode.HomeScreen) Then
            Dim messageDialog As IMessageDialog = Me.GetDialogManager().CreateMessageDialog(messageBoxText, caption, DialogMode.Ok)
            messageDialog.OkText = UiHelpers.GetResourceString("确定")
            messageDialog.Show()
            Return
        End If
        System.Windows.Forms.MessageBox.Show(messageBoxText, caption)
    End Sub

    ''' <summary>
    ''' 隐藏界面，进行操作不会影响到窗体，截完图才会继续操作
    ''' </summary>
    ''' <param name="uIAll">是否所有窗体一起隐藏，还是都缓慢隐藏</param>
    ''' <param name="doWhenHidden"></param>
    Private Sub InvokeWhenUIHided(uIAll As Boolean, doWhenHidden As Action)

        ' Handle of the helper window titled "InputHook_OPEN". It is looked up only when
        ' InputHook.dll exists in the base directory; otherwise it stays Zero and the restore step
        ' at the end is skipped.
        Dim owner As IntPtr = IntPtr.Zero
        ' Any error while finding or hiding the helper window is swallowed, so the capture still
        ' runs.
        Try
            If File.Exists(Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "InputHook.dll")) Then
                owner = FindWindow(Nothing, "InputHook_OPEN")
                If owner <> IntPtr.Zero Then
                    SetWindowShowState(owner, ToolbarWindow2.ShowCommand.Hide)
                End If
            End If
        Catch

        End Try

        ' The plugin open and close hooks bracket the whole hidden interval, including
        ' doWhenHidden.
        Placeholder.OnWriterPluginsOpenUI()

        ' With uIAll False only the helper window and the plugin hooks are handled and the app's
        ' own windows stay as they are; CaptureScreen passes False and CaptureToCache passes True.
        If uIAll Then
            If (Me.GetMode() = DisplayMode.HomeScreen) Then
                If Me.GetCanvasOverlay() IsNot Nothing Then
                    Me.GetCanvasOverlay().Visibility = Visibility.Hidden
                    ' DoEvents lets the visibility change be processed before doWhenHidden
                    ' captures the screen.
                    DispatcherHelper.DoEvents()
                End If
            Else
                ' In CarbonPaper the visible stroke window is hidden instead of the overlay; in
                ' Hidden mode neither is touched.
                If Me.GetMode() = DisplayMode.CarbonPaper AndAlso Not (Me.GetStrokeWindow() Is Nothing) AndAlso Me.GetStrokeWindow().IsVisible Then
                    Me.GetStrokeWindow().Hide()
                End If
            End If

            ' The floating toolbar is hidden in every mode when uIAll is True.
            If Not Me.GetFloatingToolbar() Is Nothing AndAlso Me.GetFloatingToolbar().IsVisible Then
                Me.GetFloatingToolbar().Hide()
            End If

        End If

        ' Runs synchronously on the calling thread, so whatever it assigns is set by the time
        ' InvokeWhenUIHided returns.
        doWhenHidden()

        ' The restore step reads the mode and visibility again instead of remembering what was
        ' hidden, and shows whichever of these windows is not visible now.
        If uIAll Then
            If (Me.GetMode() = DisplayMode.HomeScreen) Then
                If Me.GetCanvasOverlay() IsNot Nothing Then
                    Me.GetCanvasOverlay().Visibility = Visibility.Visible
                    DispatcherHelper.DoEvents()
                End If
            Else
                If Me.GetMode() = DisplayMode.CarbonPaper AndAlso Not (Me.GetStrokeWindow() Is Nothing) AndAlso Not Me.GetStrokeWindow().IsVisible Then
                    Me.GetStrokeWindow().Show()
                End If

            End If

            If Not Me.GetFloatingToolbar() Is Nothing AndAlso Not Me.GetFloatingToolbar().IsVisible Then
                Me.GetFloatingToolbar().Show()
            End If
        End If
        Placeholder.OnWriterPluginsCloseUI()
        Try
            ' The helper window is shown again with ShowNormal only if it was found earlier;
            ' errors here are swallowed as well.
            If owner <> IntPtr.Zero Then
                SetWindowShowState(owner, ToolbarWindow2.ShowCommand.ShowNormal)
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Captures the area of AppState.WindowRect, or the primary screen, and passes uIAll False, so
    ''' the app's own windows are not hidden around the capture.
    ''' </summary>
    Friend Sub CaptureScreen()
        InvokeWhenUIHided(False, Sub()
                                     Dim bitmap As System.Drawing.Bitmap = Nothing
                                     Dim windowRect As Rect = AppState.WindowRect

                                     ' An empty or zero-sized WindowRect falls back to the whole
                                     ' primary screen.
                                     If windowRect.IsEmpty OrElse windowRect.Width <= 0 OrElse windowRect.Height <= 0 Then
                                         bitmap = ScreenShot.CopyPrimaryScreen()
                                     Else
                                         ' Rect.Scale multiplies position and size by the screen
                                         ' scale factors before the rectangle is cropped. For
                                         ' example, Left 100 and Width 1280 with ScaleX 1.5 become
                                         ' 150 and 1920, and CInt rounds each value to an integer.
                                         windowRect.Scale(WpfScreen.ScaleX, WpfScreen.ScaleY)
                                         bitmap = ScreenShot.CopyScreen(CInt(windowRect.Left), CInt(windowRect.Top), CInt(windowRect.Width), CInt(windowRect.Height))
                                     End If
                                     ' The bitmap is encoded in the configured default image
                                     ' format, and the same extension is passed to the cache file
                                     ' name below.
                                     Dim contents = ScreenShot.ToBytes(bitmap, AppSettings.Current.Images_DefaultExtension)
                                     bitmap.Dispose()
                                     ' Unlike CaptureToCache, this stores the cache file name in
                                     ' AppState.ScreenCaptureFile instead of returning it.
                                     AppState.ScreenCaptureFile = CacheFilesManager.SaveFileWithHashName(contents, AppState.CacheFiles.CacheFolder, AppSettings.Current.Images_DefaultExtension)
                                 End Sub)
    End Sub

    '打开 截屏
    Friend Function CaptureToCache() As String
        ' Filled inside the lambda; because InvokeWhenUIHided calls it synchronously, result holds
        ' the cache file name when it is returned.
        Dim result As String = Nothing
        ' uIAll True hides the overlay or stroke window and the floating toolbar so they do not
        ' appear in the image, which always covers the primary screen whatever WindowRect holds.
        InvokeWhenUIHided(True, Sub()
                                    Dim contents() As Byte
                                    ' Using disposes the bitmap right after it is encoded.
                                    Using bitmap As System.Drawing.Bitmap = ScreenShot.CopyPrimaryScreen()
                                        contents = ScreenShot.ToBytes(bitmap, AppSettings.Current.Images_DefaultExtension)
                                    End Using

                                    result = CacheFilesManager.SaveFileWithHashName(contents, AppState.CacheFiles.CacheFolder, AppSettings.Current.Images_DefaultExtension)
                                End Sub)

        Return result
    End Function

    Public Sub Initialize()

        ' Created first, because the settings replay, CaptureScreen and the MaxCapacityNow handler
        ' all use AppState.CacheFiles.
        AppState.CacheFiles = New CacheFilesManager()

        ' A dirty state shows the watermark text on the board.
        If AppState.IsDirty Then
            MainViewModel.Current.WaterMark = UiHelpers.GetResourceString("Living_Whiteboard")
        End If

        ' The board window must exist before its drawing board is read on the next line.
        CreateDrawingBoardUI()

        ' Copies the palm, hand, picture-sending and pen settings onto the drawing board, then
        ' publishes it as IDrawBoard for the rest of the application.
        MainViewModel.Current.IDrawBoard = DrawingBoardSettingsBase(CType(Me.mDrawingBoardUI.GetContent().DrawingBoard, IDrawingBoard))

        ' WindowRect starts as the bounds of the screen hosting the board window; it later sizes
        ' the board, sets the capture area and clamps the stroke window.
        AppState.WindowRect = WpfScreen.GetScreenFrom(Window.GetWindow(Me.mDrawingBoardUI)).VirtualDeviceBounds

        ' A zero TimeSpan closes the splash screen at once.
        If Not LauncherApplication.Splash Is Nothing Then
            LauncherApplication.Splash.Close(New TimeSpan(0L))
        End If

        ' The handler is attached before RaiseAllPropertiesChanged, so every setting passes
        ' through MemberSettings_PropertyChanged once. IDrawBoard and the canvas overlay must
        ' already exist at this point.
        AddHandler AppSettings.Current.PropertyChanged, AddressOf MemberSettings_PropertyChanged

        AppSettings.Current.RaiseAllPropertiesChanged()

        Dim quickly As Boolean = False

        ' Each new session gets its own GUID-named folder under the auto-save base path, for
        ' example basePath\<new GUID>.
        Dim basePath As String = AppSettings.Current.AutoSave_WorkingBasePath
        Dim targetPath As String = Path.Combine(basePath, Guid.NewGuid().ToString())

        If Not Directory.Exists(basePath) Then
            Directory.CreateDirectory(basePath)
        End If

        ' The first subfolder that holds board.data triggers one prompt, and the loop ends after
        ' it. Yes reuses that folder and restores from it; No deletes the whole base path,
        ' including every earlier session folder, and recreates it empty.
        For Each dirr In Directory.GetDirectories(basePath)
            Dim fileInfo = New FileInfo(Path.Combine(dirr, "board.data"))
            If fileInfo.Exists Then

                Dim result As MessageBoxResult = MessageBox.Show(UiHelpers.GetResourceString("超过一分钟未锁屏，是否恢复上次内容"), UiHelpers.GetResourceString("恢复数据"), MessageBoxButton.YesNo, MessageBoxImage.Question)

                If (result = MessageBoxResult.Yes) Then
                    targetPath = dirr
                    quickly = True
                ElseIf (result = MessageBoxResult.No) Then
                    Directory.Delete(basePath, True)
                    Directory.CreateDirectory(basePath)
                End If

                Exit For
            End If
        Next
        ' A new session folder is created only when nothing is restored; after a No answer it
        ' lands inside the freshly emptied base path.
        If Not quickly Then
            Directory.CreateDirectory(targetPath)
        End If

        ' The drawing board saves under and restores from this folder.
        MainViewModel.Current.IDrawBoard.LanuchPath = targetPath
        ' Restoring: the board fills WindowRect at full opacity and loads the saved board.data. A
        ' failure is shown in a message box and startup continues with an empty board.
        If quickly Then
            Me.mDrawingBoardUI.Left = AppState.WindowRect.Left
            Me.mDrawingBoardUI.Top = AppState.WindowRect.Top
            Me.mDrawingBoardUI.Width = AppState.WindowRect.Width
            Me.mDrawingBoardUI.Height = AppState.WindowRect.Height
            Me.mDrawingBoardUI.Show()
            Application.Current.MainWindow = Me.mDrawingBoardUI
            Try
                MainViewModel.Current.IDrawBoard.FileOpen(Path.Combine(MainViewModel.Current.IDrawBoard.LanuchPath, "board.data"), True)

            Catch ex As Exception
                Forms.MessageBox.Show(ex.Message, UiHelpers.GetResourceString("恢复失败"))
            End Try
        Else
            ' The capture runs before the first page is added, so AppState.ScreenCaptureFile has been set
            ' by the time PageAddCommand executes.
            DispatcherHelper.DoEvents()
            CaptureScreen()
            '不快速打开，则打开一个白板
            MainViewModel.Current.PageAddCommand.Execute(New PaperBackground() With {.Type = BgType.Automaric, .PicturePosition = PicturePositionEnum.Fill})
        End If

        ' On each PeriodicTrigger tick a background thread queues SaveToDefaultPath to the UI
        ' dispatcher at ApplicationIdle, so the save runs on the UI thread when it is idle;
        ' IsBackground keeps that thread from holding the process open.
        PeriodicTrigger.GetInstance().[AddHandler](Sub()
                                                       Dim saveThread As New Thread(Sub()
                                                                                        Application.Current.Dispatcher.BeginInvoke(Sub() MainViewModel.Current.SaveToDefaultPath(), DispatcherPriority.ApplicationIdle, Nothing)
                                                                                    End Sub) With {.IsBackground = True}
                                                       saveThread.Start()
                                                   End Sub)
        ' This runs after the settings replay above and applies the saved AutoSave interval and
        ' switch, the interval first so that the timer starts with it.
        PeriodicTrigger.GetInstance().SetIntervalMinutes(CDbl(AppSettings.Current.AutoSave_Interval))
        PeriodicTrigger.GetInstance().SetEnabled(AppSettings.Current.AutoSave_IsEnabled)

        ' Raised by the cache manager to report its current and maximum size, which turns into a
        ' notification below.
        AddHandler AppState.CacheFiles.MaxCapacityNow, AddressOf CapturePageCacheFilesManager_MaxCapacityNow

        ' In a new session the board is shown fully transparent; Opacity becomes 1 further down,
        ' after the command-line launch or the switch to CarbonPaper.
        If Not quickly Then
            Me.mDrawingBoardUI.Left = AppState.WindowRect.Left
            Me.mDrawingBoardUI.Top = AppState.WindowRect.Top
            Me.mDrawingBoardUI.Width = AppState.WindowRect.Width
            Me.mDrawingBoardUI.Height = AppState.WindowRect.Height
            Me.mDrawingBoardUI.Opacity = 0

            Me.mDrawingBoardUI.Show()
            Application.Current.MainWindow = Me.mDrawingBoardUI
        End If

        ' Only a new session selects the Brush tool here; a restored session keeps the tool it has
        ' after loading.
        If Not quickly Then
            MainViewModel.Current.SetDrawingTool(ToolType.Brush, False)
        End If

        ' The tray is set up after the board window exists, and its menu actions switch modes on
        ' that window.
        SetupTray()

        ' The tool manager is created only when AppState.LastMessage equals one of two decoded
        ' strings. Its handler builds a message from decoded parts and, for erasing, sets the
        ' erase size to 80 by 80 before passing the message to ActionRunner.
        If AppState.LastMessage = StringDecoder.GetString(-2143489303) OrElse AppState.LastMessage = StringDecoder.GetString(-2143501412) Then
            mToolManager = New ToolManager()
            mToolManager.AddToolHandler(New ToolManager.ToolEventHandler(Sub(isErasing As Boolean, size As Size)
                                                                             Dim message As String = StringDecoder.GetString(-2143496153) & IIf(isErasing, StringDecoder.GetString(-2143503495), StringDecoder.GetString(-2143503602))
                                                                             ' The thread-pool hop lets the tool handler return
                                                                             ' at once; the blocking Invoke then runs the work on
                                                                             ' the UI thread.
                                                                             ThreadPool.QueueUserWorkItem(Sub()
                                                                                                              Application.Current.Dispatcher.Invoke(Sub()
                                                                                                                                                        If isErasing Then
                                                                                                                                                            MainViewModel.Current.IDrawBoard.EraseSize = New Size(80, 80)
                                                                                                                                                        End If
                                                                                                                                                        ActionRunner.GetInstance().ShowExe(message, False)
                                                                                                                                                    End Sub)
                                                                                                          End Sub)
                                                                         End Sub))
        End If

        ' This zero-sized window receives key input for the stroke window. It must exist before
        ' the switch to CarbonPaper below, because CreateStrokeWindow sets it as the stroke
        ' window's Owner.
        mKeyInputWindow = New InkBoardWindow() With {.Width = 0, .Height = 0}

        ' Key presses reach the stroke window through mKeyInputWindow_KeyDown, which does nothing
        ' while no stroke window exists.
        AddHandler mKeyInputWindow.KeyDown, AddressOf mKeyInputWindow_KeyDown

        ' Shown despite its zero size so it can receive keys and act as owner of the stroke
        ' window.
        mKeyInputWindow.Show()

        ActionRunner.GetInstance().Start()

        ' In a new session a command-line argument is passed to ShowExe and the mode stays
        ' HomeScreen; without one the app enters CarbonPaper. For example, "app.exe x" gives two
        ' entries, and commands(1) is "x".
        If Not quickly Then
            Dim commands As String() = System.Environment.GetCommandLineArgs
            If commands.Length >= 2 Then
                Me.mDrawingBoardUI.Opacity = 1
                ActionRunner.GetInstance().ShowExe(commands(1), True)
            Else
                ' Entering CarbonPaper hides the transparent board, so raising Opacity afterwards
                ' only matters once HomeScreen shows it again.
                SetMode(DisplayMode.CarbonPaper)
                Me.mDrawingBoardUI.Opacity = 1
            End If
        Else
            Me.mDrawingBoardUI.Opacity = 1
        End If

        ' A hot key whose constructor throws is skipped and its field stays Nothing;
        ' DisposeHotKeys checks for that.
        Try
            ' Ctrl+Shift+Alt+W calls NoticePluginOpenOrClose with 2.
            mHotKey_Capture = New HotKey(ModifierKeys.Control Or ModifierKeys.Shift Or ModifierKeys.Alt, Key.W, IntPtr.Zero)
            AddHandler mHotKey_Capture.HotKeyPressed, Sub() ActionRunner.GetInstance().NoticePluginOpenOrClose(2)
        Catch

        End Try
        Try
            ' Alt+7 switches to HomeScreen first, so the board is visible before the utilities
            ' command runs with a decoded argument.
            mHotKey_CapturePage = New HotKey(ModifierKeys.Alt, Key.D7, IntPtr.Zero)
            AddHandler mHotKey_CapturePage.HotKeyPressed, Sub()
                                                              MainController2.GetInstance().SetMode(DisplayMode.HomeScreen)
                                                              MainViewModel.Current.OpenUtilitiesCommand.Execute(StringDecoder.GetString(-2143486536))
                                                          End Sub
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Each field is set to Nothing after Dispose, so a second call disposes nothing twice.
    ''' </summary>
    Public Sub DisposeHotKeys()
        If Me.mHotKey_Capture IsNot Nothing Then
            Me.mHotKey_Capture.Dispose()
            Me.mHotKey_Capture = Nothing
        End If

        If Me.mHotKey_CapturePage IsNot Nothing Then
            Me.mHotKey_CapturePage.Dispose()
            Me.mHotKey_CapturePage = Nothing
        End If

        If Me.mHotKey_OpenFileCapturePage IsNot Nothing Then
            Me.mHotKey_OpenFileCapturePage.Dispose()
            Me.mHotKey_OpenFileCapturePage = Nothing
        End If

        If Me.mHotKey_ScreenLock IsNot Nothing Then
            Me.mHotKey_ScreenLock.Dispose()
            Me.mHotKey_ScreenLock = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Modal means either a managed dialog is visible or the WPF thread is in a modal state, such
    ''' as during ShowDialog or a message box.
    ''' </summary>
    Public Function IsModalActive() As Boolean
        Return mIsModal OrElse System.Windows.Interop.ComponentDispatcher.IsThreadModal
    End Function

    ''' <summary>
    ''' Builds a new board window. An existing window is closed first and its DrawingUserControl is
    ''' carried over, so the drawing content survives the rebuild.
    ''' </summary>
    Private Sub CreateDrawingBoardUI()
        Dim drawboard As DrawingUserControl = Nothing
        If Me.mDrawingBoardUI IsNot Nothing Then
            drawboard = CType(Me.mDrawingBoardUI.GetContent(), DrawingUserControl)
            ' The control is detached before Close because a WPF element can have only one parent
            ' and it is placed into the new window below.
            Me.mDrawingBoardUI.SetContent(Nothing)
            Me.mDrawingBoardUI.DataContext = Nothing
            ' Clearing the canvas releases the PageToolbar overlay so
            ' CreateDrawingBoardFullScreenHostUI can add it to the new window.
            Me.mDrawingBoardUI.GetToolbarCanvas().Children.Clear()

            ' AppState.IsReady is True only while the old window closes and is set back to False
            ' right after.
            AppState.IsReady = True
            Me.mDrawingBoardUI.Close()
            AppState.IsReady = False
        End If
        If drawboard Is Nothing Then
            drawboard = New DrawingUserControl()
        End If
        Dim boardWindow As New ToolbarWindow()
        boardWindow.SetContent(drawboard)
        ' Whenever the board window's visibility changes, every owned window copies it, so hiding
        ' the board also hides its child windows.
        AddHandler boardWindow.IsVisibleChanged, Sub()
                                                     For Each ownedWindow As Window In boardWindow.OwnedWindows
                                                         ownedWindow.Visibility = boardWindow.Visibility
                                                     Next
                                                 End Sub
        boardWindow.DataContext = MainViewModel.Current

        ' On the first call from Initialize, IDrawBoard is still Nothing, so the overlay grid is
        ' bound to the current paper only when the window is rebuilt.
        If MainViewModel.Current.IDrawBoard IsNot Nothing Then

            boardWindow.GetOverlayGrid().DataContext = MainViewModel.Current.IDrawBoard.DrawingPapers.CurrentPaper

        End If

        ' Each new window gets its own dialog manager. A positive count of visible dialogs
        ' disables all delegate commands and sets mIsModal; zero enables them again.
        Me.SetDialogManager(New DialogManager(boardWindow, boardWindow.Dispatcher))
        AddHandler Me.GetDialogManager().DialogVisibleChanged, Sub(s, p)
                                                                   If p > 0 Then
                                                                       DelegateCommandService.DisableAllCommands()
                                                                       Me.mIsModal = True
                                                                   Else
                                                                       DelegateCommandService.EnableAllCommands()
                                                                       Me.mIsModal = False
                                                                   End If
                                                               End Sub

        ' The overlay is moved into the new window before mDrawingBoardUI is switched to it.
        Me.CreateDrawingBoardFullScreenHostUI(boardWindow)

        Me.mDrawingBoardUI = boardWindow
        ' Forces a collection after dropping the old window and its dialog manager.
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Copies app state onto the drawing board and returns the same object, so Initialize can
    ''' assign it in one expression.
    ''' </summary>
    Private Function DrawingBoardSettingsBase(item As IDrawingBoard) As IDrawingBoard
        ' Palm eraser is on only for the PalmAndFinger input mode, the same rule the
        ' PalmRecognition setting uses later.
        item.IsPalmEraserEnabled = (AppState.InputMode = PalmRejectionMode.PalmAndFinger)
        item.DefaultHandSizeInfo = AppState.HandSize
        ' Picture sending is enabled only when the publisher controller's HasConfig is True.
        item.IsSendingPictureEnabled = Evdenex.Extend.HomeworkPublisher.Controller.Instance.HasConfig
        item.FinePenSize = AppState.PenSize
        Return item
    End Function

    ''' <summary>
    ''' The overlay and its two handlers are created once. On every call it is moved into the given
    ''' host's toolbar canvas and registered by name in that host's name scope.
    ''' </summary>
    Private Sub CreateDrawingBoardFullScreenHostUI(ByVal host As ToolbarWindow)
        If (Me.mDrawingBoardFullScreenHostUI Is Nothing) Then
            Me.mDrawingBoardFullScreenHostUI = New PageToolbar()
            AddHandler Me.mDrawingBoardFullScreenHostUI.CommandRequested, New PageToolbar.CommandHandler(Sub(sender As Object, mode As DisplayMode)
                                                                                                  Me.SetMode(mode)
                                                                                              End Sub)
            ' A placement change stores the point, lays out the board's panels for that side and
            ' refreshes the floating toolbars as for HomeScreen.
            AddHandler Me.mDrawingBoardFullScreenHostUI.PopupPlacementChanged, New PageToolbar.PositionHandler(Sub(position As Point, side As PageToolbar.DockSide)
                                                                                                    Me.SetLastPoint(position)
                                                                                                    Me.mDrawingBoardUI.ApplyPanelLayout(position, side)
                                                                                                    Me.ShowOnScreens(DisplayMode.HomeScreen)
                                                                                                End Sub)
        End If
        host.GetToolbarCanvas().Children.Clear()
        host.GetToolbarCanvas().Children.Add(Me.mDrawingBoardFullScreenHostUI)
        Me.mDrawingBoardFullScreenHostUI.Name = "DrawingBoardFullScreenHostUI"
        host.RegisterName(Me.mDrawingBoardFullScreenHostUI.Name, Me.mDrawingBoardFullScreenHostUI)
    End Sub

    ''' <summary>
    ''' Skipped while capturing or without a current paper. Normal and ExtendNormalLine backgrounds
    ''' need OfficeAnnotation window mode and other backgrounds need HomeScreen, and the window is
    ''' rebuilt only on a mismatch. For example, a Normal page in HomeScreen mode triggers one
    ''' rebuild to OfficeAnnotation.
    ''' </summary>
    Public Sub ApplyBackgroundMode()
        If Not AppState.IsCapturing AndAlso MainViewModel.Current.IDrawBoard.DrawingPapers.CurrentPaper IsNot Nothing Then
            Dim backgroundtype As BgType = MainViewModel.Current.IDrawBoard.DrawingPapers.CurrentPaper.BG.Type
            If backgroundtype = BgType.ExtendNormalLine OrElse backgroundtype = BgType.Normal Then
                If Not (GetInstance().GetMainWindow().GetWindowMode() = ToolbarWindow.WindowMode.OfficeAnnotation) Then
                    Me.RecreateDrawingBoardUI(ToolbarWindow.WindowMode.OfficeAnnotation)
                    Return
                End If
            ElseIf Not GetInstance().GetMainWindow().GetWindowMode() = ToolbarWindow.WindowMode.HomeScreen Then
                Me.RecreateDrawingBoardUI(ToolbarWindow.WindowMode.HomeScreen)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Owned windows are detached first because closing an owner window in WPF also closes its
    ''' owned windows; they are reattached to the new window afterwards.
    ''' </summary>
    Private Sub RecreateDrawingBoardUI(ByVal mode As ToolbarWindow.WindowMode)

        Dim ChildWindows As New List(Of Window)
        For Each item As Window In Me.mDrawingBoardUI.OwnedWindows
            ChildWindows.Add(item)
            item.Owner = Nothing
        Next

        ' The drawing board UI is hidden during the rebuild and shown again at the end.
        MainViewModel.Current.IDrawBoard.HideUI(True)
        Me.CreateDrawingBoardUI()

        Me.mDrawingBoardUI.SetWindowMode(mode)
        ' Topmost is set while the window is shown and activated so it comes to the front.
        Me.mDrawingBoardUI.Topmost = True
        Me.mDrawingBoardUI.Show()
        Me.mDrawingBoardUI.Activate()

        If (Me.mDrawingBoardUI.GetWindowMode() = ToolbarWindow.WindowMode.HomeScreen) Then
            ' The window is topmost while it is shown and activated. In HomeScreen mode it then
            ' stays topmost only if AppState.IsSlideshowLoaded is set.
            Me.mDrawingBoardUI.Topmost = AppState.IsSlideshowLoaded
        End If

        ' Every detached window is reattached to the new board. Windows tagged SCREEN_LOCK are
        ' neither shown nor activated; loaded hidden windows are shown, and visible ones are
        ' activated.
        For Each childWindow As Window In ChildWindows
            childWindow.Owner = Me.mDrawingBoardUI
            If Not childWindow.Tag = "SCREEN_LOCK" Then
                If childWindow.IsLoaded AndAlso Not childWindow.IsVisible Then
                    childWindow.Show()
                End If
                If childWindow.IsVisible Then
                    childWindow.Activate()
                End If
            End If
        Next
        ChildWindows = Nothing
        MainViewModel.Current.IDrawBoard.HideUI(False)
    End Sub

    ''' <summary>
    ''' Builds a stroke window owned by the key input window. Scratch, Whiteboard and Screen set the
    ''' page type before SetMode(HomeScreen), so the transition uses it, and then reset it to Normal
    ''' for the next time. For example, Whiteboard adds a white page and leaves the type Normal.
    ''' </summary>
    Private Function CreateStrokeWindow() As ToolbarWindow2
        Dim strokeWindow As New ToolbarWindow2() With {.Owner = Me.mKeyInputWindow}
        AddHandler strokeWindow.StateChanged, New ToolbarWindow2.StateChangedHandler(Sub(sender As Object, action As ToolbarWindow2.ToolbarAction)
                                                                                   Dim strokeWindowUI As ToolbarWindow2 = CType(sender, ToolbarWindow2)
                                                                                   Select Case action
                                                                                       Case ToolbarWindow2.ToolbarAction.Scratch
                                                                                           mDrawingPaperPageAddType = PageAction.Normal
                                                                                           Me.SetMode(DisplayMode.HomeScreen)
                                                                                           Me.SetPageAction(PageAction.Normal)
                                                                                       Case ToolbarWindow2.ToolbarAction.Whiteboard
                                                                                           mDrawingPaperPageAddType = PageAction.Whiteboard
                                                                                           Me.SetMode(DisplayMode.HomeScreen)
                                                                                           Me.SetPageAction(PageAction.Normal)
                                                                                       Case ToolbarWindow2.ToolbarAction.Screen
                                                                                           mDrawingPaperPageAddType = PageAction.Screen
                                                                                           Me.SetMode(DisplayMode.HomeScreen)
                                                                                           Me.SetPageAction(PageAction.Normal)
                                                                                       ' Close only hides the window, which stays loaded,
                                                                                       ' so entering CarbonPaper reuses it instead of
                                                                                       ' creating a new one.
                                                                                       Case ToolbarWindow2.ToolbarAction.Close
                                                                                           strokeWindowUI.Hide()
                                                                                       Case ToolbarWindow2.ToolbarAction.[Exit]
                                                                                           MainViewModel.Current.FileExitCommand.Execute(Nothing)
                                                                                   End Select
                                                                               End Sub)
        Return strokeWindow
    End Function

#Region "menu icon code"

    ''' <summary>
    ''' Uses InputHook.ico from the base directory and falls back to the embedded appicon when that
    ''' file cannot be loaded.
    ''' </summary>
    Private Sub SetupTray()
        mNotifyIcon = New System.Windows.Forms.NotifyIcon()
        Try
            mNotifyIcon.Icon = New System.Drawing.Icon(System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "InputHook.ico"))

        Catch
            mNotifyIcon.Icon = New System.Drawing.Icon(Application.GetResourceStream(New Uri("pack://application:,,,/Images/appicon.ico")).Stream)

        End Try
        ' The tooltip and menu texts start empty; OnNotifysLanguageChanged fills the menu texts
        ' right after the icon becomes visible.
        mNotifyIcon.Text = String.Empty

        Dim notifyMenu = New System.Windows.Forms.ContextMenuStrip()

        ' The first menu item and a double-click on the icon both switch to HomeScreen, which
        ' shows the board.
        notifyItem_toggleTop = notifyMenu.Items.Add(String.Empty, Nothing, Sub() Me.SetMode(DisplayMode.HomeScreen))
        notifyMenu.Items.Add("-")
        notifyItem_showSettings = notifyMenu.Items.Add(String.Empty, Nothing, New EventHandler(Sub() SharedStateStore.LaunchDefault()))
        notifyItem_exitApp = notifyMenu.Items.Add(String.Empty, Nothing, New EventHandler(Sub() MainViewModel.Current.FileExitCommand.Execute(Nothing)))

        mNotifyIcon.ContextMenuStrip = notifyMenu

        AddHandler mNotifyIcon.DoubleClick, Sub() Me.SetMode(DisplayMode.HomeScreen)

        ' The menu and handlers are attached before the icon appears, and the texts follow the
        ' current language and every later language change.
        mNotifyIcon.Visible = True
        Me.OnNotifysLanguageChanged(Evdenex.Resources.LanguageManager.Current.CurrentCultureLanguage)

        AddHandler Evdenex.Resources.LanguageManager.Current.LanguageChanged, Sub(oldLanguage As String, newLanguage As String) Me.OnNotifysLanguageChanged(newLanguage)
    End Sub

    ''' <summary>
    ''' The NewLanguage argument is not read: the texts come from the current resources. Every open
    ''' window also takes the right-to-left or left-to-right flow for that language.
    ''' </summary>
    Private Sub OnNotifysLanguageChanged(NewLanguage As String)

        notifyItem_toggleTop.Text = UiHelpers.GetResourceString("置顶")
        notifyItem_showSettings.Text = UiHelpers.GetResourceString("程序功能")
        notifyItem_exitApp.Text = UiHelpers.GetResourceString("关闭程序")

        AppState.Flow = IIf(Evdenex.Resources.LanguageManager.Current.IsRTL(), FlowDirection.RightToLeft, FlowDirection.LeftToRight)

        For Each item As Window In Application.Current.Windows
            item.FlowDirection = AppState.Flow
        Next
    End Sub

    ''' <summary>
    ''' Hides the icon before disposing it, and clears the field so a second call does nothing.
    ''' </summary>
    Private Sub ClearTray()
        If mNotifyIcon IsNot Nothing Then
            mNotifyIcon.Visible = False
            mNotifyIcon.Dispose()
            mNotifyIcon = Nothing
        End If
    End Sub

    Public Function GetMode() As DisplayMode
        Return Me.mDBNoteType
    End Function

    ''' <summary>
    ''' A call with the current mode is ignored. OnDBNoteTypeChanged runs before the field changes,
    ''' so GetMode still returns the old mode inside it; for example, during HomeScreen to
    ''' CarbonPaper GetMode still reports HomeScreen.
    ''' </summary>
    Public Sub SetMode(ByVal dbType As DisplayMode)
        If (dbType = Me.mDBNoteType) Then
            Return
        End If
        Me.OnDBNoteTypeChanged(Me.mDBNoteType, dbType)
        Me.mDBNoteType = dbType
    End Sub

    Friend Sub SetPageAction(ByVal action As PageAction)
        Me.mDrawingPaperPageAddType = action
    End Sub

    ''' <summary>
    ''' Carries out a mode change. Which steps run depends on both the old and the new mode, and the
    ''' HomeScreen branch has the most, because it returns from CarbonPaper.
    ''' </summary>
    Private Sub OnDBNoteTypeChanged(originalType As DisplayMode, newType As DisplayMode)
        Select Case newType
            Case DisplayMode.HomeScreen
                ' The floating toolbar stays in dual-screen mode and is hidden otherwise.
                If Not MainViewModel.Current.IsDualScreenMode Then
                    Me.HideFloatingToolbar()
                End If

                Dim needShowToolbar As Boolean = True

                Dim windowRect As Rect

                ' Leaving CarbonPaper stores the stroke window's location and copies the key
                ' window's strokes into it. In single-screen mode the board also moves to the
                ' stroke window's screen, and the toolbar shows only if that screen is primary.
                If Not Me.mStrokeWindow Is Nothing AndAlso Me.mStrokeWindow.IsLoaded Then
                    If (originalType = DisplayMode.CarbonPaper) Then
                        Me.SetLastPoint(Me.mStrokeWindow.GetLocation())

                        Me.mStrokeWindow.SetStrokes(Me.GetKeyInputWindow().InkEraser.Strokes.Clone())
                        Me.mStrokeWindow.ResetPinToggle()
                        If Not MainViewModel.Current.IsDualScreenMode Then
                            needShowToolbar = WpfScreen.GetScreenFrom(Me.mStrokeWindow).IsPrimary
                            windowRect = GetWindowScreenBounds(Me.mStrokeWindow)
                            GetInstance().SetScreenBounds(windowRect)
                        End If
                    End If
                    ' The stroke window is hidden in every case. When it holds strokes, the
                    ' message pumping and one-second pause come before the capture further down.
                    Me.mStrokeWindow.Hide()
                    If Not Me.mStrokeWindow.Strokes Is Nothing AndAlso Me.mStrokeWindow.Strokes.Count > 0 Then
                        DispatcherHelper.DoEvents()
                        Thread.Sleep(1000)
                        DispatcherHelper.DoEvents()
                    End If
                End If

                ' The remark annotation window is hidden only when returning from CarbonPaper.
                If originalType = DisplayMode.CarbonPaper Then
                    For Each item As Window In Me.mDrawingBoardUI.OwnedWindows
                        If item.Tag = "DrawingBoardAnnotationWindowRemark" Then
                            item.Hide()
                            Exit For
                        End If
                    Next
                    ' A page is added only when the app is not suppressed, AppState.IsSlideshowLoaded is
                    ' False and the overlay exists. Normal adds a screenshot page plus the copied
                    ' strokes, Whiteboard adds a white page, and Screen adds none.
                    If Not mIsSuppressed AndAlso Not AppState.IsSlideshowLoaded AndAlso mDrawingBoardFullScreenHostUI IsNot Nothing Then
                        ' CaptureScreen sets AppState.ScreenCaptureFile before the Automaric page
                        ' is added.
                        Me.CaptureScreen()
                        If Me.mDrawingPaperPageAddType = PageAction.Normal Then
                            MainViewModel.Current.PageAddCommand.Execute(New PaperBackground() With {.Type = BgType.Automaric, .PicturePosition = PicturePositionEnum.Fill})

                            ' Each copied stroke is inserted onto the new screenshot page at its
                            ' own bounds.
                            If (Not Me.mStrokeWindow Is Nothing) AndAlso (Not Me.mStrokeWindow.Strokes Is Nothing) AndAlso Me.mStrokeWindow.Strokes.Count > 0 Then
                                For Each s As Stroke In Me.mStrokeWindow.Strokes
                                    MainViewModel.Current.IDrawBoard.DrawingPapers.CurrentPaper.InsertStroke(s, s.GetBounds())
                                Next
                            End If

                        ElseIf mDrawingPaperPageAddType = PageAction.Whiteboard Then
                            MainViewModel.Current.PageAddCommand.Execute(New PaperBackground() With {.Type = BgType.Whiteboard, .ColorString = Colors.White.ToString()})
                        End If
                    End If
                End If

                Me.mDrawingBoardUI.Show()

                ' From CarbonPaper the overlay moves to the stroke window's last location and then
                ' snaps to an edge; otherwise it only snaps.
                If Not Me.mDrawingBoardFullScreenHostUI Is Nothing Then
                    If originalType = DisplayMode.CarbonPaper Then
                        Me.mDrawingBoardFullScreenHostUI.SetPosition(Me.GetLastPoint())
                        ' Selecting Stroke and then Brush reapplies the brush, unless the app is
                        ' suppressed or the page type is Screen.
                        If Not mIsSuppressed AndAlso Me.mDrawingPaperPageAddType <> PageAction.Screen Then
                            MainViewModel.Current.SetDrawingTool(ToolType.Stroke, False)
                            MainViewModel.Current.SetDrawingTool(ToolType.Brush, False)
                        End If
                    End If
                    Me.mDrawingBoardFullScreenHostUI.SnapToEdge()
                End If

                Me.mDrawingBoardUI.Activate()

                ' False when, in single-screen mode, the stroke window sat on a non-primary
                ' screen.
                MainViewModel.Current.IDrawBoard.IsHomeScreen = needShowToolbar

                MainViewModel.Current.IDrawBoard.HideUI(False)

                ' One-shot timer: five seconds later it stops itself and, if the board is loaded
                ' and visible, brings it to the front again. In HomeScreen window mode it then
                ' stays topmost only if a slideshow is loaded.
                Dim timer As New DispatcherTimer
                AddHandler timer.Tick, Sub(sender, e)
                                         CType(sender, DispatcherTimer).Stop()
                                         If (Me.mDrawingBoardUI.IsLoaded AndAlso Me.mDrawingBoardUI.IsVisible) Then
                                             Me.mDrawingBoardUI.Topmost = True
                                             Me.mDrawingBoardUI.Activate()
                                             If (Me.mDrawingBoardUI.GetWindowMode() = ToolbarWindow.WindowMode.HomeScreen) Then
                                                 Me.mDrawingBoardUI.Topmost = AppState.IsSlideshowLoaded
                                             End If
                                         End If
                                     End Sub
                timer.Interval = New TimeSpan(0, 0, 5)
                timer.Start()
                Exit Select
            ' The board and its UI are hidden, and the stroke window is created if needed and
            ' placed inside WindowRect.
            Case DisplayMode.CarbonPaper
                If Not Me.mDrawingBoardUI Is Nothing Then
                    MainViewModel.Current.IDrawBoard.HideUI(True)
                    Me.mDrawingBoardUI.Hide()
                End If
                If Me.mStrokeWindow Is Nothing OrElse Not Me.mStrokeWindow.IsLoaded Then
                    Me.mStrokeWindow = CreateStrokeWindow()
                End If

                ' Clamps the last point so the whole stroke window stays inside WindowRect. For
                ' example, with WindowRect 0,0,1920,1080, a 300 by 80 window and a last point of
                ' 1800,-20, the location becomes 1620,0.
                Me.mStrokeWindow.SetLocation(New Point(Math.Min(Math.Max(AppState.WindowRect.Left, Me.GetLastPoint().X), AppState.WindowRect.Right - Me.mStrokeWindow.ActualWidth), Math.Min(Math.Max(AppState.WindowRect.Top, Me.GetLastPoint().Y), AppState.WindowRect.Bottom - Me.mStrokeWindow.ActualHeight)))
                Me.mStrokeWindow.Show()
                ' The remark annotation window hidden when CarbonPaper was left is made visible
                ' again.
                For Each item As Window In Me.mDrawingBoardUI.OwnedWindows
                    If (item.Tag = "DrawingBoardAnnotationWindowRemark") Then
                        item.Visibility = Visibility.Visible
                        Exit For
                    End If
                Next
                ' Floating toolbars are placed on the screens other than the stroke window's.
                ShowOnScreens(newType)
                Exit Select
            ' Hidden mode hides both the board and a loaded stroke window and shows nothing.
            Case DisplayMode.Hidden
                If Not Me.mDrawingBoardUI Is Nothing Then
                    MainViewModel.Current.IDrawBoard.HideUI(True)
                    Me.mDrawingBoardUI.Hide()
                End If
                If Not Me.mStrokeWindow Is Nothing AndAlso Me.mStrokeWindow.IsLoaded Then
                    Me.mStrokeWindow.Hide()
                End If
                Exit Select
        End Select

        ' Forces a collection after every mode change.
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Returns the bounds of the screen that contains the given window.
    ''' </summary>
    Friend Shared Function GetWindowScreenBounds(ByVal win As Window) As Rect
        Return WpfScreen.GetScreenFrom(win).VirtualDeviceBounds
    End Function

    ''' <summary>
    ''' Updates WindowRect and resizes the board to it only when WindowRect is empty or different,
    ''' so an equal rectangle changes nothing.
    ''' </summary>
    Friend Sub SetScreenBounds(ByVal NewCarbonPaperWindowRect As Rect)
        If AppState.WindowRect = Rect.Empty OrElse AppState.WindowRect <> NewCarbonPaperWindowRect Then
            AppState.WindowRect = NewCarbonPaperWindowRect
            With Me.mDrawingBoardUI
                .Left = NewCarbonPaperWindowRect.Left
                .Top = NewCarbonPaperWindowRect.Top
                .Width = NewCarbonPaperWindowRect.Width
                .Height = NewCarbonPaperWindowRect.Height
            End With
        End If
    End Sub

    Public Function GetFloatingToolbar() As DraggablePopup
        Return Me.mFloatingToolbar
    End Function

    Public Sub SetFloatingToolbar(ByVal theWindow As DraggablePopup)
        Me.mFloatingToolbar = theWindow
    End Sub

    ''' <summary>
    ''' Runs only when there is no floating toolbar, it is hidden, or its screen lies inside
    ''' WindowRect. CarbonPaper targets every screen except the stroke window's, and other modes
    ''' target screens not inside WindowRect.
    ''' </summary>
    Public Sub ShowOnScreens(mode As DisplayMode)
        If Me.GetFloatingToolbar() Is Nothing OrElse Not Me.GetFloatingToolbar().IsVisible OrElse AppState.WindowRect.Contains(WpfScreen.GetScreenFrom(Me.GetFloatingToolbar()).VirtualDeviceBounds) Then

            If mode = DisplayMode.CarbonPaper Then
                Dim strokeWindowScreen As WpfScreen = WpfScreen.GetScreenFrom(Me.mStrokeWindow)

                For Each screen As WpfScreen In WpfScreen.AllScreens()
                    Dim thisScreenRect As Rect = screen.VirtualDeviceBounds

                    If Not (strokeWindowScreen.VirtualDeviceBounds.Equals(thisScreenRect)) Then

                        '..如果已经在生成截屏窗体，则不再重复生成
                        If Not Me.GetFloatingToolbar() Is Nothing AndAlso thisScreenRect.Equals(WpfScreen.GetScreenFrom(Me.GetFloatingToolbar()).VirtualDeviceBounds) Then
                            Me.GetFloatingToolbar().Show()
                            Continue For
                        End If
                        ' Only one toolbar is referenced, so the previous one is closed before a
                        ' new one takes its place; with several target screens the last one
                        ' processed keeps the toolbar.
                        If Not Me.GetFloatingToolbar() Is Nothing Then
                            Me.GetFloatingToolbar().Close()
                        End If
                        Dim toolbar As New DraggablePopup()
                        toolbar.Show()
                        ' Placed at 85 percent across and 15 percent down the screen. For a screen
                        ' at Left 1920, width 1920 and height 1080 this gives Left 3552 and Top
                        ' 162.
                        toolbar.Left = thisScreenRect.Left + thisScreenRect.Width * 0.85
                        toolbar.Top = thisScreenRect.Top + thisScreenRect.Height * 0.15
                        Me.SetFloatingToolbar(toolbar)
                    End If

                Next
            Else
                ' Outside CarbonPaper the target screens are those not contained in WindowRect.
                For Each screen As WpfScreen In WpfScreen.AllScreens()
                    Dim thisScreenRect As Rect = screen.VirtualDeviceBounds

                    If Not (AppState.WindowRect.Contains(thisScreenRect)) Then

                        '..如果已经在生成截屏窗体，则不再重复生成
                        If Not Me.GetFloatingToolbar() Is Nothing AndAlso thisScreenRect.Equals(WpfScreen.GetScreenFrom(Me.GetFloatingToolbar()).VirtualDeviceBounds) Then
                            Me.GetFloatingToolbar().Show()
                            Continue For
                        End If
                        If Not Me.GetFloatingToolbar() Is Nothing Then
                            Me.GetFloatingToolbar().Close()
                        End If
                        Dim toolbar As New DraggablePopup()
                        toolbar.Show()
                        toolbar.Left = thisScreenRect.Left + thisScreenRect.Width * 0.85
                        toolbar.Top = thisScreenRect.Top + thisScreenRect.Height * 0.15
                        Me.SetFloatingToolbar(toolbar)
                    End If

                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Hides the floating toolbar only if it exists and is visible; it stays open for reuse.
    ''' </summary>
    Public Sub HideFloatingToolbar()
        If Me.GetFloatingToolbar() IsNot Nothing AndAlso Me.GetFloatingToolbar().IsVisible Then
            Me.GetFloatingToolbar().Hide()
        End If
    End Sub

    Public Function GetCarbonWindow() As CarbonPaperWindow
        Return Me.mCarbonWindow
    End Function

    Public Sub SetCarbonWindow(ByVal theWindow As CarbonPaperWindow)
        Me.mCarbonWindow = theWindow
    End Sub

    ''' <summary>
    ''' An existing carbon window is moved to fill the first non-primary screen and shown if hidden.
    ''' A new one is created only when there is more than one screen.
    ''' </summary>
    Public Sub ShowCarbonWindow()
        If GetCarbonWindow() IsNot Nothing Then
            For Each screen As WpfScreen In WpfScreen.AllScreens()
                If Not screen.IsPrimary Then
                    Dim thisScreenRect As Rect = screen.VirtualDeviceBounds

                    GetCarbonWindow().Left = thisScreenRect.Left
                    GetCarbonWindow().Top = thisScreenRect.Top
                    GetCarbonWindow().Width = thisScreenRect.Width
                    GetCarbonWindow().Height = thisScreenRect.Height
                    Exit For
                End If
            Next

            ' An existing window that is already visible is only repositioned.
            If Not GetCarbonWindow().IsVisible Then
                GetCarbonWindow().Show()
                Return
            End If

        ElseIf WpfScreen.AllScreens().Count() > 1 Then '只有多显时才显示
            Dim carbonWindow As New CarbonPaperWindow()
            ' Takes the right-to-left or left-to-right flow for the current language.
            carbonWindow.FlowDirection = IIf(Evdenex.Resources.LanguageManager.Current.IsRTL(), FlowDirection.RightToLeft, FlowDirection.LeftToRight)
            AddHandler carbonWindow.InsertToPage, AddressOf OnInsertToPage
            AddHandler carbonWindow.CarbonPaperAction, AddressOf ResolveCaptureValue
            AddHandler carbonWindow.Closed, AddressOf OnCarbonWindowClosed

            ' The new window fills the first non-primary screen before it is shown.
            For Each screen As WpfScreen In WpfScreen.AllScreens()
                If Not screen.IsPrimary Then
                    Dim thisScreenRect As Rect = screen.VirtualDeviceBounds

                    carbonWindow.Left = thisScreenRect.Left
                    carbonWindow.Top = thisScreenRect.Top
                    carbonWindow.Width = thisScreenRect.Width
                    carbonWindow.Height = thisScreenRect.Height
                    Exit For
                End If
            Next
            carbonWindow.Show()
            Me.SetCarbonWindow(carbonWindow)
        End If

    End Sub

    ''' <summary>
    ''' Loads the ink file into the board, then applies the background message.
    ''' </summary>
    Public Sub OnInsertToPage(inkFile As String, background As String)
        MainViewModel.Current.LoadInkFile(inkFile)
        MainViewModel.Current.ApplyBackgroundMessage(background)
    End Sub

    ''' <summary>
    ''' Answers the carbon window through the ByRef argument: for "GetScreen" it returns the cache
    ''' file name of a primary-screen capture, and other action types leave the value unchanged.
    ''' </summary>
    Public Sub ResolveCaptureValue(sender As Object, actionType As String, ByRef returnContent As Object)
        If actionType = "GetScreen" Then
            returnContent = GetInstance().CaptureToCache()
        End If
    End Sub

    ''' <summary>
    ''' Removes the three handlers and clears the field, so the next ShowCarbonWindow creates a new
    ''' window.
    ''' </summary>
    Public Sub OnCarbonWindowClosed(sender As Object, e As EventArgs)
        If Me.GetCarbonWindow() IsNot Nothing Then
            RemoveHandler GetCarbonWindow().InsertToPage, AddressOf OnInsertToPage
            RemoveHandler GetCarbonWindow().CarbonPaperAction, AddressOf ResolveCaptureValue
            RemoveHandler GetCarbonWindow().Closed, AddressOf OnCarbonWindowClosed
            Me.SetCarbonWindow(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The field is cleared here and also by the Closed handler, so it ends as Nothing in either
    ''' order.
    ''' </summary>
    Public Sub CloseCarbonWindow()
        If Me.GetCarbonWindow() IsNot Nothing Then
            Me.GetCarbonWindow().Close()
            Me.SetCarbonWindow(Nothing)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Property names are compared against decoded strings. Each case copies one setting into the
    ''' cache manager, the autosave trigger, the app state or the drawing board; the settings replay
    ''' in Initialize runs each case once.
    ''' </summary>
    Private Sub MemberSettings_PropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case StringDecoder.GetString(-2143489850)
                AppState.CacheFiles.CacheFolder = AppSettings.Current.Cache_Path
                MainViewModel.Current.IDrawBoard.LinkingFilesCacheFolder = AppState.CacheFiles.CacheFolder
            Case StringDecoder.GetString(-2143489833)
                AppState.CacheFiles.MaxCapacity = AppSettings.Current.Cache_MaxCapacity
            Case StringDecoder.GetString(-2143489906)
                PeriodicTrigger.GetInstance().SetEnabled(AppSettings.Current.AutoSave_IsEnabled)
            Case StringDecoder.GetString(-2143489881)
                PeriodicTrigger.GetInstance().SetIntervalMinutes(CDbl(AppSettings.Current.AutoSave_Interval))
            Case StringDecoder.GetString(-2143488216)
                MainViewModel.Current.IDrawBoard.HideCursorOnWriting = AppSettings.Current.HideCursorOnWriting
            Case StringDecoder.GetString(-2143489933)
                MainViewModel.Current.IDrawBoard.IsFinePenEnabled = AppSettings.Current.FinePenEnabled
                ' The fine pen case also refreshes the overlay, so the canvas overlay must exist
                ' when this setting changes.
                Me.GetCanvasOverlay().UpdateFinePenVisibility()
            Case StringDecoder.GetString(-2143490044)
                ' Stores the input mode and turns on the palm eraser only for PalmAndFinger,
                ' matching DrawingBoardSettingsBase.
                AppState.InputMode = AppSettings.Current.PalmRecognition
                MainViewModel.Current.IDrawBoard.IsPalmEraserEnabled = (AppSettings.Current.PalmRecognition = PalmRejectionMode.PalmAndFinger)
            Case StringDecoder.GetString(-2143489596)
                MainViewModel.Current.IDrawBoard.UpdateColor(ToolType.Brush, AppSettings.Current.Drawing_Brush_Color)
        End Select
    End Sub

    ''' <summary>
    ''' Formats the current and maximum cache sizes into a decoded message and shows it as an
    ''' Information notification.
    ''' </summary>
    Private Sub CapturePageCacheFilesManager_MaxCapacityNow(currentSize As Double, maxCapacity As Double)
        Me.NotifyWithKind(String.Format(StringDecoder.GetString(-2143509054), currentSize, maxCapacity), StringDecoder.GetString(-2143509036), WPFGrowlNotification.NotificationKind.Information)
    End Sub

    ''' <summary>
    ''' Forwards every key to the stroke window; keys pressed before it exists are dropped.
    ''' </summary>
    Private Sub mKeyInputWindow_KeyDown(sender As Object, e As KeyEventArgs)
        If Me.GetStrokeWindow() IsNot Nothing Then
            Me.GetStrokeWindow().OnKeyCommand(e.Key)
        End If
    End Sub

    Partial Public NotInheritable Class Placeholder
    End Class

End Class
