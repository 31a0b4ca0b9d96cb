' Hosts an ink canvas whose finished strokes move into InkEraser, which also collects erase points
' from finger moves and from an inverted stylus tip. While ink is enabled, a contact larger than
' the fist size switches the canvas to EditingMode None. The EditingModeChanged handler then
' enters a pen-only state and subscribes to the static Touch.FrameReported event. When a frame
' shows every contact lifted, a 300 ms timer restores Ink mode, which ends that state and
' unsubscribes.
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Shapes
Imports System.Windows
Imports System.Windows.Markup
Imports Evdenex.Controls

Partial Public Class InkBoardWindow
    Inherits Window

    Private Shared ReadOnly FistWidth As Double = AppState.HandSize.FistSize.Width

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        FlowDirection = AppState.Flow
        InkEraser.ErasePoints = New StylusPointCollection
        ' Inverting the stylus does not switch the canvas to erasing; InkCanvas_StylusMove handles
        ' the inverted tip instead.
        InkCanvas.EditingModeInverted = InkCanvasEditingMode.None

        '初始化暂停触屏计时器
        setupDelayEditingModeChangeTimer()
        SetupCustomCursor()
    End Sub

    Private _touchCursor As TouchCursor(Of InkCanvas)

    ''' <summary>
    ''' 光笔可用状态缓存
    ''' </summary>
    Dim s_photicPen_enable As Boolean = False

    ''' <summary>
    ''' 光笔可用状态
    ''' </summary>
    ''' <returns></returns>
    Public Function GetInkEnabled() As Boolean
        Return s_photicPen_enable
    End Function

    ''' <summary>
    ''' 设置光笔启用状态，禁用状态
    ''' </summary>
    ''' <param name="value"></param>
    Public Sub SetInkEnabled(value As Boolean)
        ' EditingModeChanged fires during the EditingMode assignment below, so the flag is set
        ' first for its handler to see the new value.
        s_photicPen_enable = value
        If value Then
            ' An alpha of 1 keeps the canvas practically invisible but gives it a non-zero
            ' background, unlike the fully transparent brush used when ink is disabled.
            InkCanvas.Background = New SolidColorBrush(Color.FromArgb(1, 0, 0, 0))
            InkCanvas.EditingMode = InkCanvasEditingMode.Ink
        Else
            InkCanvas.Background = Brushes.Transparent
            InkCanvas.EditingMode = InkCanvasEditingMode.None
        End If
    End Sub

    ''' <summary>
    ''' 立刻清空笔记
    ''' </summary>
    Public Sub ClearStrokes()
        ' The ink lives on InkEraser because InkCanvas_StrokeCollected moves every finished stroke
        ' there, so clearing InkCanvas.Strokes would not remove it.
        Me.InkEraser.Strokes.Clear()
    End Sub

    ''' <summary>
    ''' 设置笔记颜色
    ''' </summary>
    ''' <param name="hex"></param>
    Public Sub SetInkColor(hex As String)
        ' The attributes are cloned, changed and assigned back, so the previously held object
        ' stays unchanged. An unparseable hex string throws.
        Dim attr = InkCanvas.DefaultDrawingAttributes.Clone
        attr.Color = ColorConverter.ConvertFromString(hex)
        InkCanvas.DefaultDrawingAttributes = attr
    End Sub

    ''' <summary>
    ''' 手指擦除笔迹
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub InkCanvas_TouchMove(sender As Object, e As TouchEventArgs)
        If GetInkEnabled() Then
            If InkCanvas.ActiveEditingMode = InkCanvasEditingMode.Ink Then
                ' Finger positions are queued in screen coordinates, the same as on the stylus
                ' eraser path.
                Dim point = e.GetTouchPoint(InkCanvas).Position
                point = InkCanvas.PointToScreen(point)
                InkEraser.ErasePoints.Add(New StylusPoint(point.X, point.Y))
            End If
        End If
    End Sub

    ''' <summary>
    ''' 橡皮擦擦除笔迹
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub InkCanvas_StylusMove(sender As Object, e As StylusEventArgs)

        ' Only a stylus held with its eraser end down erases here.
        If e.StylusDevice.TabletDevice.Type = TabletDeviceType.Stylus AndAlso e.Inverted Then
            If GetInkEnabled() AndAlso InkCanvas.ActiveEditingMode = InkCanvasEditingMode.Ink Then
                Dim point = e.GetPosition(InkCanvas)
                point = InkCanvas.PointToScreen(point)
                InkEraser.ErasePoints.Add(New StylusPoint(point.X, point.Y))
            End If
        End If
    End Sub

    Private Sub InkCanvas_StrokeCollected(sender As Object, args As InkCanvasStrokeCollectedEventArgs)
        ' A clone goes to InkEraser and the original is removed, so InkCanvas itself never keeps
        ' finished strokes.
        InkEraser.Strokes.Add(args.Stroke.Clone)
        InkCanvas.Strokes.Remove(args.Stroke)
    End Sub

    Private Sub Grid_TouchEnter(sender As Object, e As TouchEventArgs)

        If GetInkEnabled() Then
            ' A new touch cancels any pending restore to Ink mode.
            _delayEditingModeChangeTimer.IsEnabled = False

            If Not _supportOnlyTouchPen Then

                Dim touchPoint = e.GetTouchPoint(InkCanvas)

                ' Both dimensions must exceed the fist size. With a fist size of 80 by 80, a 120
                ' by 60 contact keeps inking, while a 100 by 90 contact sets None, and
                ' EditingModeChanged then starts the pen-only state.
                If touchPoint.Size.Width > AppState.HandSize.FistSize.Width Then
                    If touchPoint.Size.Height > AppState.HandSize.FistSize.Height Then
                        InkCanvas.EditingMode = InkCanvasEditingMode.None
                    End If
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' True while ink is enabled and EditingMode is None. Fist detection is skipped until the timer
    ''' restores Ink.
    ''' </summary>
    Dim _supportOnlyTouchPen As Boolean = False

    ''' <summary>
    ''' Records whether FrameReported is attached, so the static event never receives the handler
    ''' twice.
    ''' </summary>
    Dim _frameReportedEnable As Boolean = False


    Private Sub setSupportOnlyTouchPen(ByVal v As Boolean)

        ' Acts only on an actual change. Each change also discards the queued erase points by
        ' starting a new collection.
        If _supportOnlyTouchPen <> v Then
            _supportOnlyTouchPen = v
            InkEraser.ErasePoints = New StylusPointCollection
            If v Then
                If Not _frameReportedEnable Then
                    AddHandler Touch.FrameReported, AddressOf FrameReported
                    _frameReportedEnable = True
                End If
            Else
                If _frameReportedEnable Then
                    RemoveHandler Touch.FrameReported, AddressOf FrameReported
                    _frameReportedEnable = False
                End If
            End If

        End If
    End Sub

    Private Sub FrameReported(ByVal sender As Object, ByVal e As TouchFrameEventArgs)

        Dim touchPoints = e.GetTouchPoints(Nothing)
        ' Fires once no contact in the frame is anything but Up, that is, every finger has lifted.
        If touchPoints.Where(Function(arg) arg.Action <> TouchAction.Up).Count = 0 Then
            If _supportOnlyTouchPen Then
                Me._delayEditingModeChangeTimer.IsEnabled = True
            End If
        End If
    End Sub

    Private _delayEditingModeChangeTimer As New DispatcherTimer

    Private Sub setupDelayEditingModeChangeTimer()

        ' Ink resumes 300 ms after all contacts lift, unless Grid_TouchEnter stops the timer
        ' first.
        _delayEditingModeChangeTimer.Interval = TimeSpan.FromMilliseconds(300)

        AddHandler _delayEditingModeChangeTimer.Tick,
            Sub(sender, e)
                Dim t = CType(sender, DispatcherTimer)
                ' The timer stops itself so the restore runs once per start, and the restore is
                ' skipped if ink was disabled in the meantime.
                t.IsEnabled = False
                If Me.s_photicPen_enable Then
                    InkCanvas.EditingMode = InkCanvasEditingMode.Ink
                End If
            End Sub

        AddHandler InkCanvas.EditingModeChanged,
            Sub(sender, e)
                If Me.s_photicPen_enable Then
                    ' Entering None with ink enabled starts the pen-only state; any other mode, or
                    ' disabled ink, ends it.
                    Me.setSupportOnlyTouchPen(InkCanvas.EditingMode = Controls.InkCanvasEditingMode.None)
                Else
                    Me.setSupportOnlyTouchPen(False)
                End If
            End Sub
    End Sub

    Private Sub SetupCustomCursor()

        InkCanvas.UseCustomCursor = True

        InkCanvas.Cursor = Cursors.None

        _touchCursor = New TouchCursor(Of InkCanvas)(InkCanvas, Function(s, c)
                                                                    If InkCanvas.ActiveEditingMode = InkCanvasEditingMode.Ink Then
                                                                        ' The drawing is reloaded from the resource on every
                                                                        ' call and is shown only in Ink mode.
                                                                        Dim drawingImage As DrawingImage = DirectCast(XamlReader.Load(Application.GetResourceStream(New Uri("pack://application:,,,/Resources/UI/Images/T5TouchCursor.xaml")).Stream), DrawingImage)
                                                                        Return New Image() With {
                                                                              .UseLayoutRounding = True,
                                                                              .SnapsToDevicePixels = True,
                                                                              .Width = c.Width,
                                                                              .Height = c.Height,
                                                                              .Stretch = Stretch.Fill,
                                                                              .Source = drawingImage,
                                                                              .IsHitTestVisible = False
                                                                         }
                                                                    End If

                                                                    ' Outside Ink mode the factory returns an invisible
                                                                    ' 1 by 1 rectangle. Neither element is hit-test
                                                                    ' visible, so neither takes input.
                                                                    Return New Rectangle() With {.Width = 1, .Height = 1, .IsHitTestVisible = False, .Opacity = 0}
                                                                End Function)

        AddHandler Me.Closed,
            Sub(s2, e2)
                ' Drop the cursor reference and detach the static FrameReported handler when the
                ' window closes.
                RemoveTouchCursor()
                Me.setSupportOnlyTouchPen(False)
            End Sub

    End Sub

    Private Sub RemoveTouchCursor()
        If Not IsNothing(_touchCursor) Then
            _touchCursor = Nothing
        End If
    End Sub

End Class
