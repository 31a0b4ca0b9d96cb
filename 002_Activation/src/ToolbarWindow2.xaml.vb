' Runs a small floating toolbar that reports user choices as ToolbarAction values through
' StateChanged, leaving the response to subscribers. It can be dragged and it toggles an ink
' overlay window, taken from MainController2, over AppState.WindowRect. It also cycles the ink
' color through a fixed queue, hands dropped files to MainViewModel, and sends decoded keystrokes
' to the previously active window. ActivatedWindowRecorder is what lets focus return to that
' earlier window. On newer Windows, a HID detach listener can bring the main window forward.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Evdenex.Ex

Public NotInheritable Partial Class ToolbarWindow2
    ''' <summary>
    ''' Set by the drag area and cleared by the action area's mouse-down, so the action area's
    ''' mouse-up raises ShowBoard only when no drag started in between.
    ''' </summary>
    Private isDragged As Boolean
    Private ActivatedWindowRecorder As Evdenex.Ex.ActivatedWindowRecorder
    Private inputSimulator As WindowsInput.InputSimulator = New WindowsInput.InputSimulator()
    ''' <summary>
    ''' isMouseDown and lastMousePoint track a manual drag of the window body. lastMousePoint is
    ''' kept in screen DIPs, so each move shifts Left and Top by the pointer's screen delta.
    ''' </summary>
    Private isMouseDown As Boolean = False
    Private lastMousePoint As Point
    ''' <summary>
    ''' Only stored and returned through Strokes and SetStrokes; nothing here draws these strokes.
    ''' </summary>
    Private savedStrokes As StrokeCollection
    ''' <summary>
    ''' The head of the queue is the current ink color. Rotating the queue steps through the five
    ''' colors in order and wraps around.
    ''' </summary>
    Private colorQueue As Queue(Of String) = New Queue(Of String)(New String() {
        "#FF41AB8E",
        "#FF59E85C",
        "#FFE9A734",
        "#FFE242BF",
        "#FF51C6F5"
    })

    Friend Delegate Sub StateChangedHandler(sender As Object, action As ToolbarAction)

    Friend Shadows Event StateChanged As StateChangedHandler

    Private Declare Auto Function ShowWindow Lib "user32.dll" (hWnd As IntPtr, nCmdShow As ShowCommand) As Boolean

    Public Sub New()
        InitializeComponent()
        RenderOptions.SetBitmapScalingMode(Me, BitmapScalingMode.HighQuality)
        FlowDirection = AppState.Flow
        ActivatedWindowRecorder = New Evdenex.Ex.ActivatedWindowRecorder(Me)
        AddHandler Closing, Sub(sender, e)
                                ' Closing is cancelled while AppState.IsReady is false.
                                e.Cancel = Not AppState.IsReady
                            End Sub
        ' On OS version 6.2 or later, detach notifications are filtered to HID device interfaces
        ' before they reach deviceChangedNotifier_DeviceDetached.
        If System.Environment.OSVersion.Version >= New Version(6, 2) Then
            Dim deviceChangedNotifier = New Evdenex.Ex.DeviceChangeNotifier(Me)
            deviceChangedNotifier.DeviceNotificationFilter = Function(pHandle) DeviceChangeNotifier.IsNotificationForTargetDeviceInterface(pHandle, DeviceChangeNotifier.CLASS_GUID_HID)
            AddHandler deviceChangedNotifier.DeviceDetached, AddressOf deviceChangedNotifier_DeviceDetached


            deviceChangedNotifier.IsEnabled = True
        End If

        ' Pushes the queue's first color to both the ink window and the button, so they start out
        ' matching.
        ApplyCurrentColor()
    End Sub

    Protected Overrides Sub OnPreviewGotKeyboardFocus(e As KeyboardFocusChangedEventArgs)
        MyBase.OnPreviewGotKeyboardFocus(e)
        ' Handling the preview event cancels the focus change, so the toolbar's controls never
        ' take keyboard focus away from the window that keystrokes target.
        e.Handled = True
    End Sub

    Friend Function GetLocation() As Point
        Return New Point(Left, Top)
    End Function

    Friend Sub SetLocation(location As Point)
        Left = location.X
        Top = location.Y
    End Sub

    ''' <summary>
    ''' DragMove throws if the left button is no longer down, and that exception is swallowed.
    ''' isDragged tells the action area that a drag started.
    ''' </summary>
    Private Sub DragArea_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        isDragged = True
        e.Handled = True
        Try
            DragMove()
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
        lastMousePoint = ToScreenDips(e.GetPosition(Me))
        isMouseDown = True
        ' Capturing the mouse keeps move and up events arriving after the pointer leaves the
        ' window.
        Me.CaptureMouse()
        e.Handled = True
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        If isMouseDown Then
            Dim currentPoint As Point = ToScreenDips(e.GetPosition(Me))
            ' Example: if the pointer goes from (100,50) to (110,45) in screen DIPs, the window
            ' moves 10 right and 5 up.
            Left += currentPoint.X - lastMousePoint.X
            Top += currentPoint.Y - lastMousePoint.Y
            lastMousePoint = currentPoint
        End If
    End Sub

    Protected Overrides Sub OnMouseLeftButtonUp(e As MouseButtonEventArgs)
        If isMouseDown Then
            Me.ReleaseMouseCapture()
            isMouseDown = False
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' PointToScreen returns device pixels, and dividing by the ScreenDPI scale gives the DIP units
    ''' that Left and Top use. Example: 300 px at a ScaleX of 1.5 becomes 200.
    ''' </summary>
    Public Function ToScreenDips(position As Point) As Point
        Dim screenPoint As Point = Me.PointToScreen(position)
        Return New Point(screenPoint.X / ScreenDPI.ScaleX, screenPoint.Y / ScreenDPI.ScaleY)
    End Function

    Friend Sub RaiseAction(action As ToolbarAction)
        RaiseEvent StateChanged(Me, action)
    End Sub

    Private Sub SettingsMenuItem_Click(sender As Object, e As RoutedEventArgs)
        RaiseAction(ToolbarAction.ShowSettings)
    End Sub

    Private Sub ExitMenuItem_Click(sender As Object, e As RoutedEventArgs)
        RaiseAction(ToolbarAction.ExitApp)
    End Sub

    Private Sub ActionArea_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        isDragged = False
    End Sub

    Private Sub ActionArea_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Not isDragged Then
            RaiseAction(ToolbarAction.ShowBoard)
            e.Handled = True
        End If
    End Sub

    Private Sub ShowBoardButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseAction(ToolbarAction.ShowBoard)
        e.Handled = True
    End Sub

    Private Sub MinimizeButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseAction(ToolbarAction.Minimize)
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseAction(ToolbarAction.CloseToolbar)
    End Sub

    ''' <summary>
    ''' Files come from a normal file drop or, failing that, from a virtual file group descriptor.
    ''' ShowBoard is raised once before any file is handled. A PPT file plays as a slideshow only
    ''' when the slideshow command can execute. Other known kinds are inserted, unknown kinds are
    ''' skipped, and a drop in neither format does nothing.
    ''' </summary>
    Private Sub Grid_Drop(sender As Object, e As DragEventArgs)
        Dim action As ToolbarAction = ToolbarAction.ShowBoard
        Dim files As String() = Nothing
        If e.Data.GetDataPresent(System.Windows.Forms.DataFormats.FileDrop) Then
            files = CType(e.Data.GetData(System.Windows.Forms.DataFormats.FileDrop), String())
        ElseIf Evdenex.Controls.VirtualFileDragDrop.IDataObjectExtension.GetDataPresentAsFileGroupDescriptorW(e.Data) Then
            files = Evdenex.Controls.VirtualFileDragDrop.IDataObjectExtension.GetDataAsFileDrop(e.Data)
        End If
        If files IsNot Nothing Then
            RaiseAction(action)
            For Each file As String In files
                Dim kind As ResourceType = UiHelpers.GetFileKind(file)
                If kind = ResourceType.PPT Then
                    If MainViewModel.Current.UtilitySlideshowCommand.CanExecute(Nothing) Then
                        MainViewModel.Current.PlaySlideshowFile(file)
                    End If
                ElseIf kind <> ResourceType.Unkonwn Then
                    MainViewModel.Current.Insert(file, Nothing, Nothing, kind)
                End If
            Next
        End If
    End Sub

    Public Function Strokes() As StrokeCollection
        Return savedStrokes
    End Function

    Public Sub SetStrokes(value As StrokeCollection)
        savedStrokes = value
    End Sub

    Private Sub ClearInk()
        MainController2.GetInstance().GetKeyInputWindow().ClearStrokes()
    End Sub

    ''' <summary>
    ''' Waits 50 ms through a one-shot DispatcherTimer. A background thread then marshals back to
    ''' the UI dispatcher, refocuses the previously active window and sends one of two decoded key
    ''' strings with SendWait. isNext chooses the string: HideFloating passes True and ShowFloating
    ''' passes False.
    ''' </summary>
    Private Sub SendKeyToPreviousWindow(isNext As Boolean)
        Dim timer As DispatcherTimer = New DispatcherTimer()
        AddHandler timer.Tick, Sub(sender, e)
                                   timer.Stop()
                                   Dim worker As Thread = New Thread(Sub()
                                                                         Application.Current.Dispatcher.Invoke(Sub()
                                                                                                                   ActivatedWindowRecorder.FocusToPreviousWindow()
                                                                                                                   If isNext Then
                                                                                                                       System.Windows.Forms.SendKeys.SendWait(StringDecoder.GetString(-2143495445))
                                                                                                                   Else
                                                                                                                       System.Windows.Forms.SendKeys.SendWait(StringDecoder.GetString(-2143495436))
                                                                                                                   End If
                                                                                                               End Sub)
                                                                     End Sub) With {.IsBackground = True}
                                   worker.Start()
                               End Sub
        timer.Interval = TimeSpan.FromMilliseconds(50)
        timer.Start()
    End Sub

    ''' <summary>
    ''' Enabling sizes the ink window to AppState.WindowRect, turns ink on and focuses it. Disabling
    ''' turns ink off and returns focus to the earlier window.
    ''' </summary>
    Private Sub SetInkMode(enabled As Boolean)
        Dim inkWindow As InkBoardWindow = MainController2.GetInstance().GetKeyInputWindow()
        If enabled Then
            inkWindow.Left = AppState.WindowRect.Left
            inkWindow.Top = AppState.WindowRect.Top
            inkWindow.Width = AppState.WindowRect.Width
            inkWindow.Height = AppState.WindowRect.Height
            inkWindow.SetInkEnabled(True)
            inkWindow.Focus()
        Else
            inkWindow.SetInkEnabled(False)
            ActivatedWindowRecorder.FocusToPreviousWindow()
        End If
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        ClearInk()
        MainController2.GetInstance().GetKeyInputWindow().Focus()
    End Sub

    Private Sub ShowFloatingButton_Click(sender As Object, e As RoutedEventArgs)
        ShowFloating()
    End Sub

    Private Sub HideFloatingButton_Click(sender As Object, e As RoutedEventArgs)
        HideFloating()
    End Sub

    Friend Sub ShowFloating()
        ClearInk()
        SendKeyToPreviousWindow(False)
    End Sub

    Friend Sub HideFloating()
        ClearInk()
        SendKeyToPreviousWindow(True)
    End Sub

    ''' <summary>
    ''' Whatever key arrives, this clears ink, unchecks the pin toggle, which turns ink mode off
    ''' through its Unchecked handler if it was checked, and refocuses the earlier window.
    ''' </summary>
    Friend Sub OnKeyCommand(pressedKey As Key)
        ResetPinToggle()
        ActivatedWindowRecorder.FocusToPreviousWindow()
    End Sub

    Private Sub PinToggle_Checked(sender As Object, e As RoutedEventArgs)
        SetInkMode(True)
    End Sub

    Private Sub PinToggle_Unchecked(sender As Object, e As RoutedEventArgs)
        SetInkMode(False)
    End Sub

    Private Sub Window_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' Hiding the toolbar always turns ink mode off. Showing it restores ink mode to match the
        ' pin toggle.
        If e.NewValue = False Then
            SetInkMode(False)
        Else
            SetInkMode(PinToggle.IsChecked.Value)
        End If
    End Sub

    Private Sub ColorButton_Click(sender As Object, e As RoutedEventArgs)
        Dim clickedButton As Button = CType(sender, Button)
        ' Rotates the queue by one, so the next color becomes current. After one click the head is
        ' "#FF59E85C"; after five clicks it is "#FF41AB8E" again.
        Dim color As String = colorQueue.Dequeue()
        colorQueue.Enqueue(color)
        ApplyCurrentColor()
    End Sub

    Private Sub ApplyCurrentColor()
        Dim colorText As String = colorQueue.Peek()
        MainController2.GetInstance().GetKeyInputWindow().SetInkColor(colorText)
        ColorButton.Background = New SolidColorBrush(CType(ColorConverter.ConvertFromString(colorText), Color))
    End Sub

    Friend Sub ResetPinToggle()
        ClearInk()
        PinToggle.IsChecked = False
    End Sub

    ''' <summary>
    ''' Lowercases the device interface path and reads fixed slices: characters 12–15 as the vendor
    ''' ID and 21–24 as the product ID. These offsets fit a path shaped like
    ''' "\\?\hid#vid_xxxx&amp;pid_yyyy". When both slices match the decoded IDs and the toolbar is
    ''' visible, the ShowWindow command runs on the UI thread.
    ''' </summary>
    Private Sub deviceChangedNotifier_DeviceDetached(handle As IntPtr)
        Dim classGuid As Guid = Guid.Empty
        Dim deviceName As String = String.Empty
        Dim friendlyName As String = String.Empty
        If DeviceChangeNotifier.TryGetDeviceInterface(handle, classGuid, deviceName, friendlyName) Then
            deviceName = deviceName.ToLower()
            Dim vendorId As String = deviceName.Substring(12, 4)
            Dim productId As String = deviceName.Substring(21, 4)
            If vendorId = StringDecoder.GetString(-2143495563) AndAlso productId = StringDecoder.GetString(-2143495680) AndAlso Me.IsVisible Then
                Application.Current.Dispatcher.Invoke(Sub()
                                                          ActionRunner.GetInstance().Execute(Evdenex.Board.EnumCommandString.ShowWindow)
                                                      End Sub)
            End If
        End If
    End Sub
End Class
