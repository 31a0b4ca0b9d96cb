' The window hosts the board content and a toolbar canvas, and it switches between an opaque
' full-screen mode and a transparent topmost widget mode, both placed at AppState.WindowRect. When
' AppState.IsDirty is false, a TouchEnter handler sorts each new touch by its contact size. A palm
' sets an erase size, runs the MultiTouch command and subscribes to Touch.FrameReported. Once a
' frame shows every contact lifted, palmTimer waits 300 ms, unsubscribes and runs HandUp. When
' IsDirty is true, the window instead watches HID device arrivals and replays a pulse animation on
' a random timer, while keys and an inverted stylus switch between Select and the drawing tools.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Animation
Imports System.IO
Imports Evdenex.Ex
Imports System.Windows.Threading

Partial Public Class ToolbarWindow
    ''' <summary>
    ''' Only SetWindowMode writes this field, so GetWindowMode returns the last mode requested, not
    ''' one read back from the window's properties.
    ''' </summary>
    Private currentWindowMode As ToolbarWindow.WindowMode
    ''' <summary>
    ''' The timer gets its interval and Tick handler only in InitPalmTimer, which runs only when
    ''' AppState.IsDirty is false.
    ''' </summary>
    Private palmTimer As DispatcherTimer = New DispatcherTimer()
    ''' <summary>
    ''' Touch.FrameReported is a static event, so this flag keeps OnTouchFrameReported from being
    ''' added twice; the palm timer's Tick clears it after removing the handler.
    ''' </summary>
    Private frameReportedAttached As Boolean = False
    Private palmTouchId As Integer
    ''' <summary>
    ''' This stays Nothing until StartRandomPulse runs with IsDirty set, and each later call
    ''' replaces it with a new timer.
    ''' </summary>
    Private pulseTimer As DispatcherTimer = Nothing

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        Me.FlowDirection = AppState.Flow

        ' The icon is set only if the file exists in the application's base directory; otherwise
        ' the window keeps its default icon.
        Dim iconFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "3w8.icon")
        If File.Exists(iconFile) Then
            Me.Icon = New BitmapImage(New Uri(iconFile))
        End If

        ' This waits for Loaded because StartRandomPulse checks MainGrid.IsVisible, which is false
        ' before the window is shown.
        AddHandler Me.Loaded, Sub()
                                  StartRandomPulse()
                                  RegisterFileRequest()
                              End Sub
        ' Alt+F4 held during closing asks the view model to exit, but the close itself is still
        ' cancelled until AppState.IsReady is true.
        AddHandler Me.Closing, Sub(sender, e)
                                   If (Keyboard.Modifiers And ModifierKeys.Alt) AndAlso Keyboard.IsKeyDown(Key.F4) Then
                                       MainViewModel.Current.Exit()
                                   End If
                                   e.Cancel = Not AppState.IsReady
                               End Sub

        ' This also moves and sizes the window to AppState.WindowRect before it is first shown.
        SetWindowMode(ToolbarWindow.WindowMode.FullScreen)

        ' Exactly one of two setups runs: the HID device listener when IsDirty is true, or palm
        ' rejection on touch otherwise.
        If AppState.IsDirty Then
            Dim devicesListener = New Evdenex.Ex.DeviceChangeNotifier(Me)
            ' Only notifications for HID-class device interfaces pass the filter; the other two
            ' criteria are left as Nothing.
            devicesListener.DeviceNotificationFilter = Function(a)
                                                           Return (DeviceChangeNotifier.IsNotificationForTargetDeviceInterface(a, DeviceChangeNotifier.CLASS_GUID_HID, Nothing, Nothing))
                                                       End Function
            AddHandler devicesListener.DeviceAttached, Sub(a)
                                                           ' Each HID attachment calls
                                                           ' TryDisableWPFTabletSupport again.
                                                           Evdenex.Ex.Tablet.TabletHelper.TryDisableWPFTabletSupport()
                                                       End Sub
            devicesListener.IsEnabled = True
        Else
            AddHandler RootWindow.TouchEnter,
                Sub(obj As Object, e As TouchEventArgs)
                    ' Contact size matters only in PalmOnly mode; other input modes leave touches
                    ' to the board untouched here.
                    If AppState.InputMode = PalmRejectionMode.PalmOnly Then
                        ' A new touch cancels a pending palm timer, so HandUp is not run
                        ' for a palm that was already lifted.
                        palmTimer.IsEnabled = False
                        ' A touch is ignored while the board is already multi-touching, which
                        ' covers a palm in progress, or while the Select tool is active.
                        If Not MainViewModel.Current.IDrawBoard.IsMultiTouching AndAlso MainViewModel.Current.IDrawBoard.CurrentTool <> Evdenex.DrawingInterface.ToolType.Select Then
                            Dim point As TouchPoint = e.GetTouchPoint(Nothing)
                            Dim isPalmDown As Boolean = False
                            ' Both sides must be below MaxSize; a larger contact is never a palm
                            ' and ends in PalmEraseState None below.
                            If point.Size.Width < AppState.HandSize.MaxSize.Width AndAlso point.Size.Height < AppState.HandSize.MaxSize.Height Then
                                ' Under "i1", fixed thresholds replace HandSize, and either side
                                ' is enough. For example, 160×100 exceeds 150 wide, so it gets an
                                ' 88×88 eraser; 120×100 exceeds 110, so it gets 44×44; 100×100 is
                                ' not a palm.
                                If AppState.LastMessage = "i1" Then
                                    'i1
                                    If point.Size.Width > 150 OrElse point.Size.Height > 160 Then
                                        palmTouchId = point.TouchDevice.Id
                                        AppState.PalmEraseState = EraseState.Erasing
                                        ' The MultiTouch command runs before EraseSize is
                                        ' assigned, in all three palm branches.
                                        ActionRunner.GetInstance().Execute(Evdenex.Board.EnumCommandString.MultiTouch)
                                        MainViewModel.Current.IDrawBoard.EraseSize = New Size(88, 88)
                                        isPalmDown = True
                                    ElseIf point.Size.Width > 110 OrElse point.Size.Height > 120 Then
                                        palmTouchId = point.TouchDevice.Id
                                        AppState.PalmEraseState = EraseState.Erasing
                                        ActionRunner.GetInstance().Execute(Evdenex.Board.EnumCommandString.MultiTouch)
                                        MainViewModel.Current.IDrawBoard.EraseSize = New Size(44, 44)
                                        isPalmDown = True
                                    End If
                                Else
                                    ' Both sides must exceed FistSize. As an example, with
                                    ' FistSize 60×60 and PalmSize 120×120: a 100×90 touch misses
                                    ' PalmSize but is over 80 both ways, so it gets 80×80; a 70×90
                                    ' touch falls back to FistSize.
                                    If (point.Size.Width > AppState.HandSize.FistSize.Width AndAlso point.Size.Height > AppState.HandSize.FistSize.Height) Then
                                        palmTouchId = point.TouchDevice.Id
                                        AppState.PalmEraseState = EraseState.Erasing
                                        ActionRunner.GetInstance().Execute(Evdenex.Board.EnumCommandString.MultiTouch)
                                        If point.Size.Width > AppState.HandSize.PalmSize.Width AndAlso point.Size.Height > AppState.HandSize.PalmSize.Height Then
                                            MainViewModel.Current.IDrawBoard.EraseSize = AppState.HandSize.PalmSize
                                        ElseIf point.Size.Width > 80 AndAlso point.Size.Height > 80 Then
                                            MainViewModel.Current.IDrawBoard.EraseSize = New Size(80, 80)
                                        Else
                                            MainViewModel.Current.IDrawBoard.EraseSize = AppState.HandSize.FistSize
                                        End If
                                        isPalmDown = True
                                    End If
                                End If
                            End If
                            ' FrameReported is attached on the first palm only; while it stays
                            ' attached, later palms just update the erase state and size.
                            If isPalmDown Then
                                If Not frameReportedAttached Then
                                    AddHandler Touch.FrameReported, AddressOf OnTouchFrameReported
                                    frameReportedAttached = True
                                    Return
                                End If
                            Else
                                ' Any touch judged not to be a palm clears the erase state, even
                                ' right after a palm.
                                AppState.PalmEraseState = EraseState.None
                            End If
                        End If
                    End If
                End Sub

            InitPalmTimer()
        End If

        ' The canvas layer stays collapsed unless AppState.LastMessage equals Key01 or Key23.
        CanvasLayer.Visibility = Visibility.Collapsed
        If AppState.LastMessage = ResourceKeys.Key01 Then
            CanvasLayer.Visibility = Visibility.Visible
        Else
            If AppState.LastMessage = ResourceKeys.Key23 Then
                CanvasLayer.Visibility = Visibility.Visible
            End If
        End If
    End Sub

    Friend Function GetWindowMode() As ToolbarWindow.WindowMode
        Return currentWindowMode
    End Function

    Friend Sub SetWindowMode(ByVal value As ToolbarWindow.WindowMode)
        currentWindowMode = value
        Select Case value
            Case ToolbarWindow.WindowMode.FullScreen
                ' Full screen is topmost only once AppState.IsSlideshowLoaded; the widget is always topmost
                ' and stays out of the taskbar.
                Me.Topmost = AppState.IsSlideshowLoaded
                Me.ShowInTaskbar = True
                Me.WindowStyle = Windows.WindowStyle.None
                ' WPF lets AllowsTransparency change only before the window is first shown, and
                ' transparency requires WindowStyle None, which both modes set.
                Me.AllowsTransparency = False
                Me.Background = Brushes.White
                Me.ResizeMode = Windows.ResizeMode.NoResize
            Case ToolbarWindow.WindowMode.Widget
                Me.Topmost = True
                Me.ShowInTaskbar = False
                Me.WindowStyle = Windows.WindowStyle.None
                Me.AllowsTransparency = True
                Me.Background = Brushes.Transparent
                Me.ResizeMode = Windows.ResizeMode.NoResize
        End Select

        ' Restoring to Normal first makes the bounds below apply to the visible window rather than
        ' only to its restore bounds.
        Me.WindowState = Windows.WindowState.Normal

        Dim windowRect As Rect = AppState.WindowRect
        Me.Left = windowRect.Left
        Me.Top = windowRect.Top
        Me.Width = windowRect.Width
        Me.Height = windowRect.Height
    End Sub

    Friend Function GetContent() As Object
        Return ContentHost.Content
    End Function

    Friend Sub SetContent(ByVal value As Object)
        ContentHost.Content = value
    End Sub

    ''' <summary>
    ''' This is the same RootGrid whose visibility ApplyPanelLayout switches by dock side.
    ''' </summary>
    Friend Function GetOverlayGrid() As Grid
        Return RootGrid
    End Function

    ''' <summary>
    ''' The canvas that holds the PageToolbar, placed on it by Canvas.Left and Canvas.Top.
    ''' </summary>
    Friend Function GetToolbarCanvas() As Canvas
        Return IndicatorCanvas
    End Function

    ''' <summary>
    ''' The notification area that shows MainController2's growl messages.
    ''' </summary>
    Friend Function GetNotifications() As WPFGrowlNotification.GrowlNotifications
        Return Notifications
    End Function

    ''' <summary>
    ''' The canvas layer, hidden while a slideshow plays on the board.
    ''' </summary>
    Friend Function GetOverviewCanvas() As Canvas
        Return CanvasLayer
    End Function

    ''' <summary>
    ''' Brings the board back: the program switches to the HomeScreen mode, which shows this window.
    ''' </summary>
    Friend Sub ShowBoard()
        MainController2.GetInstance().SetMode(DisplayMode.HomeScreen)
    End Sub

    ''' <summary>
    ''' Closes the menu popup when the toolbar selects a pen, so the board is free to draw on.
    ''' </summary>
    Friend Sub CloseMenuPopup()
        MenuPopup.IsOpen = False
    End Sub

    Private Sub InitPalmTimer()
        ' HandUp runs only after all contacts have stayed lifted for 300 ms; a new TouchEnter in
        ' PalmOnly mode disables the timer and cancels it.
        palmTimer.Interval = TimeSpan.FromMilliseconds(300)
        AddHandler palmTimer.Tick, Sub(sender, e)
                                       ' The timer stops itself, so each arming runs HandUp once.
                                       CType(sender, DispatcherTimer).IsEnabled = False

                                       ' The frame handler is removed here so the next palm touch
                                       ' attaches it again through TouchEnter.
                                       If frameReportedAttached Then
                                           RemoveHandler Touch.FrameReported, AddressOf OnTouchFrameReported
                                           frameReportedAttached = False
                                       End If

                                       ActionRunner.GetInstance().Execute(Evdenex.Board.EnumCommandString.HandUp)
                                   End Sub
    End Sub

    ''' <summary>
    ''' The timer is armed only when no point in the frame has an action other than Up (an empty
    ''' frame counts too) and the board still reports multi-touch.
    ''' </summary>
    Private Sub OnTouchFrameReported(ByVal sender As Object, ByVal e As TouchFrameEventArgs)
        Dim points As TouchPointCollection = e.GetTouchPoints(Nothing)
        If points.Where(Function(tp)
                            Return tp.Action <> TouchAction.Up
                        End Function).Count = 0 Then
            If MainViewModel.Current.IDrawBoard.IsMultiTouching Then
                palmTimer.IsEnabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Modifiers are compared for equality, so Ctrl+Shift+Alt+D toggles the tool only with exactly
    ''' those three keys, and F5 toggles playback only with Shift alone.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)

        If MainViewModel.Current.IDrawBoard IsNot Nothing Then
            If e.Key = Key.D AndAlso e.KeyboardDevice.Modifiers = (ModifierKeys.Control Or ModifierKeys.Shift Or ModifierKeys.Alt) Then
                If MainViewModel.Current.IDrawBoard.CurrentTool = Evdenex.DrawingInterface.ToolType.Select Then
                    ' Leaving Select goes back to the previous tool when CanEnterDraw accepts it;
                    ' otherwise it falls back to the pen.
                    If ActionRunner.CanEnterDraw(MainViewModel.Current.IDrawBoard.PrevTool) Then
                        MainViewModel.Current.SetPrevTool()
                    Else
                        MainViewModel.Current.SetDrawingTool(Evdenex.DrawingInterface.ToolType.Pen, False)
                    End If
                Else
                    MainViewModel.Current.SetDrawingTool(Evdenex.DrawingInterface.ToolType.Select, False)
                End If
            ElseIf e.Key = Key.F5 AndAlso e.KeyboardDevice.Modifiers = ModifierKeys.Shift Then
                Dim iPaper As Evdenex.DrawingInterface.IDrawingPaper = MainViewModel.Current.IDrawBoard.DrawingPapers.CurrentPaper
                If iPaper IsNot Nothing Then
                    iPaper.TogglePlay()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The button's Tag is passed as the side name to the PageToolbar expected as IndicatorCanvas's
    ''' first child; any exception from the lookup, cast or alignment is caught and ignored.
    ''' </summary>
    Protected Sub OnToolButtonClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim btn As Button = sender
        Try
            CType(IndicatorCanvas.Children(0), PageToolbar).AlignToSide(CStr(btn.Tag))
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Top and Bottom show both grids, Right hides only HintGrid, and Left hides only RootGrid.
    ''' </summary>
    Friend Sub ApplyPanelLayout(ByVal location As Point, ByVal side As PageToolbar.DockSide)
        Select Case side
            Case PageToolbar.DockSide.Top
                RootGrid.Visibility = Visibility.Visible
                HintGrid.Visibility = Visibility.Visible
            Case PageToolbar.DockSide.Right
                RootGrid.Visibility = Visibility.Visible
                HintGrid.Visibility = Visibility.Collapsed
            Case PageToolbar.DockSide.Left
                RootGrid.Visibility = Visibility.Collapsed
                HintGrid.Visibility = Visibility.Visible
            Case PageToolbar.DockSide.Bottom
                RootGrid.Visibility = Visibility.Visible
                HintGrid.Visibility = Visibility.Visible
        End Select
    End Sub

    ''' <summary>
    ''' Any exception from GetCurrentState leaves the state Stopped, so the storyboard is begun; a
    ''' running pulse is left alone.
    ''' </summary>
    Friend Sub StartRandomPulse()
        If AppState.IsDirty Then
            If MainGrid.IsVisible Then
                Dim pulse As Storyboard = MainGrid.FindResource("PulseAnimation")
                Dim state As ClockState = ClockState.Stopped
                Try
                    state = pulse.GetCurrentState()
                Catch
                End Try
                If state = ClockState.Stopped Then pulse.Begin()
            End If


            ' The old timer is stopped before it is replaced, so two random chains never run at
            ' once.
            If pulseTimer IsNot Nothing Then
                pulseTimer.Stop()
                pulseTimer = Nothing
            End If

            pulseTimer = New DispatcherTimer()
            ' Rnd is in [0, 1), so the interval is 1 to 5 whole minutes. For example, Rnd 0.73
            ' gives 4.65, which floors to 4 minutes.
            pulseTimer.Interval = TimeSpan.FromMinutes(CInt(Int((5 * Rnd()) + 1)))
            ' Each tick calls StartRandomPulse again, which builds a new timer, so the pulse
            ' repeats for as long as IsDirty holds; while MainGrid is hidden, only the timer is
            ' re-armed.
            AddHandler pulseTimer.Tick, Sub()
                                            pulseTimer.Stop()
                                            StartRandomPulse()
                                        End Sub

            pulseTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' This pairs with OnSliderPreviewMouseUp: the Before and After records bracket one slider drag
    ''' on the current paper under the same label.
    ''' </summary>
    Private Sub OnSliderPreviewMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        MainViewModel.Current.IDrawBoard.DrawingPapers.CurrentPaper.RecordPaperPramsBeforeChanged("苹果自带灯光插件记录亮度值")
    End Sub

    Private Sub OnSliderPreviewMouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        MainViewModel.Current.IDrawBoard.DrawingPapers.CurrentPaper.RecordPaperPramsAfterChanged("苹果自带灯光插件记录亮度值")
    End Sub

    ''' <summary>
    ''' The inverted end of the stylus switches a drawing tool to Select unless palm recognition is
    ''' Disable; OnRootStylusUp restores the previous tool.
    ''' </summary>
    Private Sub OnRootPreviewStylusDown(ByVal sender As Object, ByVal e As StylusDownEventArgs)
        If e.Inverted AndAlso MainViewModel.Current.IDrawBoard IsNot Nothing AndAlso MainViewModel.Current.PalmRecognition <> PalmRejectionMode.Disable AndAlso
            ActionRunner.CanEnterDraw(MainViewModel.Current.IDrawBoard.CurrentTool) Then
            MainViewModel.Current.SetDrawingTool(Evdenex.DrawingInterface.ToolType.Select, False)
        End If
    End Sub

    Private Sub OnRootStylusUp(ByVal sender As Object, ByVal e As StylusEventArgs)
        If e.Inverted AndAlso MainViewModel.Current.IDrawBoard IsNot Nothing AndAlso MainViewModel.Current.PalmRecognition <> PalmRejectionMode.Disable AndAlso
            MainViewModel.Current.IDrawBoard.CurrentTool = Evdenex.DrawingInterface.ToolType.Select Then
            MainViewModel.Current.SetPrevTool()
        End If
    End Sub

    Private Sub OnMenuButtonClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        OpenMenuPopup()
    End Sub

    Private Sub OnClosePopupButtonClick(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MenuPopup.IsOpen = False
    End Sub

    Private Sub RegisterFileRequest()
        ' The handler hands back the path of a temp file named from the current time, or an empty
        ' string if saving fails. The file is not deleted here.
        AddHandler SharePanel.RequestFile, Sub(s, e)
                                               Dim getPath = Function() As String
                                                                 Dim result As String
                                                                 ' The file name is the current time, formatted with
                                                                 ' a pattern from StringDecoder, followed by a suffix
                                                                 ' that also comes from StringDecoder.
                                                                 Dim tempFile As String = IO.Path.Combine(IO.Path.GetTempPath(), DateTime.Now.ToString(StringDecoder.GetString(-2143492103)) & StringDecoder.GetString(-2143492206))
                                                                 ' The handler looks only at the Boolean from
                                                                 ' SaveByExtension; a failed save yields the empty
                                                                 ' string.
                                                                 If MainViewModel.Current.SaveByExtension(tempFile) Then
                                                                     result = tempFile
                                                                 Else
                                                                     result = String.Empty
                                                                 End If
                                                                 Return result
                                                             End Function
                                               e.FilePath = getPath()
                                           End Sub
    End Sub

    ''' <summary>
    ''' The menu is centred over this window, and a second call while it is open does nothing;
    ''' CloseMenuPopup and the close button both shut it.
    ''' </summary>
    Friend Sub OpenMenuPopup()
        If Not MenuPopup.IsOpen Then
            MenuPopup.PlacementTarget = Me
            MenuPopup.Placement = Primitives.PlacementMode.Center
            MenuPopup.IsOpen = True
        End If
    End Sub
End Class
