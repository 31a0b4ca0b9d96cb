' Positions a floating, draggable toolbar on a Canvas and fills its split-button menus with
' drawing tools, erasers, backgrounds, pages, catalog-based pens and tools, languages and themes.
' On the first Loaded, InitializeToolbar places it near the lower right of its screen and builds
' the menus from ButtonManager lists, the material library folder, registry-located catalog files
' and a SettingsStore; ten seconds later it loads the catalog menus through ReloadToolMenus.
' Position lives in the Canvas.Left/Top attached properties. SnapToEdge turns that position into a
' DockSide and a PopupPlacement and raises PopupPlacementChanged with a screen point, while edge
' slides animate Canvas.Left. Draw-board state comes back in through RefreshToolStates, and a
' language switch rebuilds the background and catalog menus.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging
Imports System.Windows.Navigation
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports Evdenex.Controls
Imports Evdenex.Controls.ColorPicker2
Imports Evdenex.Controls.FolderTree
Imports Evdenex.DrawingInterface
Imports Evdenex.Ex
Imports Evdenex.Res.FileLocationHelper
Imports Evdenex.Resources
Imports Evdenex.UI.Buttons
Imports Technewlogic.WpfDialogManagement

Partial Public NotInheritable Class PageToolbar
    Inherits UserControl

    ''' <summary>
    ''' 悬浮工具条PopupPlacement值发生变化的委托
    ''' </summary>
    ''' <param name="p">悬浮工具条左上角的坐标</param>
    ''' <param name="side">悬浮工具条位于屏幕的哪侧</param>
    Public Delegate Sub PositionHandler(p As Point, side As DockSide)

    ''' <summary>
    ''' Handlers of CommandRequested receive the toolbar and the display mode that one of its
    ''' buttons asked for; RequestDisplayMode raises it with Me as sender.
    ''' </summary>
    Public Delegate Sub CommandHandler(sender As Object, mode As DisplayMode)

    ''' <summary>
    ''' Raised by RequestDisplayMode, only while AppState.IsSlideshowLoaded is false.
    ''' </summary>
    Public Event CommandRequested As CommandHandler

    ''' <summary>
    ''' 悬浮工具条PopupPlacement值发生变化的事件
    ''' </summary>
    Public Event PopupPlacementChanged As PositionHandler

    ''' <summary>
    ''' 悬浮工具条所位于屏幕的哪侧
    ''' </summary>
    Private position As DockSide = DockSide.Right
    ''' <summary>
    ''' True from the start of an edge slide until its Completed handler runs. Meanwhile SnapToEdge
    ''' returns at once, so Left values read mid-slide neither change the side nor raise
    ''' PopupPlacementChanged.
    ''' </summary>
    Private isSnapAnimating As Boolean = False
    ''' <summary>
    ''' Set after the first Loaded runs InitializeToolbar, so a later Loaded does not add the menu
    ''' items a second time. The drag setup before it still runs on every Loaded.
    ''' </summary>
    Private isInitialize As Boolean = False
    ''' <summary>
    ''' Folder read from the registry by GetBuiltInPenTypePath. It stays empty until that read
    ''' succeeds, and the catalog file, icons and pen files of the built-in pen menu are resolved
    ''' against it.
    ''' </summary>
    Private buildIn_PenTypePath As String = String.Empty
    ''' <summary>
    ''' 内置的批注样式文件路径
    ''' </summary>
    Private buildIn_PenTypeFilePath As String
    Private thumbnailFromFileSystem As AutoResetEvent = New AutoResetEvent(True)

    ''' <summary>
    ''' Counts LoadBuiltInPenTypes calls that arrive while a load pass is under way. Each pass
    ''' resets it to zero at its start and repeats while it is non-zero at its end.
    ''' </summary>
    Private builtIn_LoadCount As Integer = 0
    ''' <summary>
    ''' 是否正在加载内置的批注样式
    ''' </summary>
    Private isLoadingBuiltIn_PenType As Boolean = False

    ''' <summary>
    ''' 自定义素材库可能所在的位置
    ''' </summary>
    Private materialPath As String = String.Empty
    ''' <summary>
    ''' Page-list touch drag state: touchStartPoint is taken at touch down, which also re-arms
    ''' isTouchDragReady; vertical movement past the system threshold clears the flag until the next
    ''' touch down.
    ''' </summary>
    Private isTouchDragReady As Boolean = True
    Private touchStartPoint As Point

    ''' <summary>
    ''' 默认背景备份的后缀
    ''' </summary>
    Private ReadOnly bakExtension As String = StringDecoder.GetString(-2143500942)

    ''' <summary>
    ''' The background button marked IsFavorite for the saved default background. The set-as-default
    ''' handler clears the mark on the previous button before moving it, and LoadBackgroundButtons
    ''' resets this field before rebuilding.
    ''' </summary>
    Private favoriteRadioButton As CustomRadioButton

    ''' <summary>
    ''' 素材库的根文件夹路径
    ''' </summary>
    Private materialLibraryFolderPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143488814))
    ''' <summary>
    ''' Maps a catalog folder's full path to its display text; GetCustomDefineFileFolder refills it
    ''' through AddFolderNames and copies it into
    ''' FileSystemObjectViewModel.CustomFolderNameDictionary.
    ''' </summary>
    Private _CustomFolderNameDictionary As New Dictionary(Of String, String)

    ''' <summary>
    ''' False while the tool panel is shown; WidthFlip reads it to choose between collapse and
    ''' expand, then inverts it.
    ''' </summary>
    Private isToolPanelCollapsed As Boolean = False

    ''' <summary>
    ''' Default is PlacementMode.Right. Only the CLR setter below also updates
    ''' SplitButtonService.Placement, so values set through SetValue, bindings or styles reach this
    ''' property alone.
    ''' </summary>
    Public Shared ReadOnly PopupPlacementProperty As DependencyProperty = DependencyProperty.Register(StringDecoder.GetString(-2143500967), GetType(PlacementMode), GetType(PageToolbar), New PropertyMetadata(PlacementMode.Right))

    ''' <summary>
    ''' The scaling mode is set after InitializeComponent so it covers the tree built from XAML;
    ''' HighQuality applies to bitmaps in this control drawn at a size other than their own.
    ''' </summary>
    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。
        RenderOptions.SetBitmapScalingMode(Me, BitmapScalingMode.HighQuality)
        ' The toolbar starts at the saved scale; the ToolbarScale setting applies later changes.
        Me.RefreshToolbarScale(AppSettings.Current.View_ToolbarScaleFactor)
    End Sub

    ''' <summary>
    ''' 悬浮工具条所位于屏幕的左侧或右侧
    ''' </summary>
    Public Property PopupPlacement As PlacementMode
        Get
            Return GetValue(PopupPlacementProperty)
        End Get
        Set(value As PlacementMode)
            ' SplitButtonService.Placement is reached through the type name, so it is one shared
            ' value: each assignment here changes it for every reader of that service, not only
            ' for this toolbar.
            Evdenex.Controls.SplitButtonService.Placement = value
            SetValue(PopupPlacementProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Canvas.Left of this control. An unset (NaN) value reads as 0, so the edge arithmetic in
    ''' SnapToEdge and ClampToScreen works before the first placement.
    ''' </summary>
    Public Property Left() As Double
        Get
            Dim l = Canvas.GetLeft(Me)
            Return If(Double.IsNaN(l), 0, l)
        End Get
        Set(ByVal value As Double)
            Canvas.SetLeft(Me, value)
        End Set
    End Property

    ''' <summary>
    ''' Same rule as Left: an unset Canvas.Top reads as 0.
    ''' </summary>
    Public Property Top() As Double
        Get
            Dim l = Canvas.GetTop(Me)
            Return If(Double.IsNaN(l), 0, l)
        End Get
        Set(ByVal value As Double)
            Canvas.SetTop(Me, value)
        End Set
    End Property

    ''' <summary>
    ''' 隐藏时关闭所有展开的弹出面板
    ''' </summary>
    Private Sub IsVisible_Changed(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        ' Hiding the toolbar closes the five split-button popups. Only the pen-type popup is
        ' unpinned as well; the other four keep their pin state.
        If e.NewValue = False Then
            If Me.splitBtnPenType.IsPinned Then
                Me.splitBtnPenType.IsPinned = False
            End If

            Me.splitBtnPenType.IsPopupOpened = False
            Me.splitBtnPenErase.IsPopupOpened = False
            Me.splitBtnUtilities.IsPopupOpened = False
            Me.splitBtnBackground.IsPopupOpened = False
            Me.splitBtnPageThumb.IsPopupOpened = False
        End If
    End Sub

    ''' <summary>
    ''' 判断悬浮工具条位于屏幕的左侧还是右侧
    ''' </summary>
    Friend Sub SnapToEdge()
        ' An edge slide is running; its Completed handler raises PopupPlacementChanged itself once
        ' Left has its final value.
        If isSnapAnimating Then
            Return
        End If

        ' Example with a 1920-wide window and an 80-wide toolbar: Left 1920 or more gives
        ' HiddenRight; Left at or before the window's Left gives HiddenLeft. Left 1000 is past
        ' (1920 - 80) / 2 = 920, so popups open to the left and the side is Right; Left 500 gives
        ' side Left. The two hidden cases leave PopupPlacement as it was.
        Dim screenRect As Rect = AppState.WindowRect
        If Left >= screenRect.Width Then
            position = DockSide.HiddenRight
        ElseIf Left <= screenRect.Left Then
            position = DockSide.HiddenLeft
        ElseIf Left > (screenRect.Width - Me.ActualWidth) / 2 Then
            PopupPlacement = PlacementMode.Left
            position = DockSide.Right
        Else
            PopupPlacement = PlacementMode.Right
            position = DockSide.Left
        End If
        ' The controller gets the current window bounds before subscribers hear of the new side.
        MainController2.GetInstance().SetScreenBounds(screenRect)
        Try
            ' Any exception from a PopupPlacementChanged handler is swallowed here, so a failing
            ' subscriber cannot break the drag that called SnapToEdge.
            RaiseEvent PopupPlacementChanged(GetToolbarScreenPoint(), position)
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' 吸附到边缘
    ''' </summary>
    ''' <param name="floatDirection">吸附到屏幕的哪侧</param>
    Friend Sub AlignToSide(floatDirection As String)
        ' If one file exists under the base directory, the docked position moves 102 units toward
        ' the centre. Example with window width 1920 and toolbar 80: the right side gives Left
        ' 1840, or 1738 with the file. Any other floatDirection gives Left 10, or 112 with the
        ' file.
        Dim screenRect As Rect = AppState.WindowRect
        Dim hasPeDB As Boolean = File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143501056)))
        If floatDirection = StringDecoder.GetString(-2143495089) Then
            Me.Left = IIf(hasPeDB, -102, 0) + (screenRect.Width - Me.ActualWidth)
        Else
            Me.Left = 10 + IIf(hasPeDB, 102, 0)
        End If

        ' SnapToEdge then derives the side and the popup placement from the new Left.
        Me.SnapToEdge()
    End Sub

    ''' <summary>
    ''' 使用动画吸附到边缘
    ''' </summary>
    ''' <param name="leftValue">动画结束时的左侧位置</param>
    Private Sub AdsorbToTheEdgeWithAnimation(leftValue As Double)
        ' Slides Canvas.Left to leftValue over 0.6 s after a 0.2 s delay. FillBehavior.Stop drops
        ' the animated value at the end, so Completed has to write leftValue as the local value;
        ' without that the toolbar would spring back to where the drag left it.
        Dim leftAnimation As New DoubleAnimation
        leftAnimation.Duration = New Duration(TimeSpan.FromSeconds(0.6))
        leftAnimation.BeginTime = New TimeSpan?(TimeSpan.FromSeconds(0.2))
        leftAnimation.FillBehavior = FillBehavior.Stop
        leftAnimation.To = leftValue
        ' The animation finds this control by Name in the name scope of the window passed to
        ' Begin, so the control needs a Name registered there.
        Storyboard.SetTargetName(leftAnimation, Me.Name)
        Storyboard.SetTargetProperty(leftAnimation, New PropertyPath(Canvas.LeftProperty))

        Dim sb As New Storyboard()
        sb.Children.Add(leftAnimation)

        AddHandler sb.Completed, Sub()
                                     Me.Left = leftValue
                                     ' The caller set position before starting the slide, so
                                     ' subscribers receive the final screen point together with
                                     ' that side.
                                     RaiseEvent PopupPlacementChanged(GetToolbarScreenPoint(), position)
                                     isSnapAnimating = False
                                 End Sub
        ' Set before Begin so that SnapToEdge calls during the 0.8 s slide return early.
        isSnapAnimating = True
        sb.Begin(Window.GetWindow(Me))

    End Sub

    ''' <summary>
    ''' 将悬浮工具条自动定到第二显示屏或者远程显示的桌面上的右下角
    ''' </summary>
    Private Sub LocalFloatToolBarInitialize()
        ' Uses the virtual device bounds of the screen showing the window; without a window
        ' nothing moves. Example with a 1920×1080 screen and an 80×600 toolbar: Left = 1840 × 0.99
        ' = 1821.6 and Top = 480 × 0.8 = 384, near the lower right, after which SnapToEdge picks
        ' the Right side.
        Dim wd = Window.GetWindow(Me)
        If wd Is Nothing Then Return
        Dim bounds = WpfScreen.GetScreenFrom(wd).VirtualDeviceBounds

        Me.Left = bounds.Left + (bounds.Width - Me.ActualWidth) * 0.99
        Me.Left = (bounds.Width - Me.ActualWidth) * 0.99
        Me.Top = (bounds.Height - Me.ActualHeight) * 0.8

        Me.SnapToEdge()
    End Sub

    ''' <summary>
    ''' 计算悬浮条在屏幕上的位置（如果悬浮条位于屏幕外，则重新计算其在屏幕内的位置）
    ''' </summary>
    ''' <param name="zoomFactor">当前悬浮工具条展开后相对于未展开时的缩放倍数</param>
    Friend Sub ClampToScreen(zoomFactor As Double)
        ' Predicts the toolbar's size at zoomFactor by dividing its actual size by the current
        ' scale and multiplying by zoomFactor. It then pulls the toolbar back inside the bottom,
        ' right and top edges; the left edge is not checked, so a toolbar hidden past the left
        ' side stays there. Example: height 600 at scale 1, zoomFactor 1.5, bottom 1080 gives a
        ' predicted height of 900, so any Top above 180 becomes 180.
        Dim wd = Window.GetWindow(Me)
        If wd Is Nothing Then Return
        Dim bounds = WpfScreen.GetScreenFrom(wd).VirtualDeviceBounds

        ' Height is divided by ScaleX and width by ScaleY; RefreshToolbarScale sets both to the
        ' same value.
        If Me.Top > bounds.Bottom - (Me.ActualHeight / toolbarScale.ScaleX * zoomFactor) Then
            Me.Top = bounds.Bottom - (Me.ActualHeight / toolbarScale.ScaleX * zoomFactor)
        End If
        If Me.Left > bounds.Right - (Me.ActualWidth / toolbarScale.ScaleY * zoomFactor) Then
            Me.Left = bounds.Right - (Me.ActualWidth / toolbarScale.ScaleY * zoomFactor)
        End If
        If Me.Top < bounds.Top Then
            Me.Top = bounds.Top
        End If
    End Sub

    ''' <summary>
    ''' Shows the toolbar at the given scale, first moving it so that it stays on its screen at that size.
    ''' </summary>
    Friend Sub RefreshToolbarScale(scale As Double)
        ' ClampToScreen must run first, while toolbarScale still holds the old scale, because it
        ' divides by that scale to get the unscaled size.
        ClampToScreen(scale)
        toolbarScale.ScaleX = scale
        toolbarScale.ScaleY = scale
    End Sub

    ''' <summary>
    ''' Names the dual-screen item of the settings menu by the resource key given (OpenDualScreenMode or
    ''' CloseDualScreenMode).
    ''' </summary>
    Friend Sub UpdateText(resourceKey As String)
        ' A resource reference rather than a fixed string, so the header follows later language
        ' switches.
        menuItemDualScreen.SetResourceReference(HeaderedItemsControl.HeaderProperty, resourceKey)
    End Sub

    Private Sub dragHandle_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

    End Sub

    ''' <summary>
    ''' Passed to DragOnCanvas as its second callback. A toolbar reaching past the right edge slides
    ''' fully off that side, and one left of 0 slides fully off the left; otherwise it stays.
    ''' Example with width 1920 and toolbar 80: Left 1850 is past 1840 and slides to 1920, while
    ''' Left -20 slides to -80.
    ''' </summary>
    Private Sub FloatToolBarAutoCoerce()
        Dim screenRect As Rect = AppState.WindowRect
        If Left > screenRect.Width - Me.ActualWidth Then
            position = DockSide.HiddenRight

            AdsorbToTheEdgeWithAnimation(screenRect.Width)
        ElseIf Left < 0 Then
            position = DockSide.HiddenLeft

            AdsorbToTheEdgeWithAnimation(-Me.ActualWidth)
        End If

    End Sub

    ''' <summary>
    ''' The side string is compared lower-cased with two keys, and any other value does nothing.
    ''' Left is put just outside the screen edge, then SnapToEdge recomputes position from that
    ''' Left, so its result replaces the value set here.
    ''' </summary>
    Friend Sub DockToEdge(side As String)
        Dim wd = Window.GetWindow(Me)
        If wd Is Nothing Then Return
        Dim bounds = WpfScreen.GetScreenFrom(wd).VirtualDeviceBounds

        Select Case side.ToLower
            Case StringDecoder.GetString(-2143492012)
                position = DockSide.HiddenLeft
                Left = bounds.Left - Me.ActualWidth
                Me.SnapToEdge()

            Case StringDecoder.GetString(-2143495089)
                position = DockSide.HiddenRight
                Left = bounds.Right
                Me.SnapToEdge()

        End Select
    End Sub

    ''' <summary>
    ''' On each Loaded of the given element, its LayoutTransform becomes the inverse of the device
    ''' transform, so one layout unit maps to one device pixel. Example at 150% scaling: M11 = 1.5
    ''' gives scale 0.667, so a 150-unit element takes 100 units, which is 150 pixels. The handler
    ''' stays attached and runs again on later Loaded events.
    ''' </summary>
    Public Sub ApplyScaleOnLoad(pageThumbnailControl As FrameworkElement)
        Dim ctrl = pageThumbnailControl
        AddHandler ctrl.Loaded, Sub()
                                    Dim deviceMatrix As Matrix = PresentationSource.FromVisual(ctrl).CompositionTarget.TransformToDevice

                                    Dim trans = New ScaleTransform(1 / deviceMatrix.M11, 1 / deviceMatrix.M22)
                                    If trans.CanFreeze Then
                                        trans.Freeze()
                                    End If
                                    ctrl.LayoutTransform = trans
                                End Sub
    End Sub

    Private Sub LocalFloatToolBar_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' In the designer the control stays as XAML built it.
        If DesignerProperties.GetIsInDesignMode(Me) Then
            Return
        End If
        ' Runs on every Loaded and hands the drag helper SnapToEdge and FloatToolBarAutoCoerce as
        ' its callbacks.
        DragOnCanvas.EnableDragOnCanvas(Me, Sub() Me.SnapToEdge(), Sub() Me.FloatToolBarAutoCoerce())

        If Not isInitialize Then
            Me.InitializeToolbar()
            isInitialize = True
        End If

    End Sub

    ''' <summary>
    ''' Runs once, from the first Loaded, when ActualWidth and ActualHeight are known, so
    ''' positioning comes first. The menus follow, then the external tools from SettingsStore. Last
    ''' comes a ten-second one-shot timer that loads the catalog-based custom tools and pen types
    ''' through ReloadToolMenus.
    ''' </summary>
    Private Sub InitializeToolbar()
        Me.LocalFloatToolBarInitialize()
        Me.Initialize_SplitListBum()
        Me.LoadLanguages()
        Me.InitializeThemeComboBox()
        ' LoadImageButtons and LoadBackgroundButtons cast the last popup item to
        ' SplitButton. ButtonManager must supply a SplitButton as the final entry of those
        ' lists, or the cast throws.
        Me.LoadImageButtons()
        Me.LoadUtilitiesButtons()
        Me.LoadBackgroundButtons()
        Me.LoadSplitButtonList()
        Me.LoadToolLauncher()

        ' Any exception while reading the flag or the tool list stops adding further tool buttons.
        ' The grid is shown afterwards with whatever was added.
        Dim store As SettingsStore = Nothing
        Try
            store = New SettingsStore()
            btnSendPage.Visibility = IIf(store.ReadSendPageFlag(), Visibility.Visible, Visibility.Collapsed)
            For Each item As TextSet In store.LoadExternalTools()
                ' Icons load at their own size (-1, -1) and are frozen. The cast needs a
                ' BitmapImage, and anything else ends the loop through the outer Catch.
                Dim icon As BitmapImage = CType(UiHelpers.LoadBitmapResized(item.GetIconPath(), -1, -1), BitmapImage)
                icon.Freeze()
                Dim toolButton As New Evdenex.Controls.SplitButtonWithPopupList.SplitButtonWithPopupList() With {
                    .Mode = Evdenex.Controls.SplitButtonWithPopupList.SplitButtonMode.Button,
                    .ToolTip = item.GetToolTip(),
                    .Tag = item,
                    .Content = New Image() With {.Source = icon}}
                ' The tool is read back from the clicked button's Tag, not from the loop variable.
                ' Its program path is combined with the application base directory, and a failed
                ' start is ignored.
                AddHandler toolButton.Click, Sub(sender As Object, e As RoutedEventArgs)
                                                 Try
                                                     Dim tool As TextSet = CType(CType(sender, Button).Tag, TextSet)
                                                     Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, tool.GetProgramPath()), tool.GetArguments())
                                                 Catch
                                                 End Try
                                             End Sub
                externalToolsGrid.Children.Add(toolButton)
            Next
        Catch
        Finally
            If store IsNot Nothing Then
                store = Nothing
            End If
        End Try
        externalToolsGrid.Visibility = Visibility.Visible

        ' One-shot: the first Tick stops the timer. The worker thread only posts ReloadToolMenus
        ' to the UI dispatcher at Background priority and then ends, so the reload itself runs on
        ' the UI thread after pending higher-priority work.
        Dim delayTimer As New DispatcherTimer()
        AddHandler delayTimer.Tick, Sub(sender As Object, e As EventArgs)
                                        CType(sender, DispatcherTimer).Stop()
                                        Dim args As Object() = Nothing
                                        Dim worker As New Thread(Sub()
                                                                     Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                                                                Try
                                                                                                                                    ReloadToolMenus()
                                                                                                                                Catch ex As Exception
                                                                                                                                    MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
                                                                                                                                End Try
                                                                                                                            End Sub), DispatcherPriority.Background, args)
                                                                 End Sub) With {.IsBackground = True}
                                        worker.Start()
                                    End Sub
        delayTimer.Interval = New TimeSpan(0, 0, 10)
        delayTimer.Start()
    End Sub

    ''' <summary>
    ''' The fine-pen tab is shown only while the draw board has fine pen enabled and the brush tool
    ''' is current. When it is hidden, the first tab is selected and the fine-pen tab deselected, so
    ''' a hidden tab is not left selected.
    ''' </summary>
    Friend Sub UpdateFinePenVisibility()
        Dim showFinePen As Boolean = False

        showFinePen = MainViewModel.Current.IDrawBoard.IsFinePenEnabled AndAlso MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.brush
        tabItemFinePen.Visibility = IIf(showFinePen, Visibility.Visible, Visibility.Collapsed)
        If Not showFinePen Then
            Me.tabCtrlColorPicker.SelectedIndex = 0
            tabItemFinePen.IsSelected = False
        End If
    End Sub

    ''' <summary>
    ''' Picks the tab from the touching contact. The fine-pen tab is chosen only when fine pen is
    ''' enabled in settings, the brush tool is current and SizeExtension.In accepts the contact size
    ''' against AppState.PenSize; otherwise the first tab stays selected.
    ''' </summary>
    Private Sub btnFinePen_PreviewTouchDown(ByVal sender As Object, ByVal e As TouchEventArgs)
        Dim s = e.GetTouchPoint(Nothing).Size
        Dim isFinePenTouch = AppSettings.Current.FinePenEnabled AndAlso MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.brush AndAlso Evdenex.Ex.Extensions.SizeExtension.In(s, AppState.PenSize)

        tabCtrlColorPicker.SelectedIndex = 0
        tabItemFinePen.IsSelected = isFinePenTouch
    End Sub

    ''' <summary>
    ''' StaysOpen is cleared before closing, so the menu does not stay open for a button that is no
    ''' longer shown.
    ''' </summary>
    Private Sub btnFinePen_IsVisibleChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        If e.NewValue = False Then
            Me.finePenMenu.StaysOpen = False
            Me.finePenMenu.CloseContextMenu()
        End If

    End Sub

    ''' <summary>
    ''' The style is fetched from application resources on each click before toggling, so a resource
    ''' replaced since the last open is picked up; FindResource throws if the key is missing.
    ''' </summary>
    Private Sub btnFinePen_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.finePenMenu.Style = Application.Current.FindResource(ColorPickerResources.ColorPickerContextMenuStyleKey)
        Me.finePenMenu.IsOpen = Not Me.finePenMenu.IsOpen

    End Sub

    ''' <summary>
    ''' MouseUp from a direct logical child of the tab control, such as a tab item, is marked
    ''' handled and does not reach handlers further up.
    ''' </summary>
    Private Sub tabCtrlColorPicker_MouseUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If LogicalTreeHelper.GetParent(e.Source) Is Me.tabCtrlColorPicker Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Routes a picked colour by tool. The pen tool's stroke colour is set inside an IsPreviewState
    ''' true/false pair, and the fill tool sets FillColor. Any other tool sets StrokeColor, and the
    ''' brush colour is also kept in settings.
    ''' </summary>
    Private Sub BrushColorSelected(c As Color)

        If MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.pen Then
            MainViewModel.Current.IDrawBoard.IsPreviewState = True
            MainViewModel.Current.IDrawBoard.StrokeColor = c
            MainViewModel.Current.IDrawBoard.IsPreviewState = False
        ElseIf MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.fill Then
            MainViewModel.Current.IDrawBoard.FillColor = c
        Else
            MainViewModel.Current.IDrawBoard.StrokeColor = c
            If MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.brush Then
                AppSettings.Current.Drawing_Brush_Color = c
            End If
        End If
    End Sub

    Private Sub UpdateFinePen(c As Color)
        MainViewModel.Current.IDrawBoard.FinePenColor = c

    End Sub

    ''' <summary>
    ''' Wires the colour picker, the opacity popup, clear-all and the eraser/lasso list. Previewed
    ''' colours reach the board with IsPreviewState True, and SelectedColorChanged ends the preview,
    ''' so the board sees both the live colour and the final one.
    ''' </summary>
    Private Sub LoadSplitButtonList()
        AddHandler Me.btnBrushColor.PreviewTouchDown, Sub(sender As Object, e As TouchEventArgs)
                                                          Dim s = e.GetTouchPoint(Nothing).Size
                                                          ' AppState.IsFinePenTouch carries the fine-pen decision
                                                          ' from this touch to the next preview colour.
                                                          ' SelectedColorChanged clears it again.
                                                          AppState.IsFinePenTouch = AppSettings.Current.FinePenEnabled AndAlso
                                                              MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.brush AndAlso
                                                              Evdenex.Ex.Extensions.SizeExtension.In(s, AppState.PenSize)
                                                      End Sub

        Dim ap = New AttachColorPickerOnButton(Me.btnBrushColor)
        ' The fill tool takes FillColor. For other tools, the fine-pen flag set by the last touch
        ' on the colour button decides between FinePenColor and StrokeColor.
        AddHandler ap.PreviewColorChanged, Sub(c As Color)
                                               MainViewModel.Current.IDrawBoard.IsPreviewState = True
                                               If MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.fill Then
                                                   MainViewModel.Current.IDrawBoard.FillColor = c
                                               Else
                                                   If AppState.IsFinePenTouch Then
                                                       MainViewModel.Current.IDrawBoard.FinePenColor = c
                                                   Else
                                                       MainViewModel.Current.IDrawBoard.StrokeColor = c
                                                   End If
                                               End If
                                           End Sub
        AddHandler ap.SelectedColorChanged, Sub(oldColor As Color, newColor As Color)
                                                MainViewModel.Current.IDrawBoard.IsPreviewState = False

                                                AppState.IsFinePenTouch = False
                                            End Sub
        ap.SelectedColor = Colors.Blue
        ' While the opacity popup is open, the slider writes ElementOpacity on every change in
        ' preview state. Closing the popup ends the preview and writes the final slider value once
        ' more, so the last value is applied outside preview.
        AddHandler Me.btnOpacity.Click, Sub()
                                            Me.colorPopup.IsOpen = True
                                            MainViewModel.Current.IDrawBoard.IsPreviewState = True
                                        End Sub
        AddHandler Me.colorPopup.Closed, Sub()
                                             MainViewModel.Current.IDrawBoard.IsPreviewState = False
                                             MainViewModel.Current.IDrawBoard.ElementOpacity = Me.opacitySlider.Value
                                         End Sub

        AddHandler Me.opacitySlider.ValueChanged, Sub(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double))
                                                      MainViewModel.Current.IDrawBoard.ElementOpacity = e.NewValue
                                                  End Sub

        AddHandler Me.btnClearAll.Click, Sub()

                                             MainViewModel.Current.EditClearCommand.Execute(Nothing)
                                         End Sub

        ' The sizes are listed in the XAML; the two lasso entries carry the keys compared below.
        eraseSize.Items.Add(New Evdenex.Controls.SplitButtonWithPopupList.ButtonInfo With {.Tag = StringDecoder.GetString(-2143496242)})
        eraseSize.Items.Add(New Evdenex.Controls.SplitButtonWithPopupList.ButtonInfo With {.Tag = StringDecoder.GetString(-2143500985)})
        ' A numeric Tag selects the eraser with a square of that size: Tag 20 gives a 20×20
        ' eraser. A non-numeric Tag that matches one of the two lasso keys selects the select tool
        ' with a rectangle or freeform lasso, and other text does nothing. A null Tag returns at
        ' once, and exceptions are dropped.
        AddHandler eraseSize.SendCommand, Sub(sender As Object, e As Evdenex.Controls.SplitButtonWithPopupList.ButtonInfo)
                                              If e.Tag Is Nothing Then Return
                                              Try
                                                  Dim eraseWidth As Integer = 0
                                                  If Integer.TryParse(e.Tag, eraseWidth) Then
                                                      MainViewModel.Current.IDrawBoard.EraseSize = New System.Windows.Size(eraseWidth, eraseWidth)
                                                      MainViewModel.Current.SetDrawingTool(ToolType.eraser, False)
                                                  Else
                                                      Dim v = e.Tag.ToString
                                                      Select Case v
                                                          Case StringDecoder.GetString(-2143496242)

                                                              MainViewModel.Current.IDrawBoard.SelectionLasso = LassoType.rectangle

                                                              MainViewModel.Current.SetDrawingTool(ToolType.select, False)
                                                          Case StringDecoder.GetString(-2143500985)

                                                              MainViewModel.Current.IDrawBoard.SelectionLasso = LassoType.freeform

                                                              MainViewModel.Current.SetDrawingTool(ToolType.select, False)
                                                      End Select
                                                  End If
                                              Catch

                                              End Try
                                          End Sub
    End Sub

    ''' <summary>
    ''' Each loader has its own Try, so a failure in the custom tools still lets the pen types load.
    ''' </summary>
    Private Sub ReloadToolMenus()
        Try
            Me.LoadCustomTools()
        Catch
        End Try
        Try
            Me.LoadBuiltInPenTypes()
        Catch
        End Try
    End Sub

    Private Sub SwitchToBoard_Click(sender As Object, e As RoutedEventArgs)
        Me.RequestDisplayMode(DisplayMode.Board)
    End Sub

    Private Sub ExitMenu_Click(sender As Object, e As RoutedEventArgs)
        MainViewModel.Current.FileExitCommand.Execute(Nothing)
    End Sub

    Private Sub RequestDisplayMode(mode As DisplayMode)
        ' Once AppState.IsSlideshowLoaded is set, every display-mode request exits the application
        ' instead of raising CommandRequested.
        If AppState.IsSlideshowLoaded Then
            MainViewModel.Current.FileExitCommand.Execute(Nothing)
            Return
        End If
        RaiseEvent CommandRequested(Me, mode)
    End Sub

    ''' <summary>
    ''' Adds one checkable item per entry of LanguageRregion, in the dictionary's order, and checks
    ''' the one whose key matches the current culture ignoring case. The Checked handler makes the
    ''' items act as a radio group.
    ''' </summary>
    Private Sub LoadLanguages()
        For i As Integer = 0 To LanguageManager.Current.LanguageRregion.Count - 1
            Dim languageItem As New MenuItem
            Dim langCode = LanguageManager.Current.LanguageRregion.Keys(i).ToString
            languageItem.Tag = langCode
            languageItem.Header = LanguageManager.Current.LanguageRregion.Values(i).ToString
            languageItem.IsCheckable = True
            If LanguageManager.Current.CurrentCultureLanguage.ToLower = langCode.ToLower Then
                languageItem.IsChecked = True
            End If
            ' Unchecking the other items raises Unchecked rather than Checked, so this loop does
            ' not re-enter the handler. The new culture is then loaded, saved in settings and
            ' passed to the culture menus and the draw board.
            AddHandler languageItem.Checked, Sub(sender As Object, e As RoutedEventArgs)
                                                 Dim mi = CType(sender, MenuItem)
                                                 ' Every item in menuItemLanguages must be a MenuItem,
                                                 ' or this loop throws.
                                                 For Each daMenuItem As MenuItem In Me.menuItemLanguages.Items
                                                     If daMenuItem IsNot mi Then daMenuItem.IsChecked = False
                                                 Next

                                                 Dim cc = mi.Tag.ToString
                                                 LanguageManager.Current.LoadLanguageByCultureName(cc)
                                                 AppSettings.Current.Locale = LanguageManager.Current.CurrentCultureLanguage
                                                 AppSettings.Current.SaveSettings()
                                                 UpdateCultureMenuItems(cc)

                                                 MainViewModel.Current.IDrawBoard.NotifyCultureChanged(New CultureInfo(cc))

                                                 ' Posted to run after this Checked event completes.
                                                 ' The watermark is reset only when AppState.IsDirty.
                                                 ' The background buttons and both catalog menus are
                                                 ' rebuilt because they read culture-specific files
                                                 ' and resources.
                                                 Application.Current.Dispatcher.BeginInvoke(New Callback(Sub()
                                                                                                            If AppState.IsDirty Then
                                                                                                                MainViewModel.Current.WaterMark = UiHelpers.GetResourceString(StringDecoder.GetString(-2143496369))
                                                                                                            End If

                                                                                                            Me.LoadBackgroundButtons()
                                                                                                            Try
                                                                                                                Me.LoadCustomTools()
                                                                                                            Catch
                                                                                                            End Try
                                                                                                            Try
                                                                                                                Me.LoadBuiltInPenTypes()
                                                                                                            Catch
                                                                                                            End Try
                                                                                                        End Sub))
                                             End Sub
            Me.menuItemLanguages.Items.Add(languageItem)

        Next
        ' The watermark and global-video items depend on which ResourceKeys value
        ' AppState.LastMessage holds; with none of the three, both stay collapsed.
        Me.menuItemWatermark.Visibility = Visibility.Collapsed
        Me.menuItemGlobalVideoOption.Visibility = Visibility.Collapsed
        If AppState.LastMessage = ResourceKeys.Key01 Then
            Me.menuItemWatermark.Visibility = Visibility.Visible
            Me.menuItemGlobalVideoOption.Visibility = Visibility.Visible

        ElseIf AppState.LastMessage = ResourceKeys.Key23 Then

            Me.menuItemGlobalVideoOption.Visibility = Visibility.Visible
        ElseIf AppState.LastMessage = ResourceKeys.Key22 Then
            Me.mItemGlobalVideoOption_Shortcut.Items.Clear()

            ' Clearing the submenu makes the item a plain command item, so its Click opens the
            ' file and switches to desktop mode when the file opens.
            AddHandler Me.mItemGlobalVideoOption_Shortcut.Click, Sub() Me.OpenMenuFile(StringDecoder.GetString(-2143502199))

        End If
        ' Called here once for the starting culture; the language handler calls it again after
        ' each switch.
        UpdateCultureMenuItems(LanguageManager.Current.CurrentCultureLanguage)

    End Sub

    ''' <summary>
    ''' The matrix item is shown for one culture key only. Under Key01, two culture keys show the
    ''' two material items and hide the shortcut item, and every other culture does the reverse.
    ''' Under other keys these three items keep their visibility.
    ''' </summary>
    Private Sub UpdateCultureMenuItems(cc As String)

        If cc = StringDecoder.GetString(-2143501032) Then

            Me.menuItemMatrix.Visibility = Visibility.Visible

        Else

            Me.menuItemMatrix.Visibility = Visibility.Collapsed

        End If
        If AppState.LastMessage = ResourceKeys.Key01 Then
            Select Case cc
                Case StringDecoder.GetString(-2143501032), StringDecoder.GetString(-2143501020)
                    Me.mItemGlobalVideoOption_Shortcut.Visibility = Visibility.Collapsed
                    Me.menuItemGlobalVideoOption_Material1.Visibility = Visibility.Visible
                    Me.menuItemGlobalVideoOption_Material2.Visibility = Visibility.Visible
                Case Else
                    Me.mItemGlobalVideoOption_Shortcut.Visibility = Visibility.Visible
                    Me.menuItemGlobalVideoOption_Material1.Visibility = Visibility.Collapsed
                    Me.menuItemGlobalVideoOption_Material2.Visibility = Visibility.Collapsed
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Converts Left/Top from canvas to screen coordinates through the window, but only when the
    ''' window is visible, then divides by the screen scale. Example at 150% scaling with the window
    ''' at the screen origin: Left 100 becomes 150 device pixels, and 150 / 1.5 gives 100 again.
    ''' </summary>
    Private Function GetToolbarScreenPoint() As Point

        Dim mp As New Point(Me.Left, Me.Top)
        Dim wnd = Window.GetWindow(Me)

        If wnd IsNot Nothing AndAlso wnd.IsVisible Then
            mp = wnd.PointToScreen(mp)
        End If
        mp.X = mp.X / WpfScreen.ScaleX
        mp.Y = mp.Y / WpfScreen.ScaleY

        Return mp
    End Function

    ''' <summary>
    ''' Turns a screen point into canvas coordinates by subtracting the window's origin. Example: p
    ''' = (2020, 300) with the window at (1920, 0) gives Left 100 and Top 300.
    ''' </summary>
    Friend Sub SetPosition(p As Point)
        Me.Left = p.X - AppState.WindowRect.Left
        Me.Top = p.Y - AppState.WindowRect.Top

    End Sub

    ''' <summary>
    ''' Marked handled so the click does not bubble to parent handlers after the mode request.
    ''' </summary>
    Private Sub HideButton_Click(sender As Object, e As RoutedEventArgs)
        Me.RequestDisplayMode(DisplayMode.Desktop)
        e.Handled = True
    End Sub

    Private Sub LoadImageButtons()

        Me.LoadImageButtons_PenErase()
        Me.LoadImageButtons_PenType()
    End Sub

    ''' <summary>
    ''' The library root is refreshed first, since the registry may point elsewhere. After the
    ''' ButtonManager controls, up to five image files from a library subfolder go into the last
    ''' control, which must be a SplitButton. Non-image files are skipped without counting, and the
    ''' extension test is an exact, case-sensitive string match.
    ''' </summary>
    Private Sub LoadImageButtons_PenErase()
        Me.GetRealMaterialLibraryFolderPath()
        Dim imageExtensions As ArrayList = New ArrayList(New String() {StringDecoder.GetString(-2143488172), StringDecoder.GetString(-2143495227), StringDecoder.GetString(-2143486643), StringDecoder.GetString(-2143495618)})

        For Each info In ButtonManager.GetStrokesButtonInfo().Children
            Me.splitBtnPenErase.PopupContent.Add(MainViewModel.Current.CreateButtonControl(info))
        Next

        Dim lastGroup = CType(Me.splitBtnPenErase.PopupContent.Last, SplitButton)

        ' Plain concatenation, not Path.Combine, so the suffix has to bring its own separator.
        Dim fi As New DirectoryInfo(materialLibraryFolderPath & StringDecoder.GetString(-2143494542))
        If fi.Exists Then
            Dim i As Integer = 0

            ' GetFiles returns names in no guaranteed order, so which five files appear depends on
            ' the file system.
            Dim infos = fi.GetFiles

            For Each fc In infos
                If i >= 5 Then
                    Exit For
                End If
                If Not imageExtensions.Contains(fc.Extension) Then
                    Continue For
                End If
                MainViewModel.Current.AddImageItem(lastGroup.PopupContent, fc.FullName)
                i += 1

            Next
        End If

    End Sub

    ''' <summary>
    ''' Same steps as LoadImageButtons_PenErase, but with another subfolder, the drawing buttons and
    ''' stamp items.
    ''' </summary>
    Private Sub LoadImageButtons_PenType()
        Me.GetRealMaterialLibraryFolderPath()
        Dim imageExtensions As ArrayList = New ArrayList(New String() {StringDecoder.GetString(-2143488172), StringDecoder.GetString(-2143495227), StringDecoder.GetString(-2143486643), StringDecoder.GetString(-2143495618)})

        For Each info In ButtonManager.GetDrawingButtonInfo().Children
            Me.splitBtnPenType.PopupContent.Add(MainViewModel.Current.CreateButtonControl(info))
        Next

        Dim lastGroup = CType(Me.splitBtnPenType.PopupContent.Last, SplitButton)

        Dim fi As New DirectoryInfo(materialLibraryFolderPath & StringDecoder.GetString(-2143494630))
        If fi.Exists Then
            Dim i As Integer = 0

            Dim infos = fi.GetFiles

            For Each fc In infos
                If i >= 5 Then
                    Exit For
                End If
                If Not imageExtensions.Contains(fc.Extension) Then
                    Continue For
                End If
                MainViewModel.Current.AddStampItem(lastGroup.PopupContent, fc.FullName)
                i += 1

            Next
        End If

    End Sub

    ''' <summary>
    ''' 设置绘制工具的选中状态，以及 工具的图片
    ''' </summary>
    Friend Sub RefreshToolStates()

        Me.radioBtnPen.IsChecked = MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.pen
        ' The finger button is checked for the pointer tool.
        Me.radioBtnFinger.IsChecked = MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.Pointer

        Select Case MainViewModel.Current.IDrawBoard.CurrentTool
            ' A numeric range: every ToolType value from brush through Icaros_Lineament counts as a pen
            ' type. Reordering the enum changes which tools fall in here.
            Case ToolType.brush To ToolType.Icaros_Lineament
                ' The enum member's name builds three things: the command parameter, a tooltip key
                ' (prefix plus name) and an image key (prefix plus the name in invariant-culture
                ' lower case, so the key does not shift with the user's culture). Example: brush
                ' gives an image key ending in brush.
                Dim toolName As String = MainViewModel.Current.IDrawBoard.CurrentTool.ToString

                Me.splitBtnPenType.CommandParameter = toolName
                Me.splitBtnPenType.SetResourceReference(FrameworkElement.ToolTipProperty, StringDecoder.GetString(-2143501008) & toolName)
                Me.imagePenType.SetResourceReference(Image.SourceProperty, StringDecoder.GetString(-2143500594) & toolName.ToLower(CultureInfo.InvariantCulture))
                Me.splitBtnPenType.IsChecked = True
                ' Whenever a pen type becomes current, the main window's menu popup is closed.
                MainController2.GetInstance().GetMainWindow().CloseMenuPopup()

            Case Else
                Me.splitBtnPenType.IsChecked = False

        End Select

        ' The eraser split button is checked for the object eraser and for the select tool; other
        ' eraser modes leave it unchecked.
        Dim selected = False
        If MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.eraser Then
            If MainViewModel.Current.IDrawBoard.CurrentEraserMode = EraserMode.object Then
                selected = True
            End If
        ElseIf MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.select Then
            selected = True
        End If
        Me.splitBtnPenErase.IsChecked = selected

        ' After each tool change, the unpinned eraser, pen-type and utilities popups close, while
        ' pinned ones stay open. The background and page popups are not touched here.
        If Not Me.splitBtnPenErase.IsPinned Then
            Me.splitBtnPenErase.IsPopupOpened = False
        End If
        If Not Me.splitBtnPenType.IsPinned Then
            Me.splitBtnPenType.IsPopupOpened = False
        End If
        If Not Me.splitBtnUtilities.IsPinned Then
            Me.splitBtnUtilities.IsPopupOpened = False
        End If

        Me.UpdateFinePenVisibility()

    End Sub

    ''' <summary>
    ''' Reads one string from the 32-bit view of HKEY_LOCAL_MACHINE. A missing key or value throws
    ''' on the dereference and is ignored, leaving buildIn_PenTypePath as it was.
    ''' </summary>
    Private Sub GetBuiltInPenTypePath()
        Try
            Using baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32), uKey = baseKey.OpenSubKey(StringDecoder.GetString(-2143500587))
                Me.buildIn_PenTypePath = uKey.GetValue(StringDecoder.GetString(-2143500546)).ToString
            End Using
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' 加载内置的批注样式
    ''' </summary>
    Private Sub LoadBuiltInPenTypes()
        ' Calls that arrive mid-pass, which DoEvents in the menu builder lets through, only bump
        ' the counter. Example: two such calls leave builtIn_LoadCount at 2, so the loop runs one
        ' more full pass, which resets the count to 0 at its start.
        If Me.isLoadingBuiltIn_PenType Then
            Me.builtIn_LoadCount += 1

            Return

        End If
        ' Set before posting, so that a request arriving before the loader starts only bumps
        ' the counter.
        Me.isLoadingBuiltIn_PenType = True
        Me.Dispatcher.BeginInvoke(New Callback(
        Sub()
            Do
                Me.builtIn_LoadCount = 0
                Me.GetBuiltInPenTypePath()

                '然后删除旧版本
                Dim index As Integer = -1
                ' Items after the first SplitButton are treated as the previous pass's catalog
                ' output. They are removed from the end backwards so indices stay valid, and the
                ' SplitButton itself stays. With no SplitButton, nothing is removed.
                For i As Integer = 0 To Me.splitBtnPenType.PopupContent.Count - 1
                    If Me.splitBtnPenType.PopupContent(i).GetType = GetType(SplitButton) Then
                        index = i
                        Exit For
                    End If
                Next
                If index > -1 Then
                    For i As Integer = Me.splitBtnPenType.PopupContent.Count - 1 To index + 1 Step -1
                        Me.splitBtnPenType.PopupContent.RemoveAt(i)
                    Next
                End If

                GC.Collect()

                ' The catalog is looked up for the current culture, then for the default language.
                ' If neither file exists, the pass adds nothing after the preserved items.
                Dim catalogFilePath As String = Path.Combine(Me.buildIn_PenTypePath, String.Format(StringDecoder.GetString(-2143502157), LanguageManager.Current.CurrentCultureLanguage))
                If Not File.Exists(catalogFilePath) Then

                    catalogFilePath = Path.Combine(Me.buildIn_PenTypePath, String.Format(StringDecoder.GetString(-2143502157), LanguageManager.Current.DefaultLanguage))

                End If
                If File.Exists(catalogFilePath) Then
                    Dim catlog = LoadFiles.LoadXML(catalogFilePath)
                    ' Remembered even when the XML fails to load, because the customize dialog
                    ' opens this file when clicked.
                    Me.buildIn_PenTypeFilePath = catalogFilePath
                    If catlog IsNot Nothing Then
                        Me.LoadCatlogCascadingMenu(catlog, Me.splitBtnPenType, 0)

                        ' A customize button ends the list. Its dialog edits the catalog file and,
                        ' on OK, saves it and rebuilds the menu; if a pass is still running, that
                        ' rebuild call only bumps the counter.
                        Dim customizeButton As New Button With {.Content = UiHelpers.GetResourceString(StringDecoder.GetString(-2143502258)), .Cursor = Cursors.Hand}
                        AddHandler customizeButton.Click, Sub()
                                                              Dim catalogEditor As New CatalogPanel(Me.buildIn_PenTypeFilePath)
                                                              Dim dialog = MainController2.GetInstance().GetDialogManager().CreateCustomContentDialog(catalogEditor, UiHelpers.GetResourceString(StringDecoder.GetString(-2143502240)), DialogMode.OkCancel)
                                                              dialog.OkText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143489523))
                                                              dialog.CancelText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143493260))
                                                              dialog.Ok = Sub()
                                                                              Dim waitDialog = MainController2.GetInstance().GetDialogManager().CreateWaitDialog(DialogMode.None)
                                                                              waitDialog.Show(Sub() Thread.Sleep(2000))
                                                                              catalogEditor.SaveCatalog()
                                                                              Try
                                                                                  Me.LoadBuiltInPenTypes()
                                                                              Catch
                                                                              End Try
                                                                              waitDialog.Close()
                                                                          End Sub
                                                              dialog.Show()
                                                          End Sub
                        Me.splitBtnPenType.PopupContent.Add(customizeButton)

                    End If
                End If

            Loop While Me.builtIn_LoadCount <> 0

            Me.isLoadingBuiltIn_PenType = False
        End Sub))

    End Sub

    ''' <summary>
    ''' Builds the menu recursively. Each visible child catalog becomes a pinnable SplitButton whose
    ''' popup starts with an empty StackPanel, followed by its own groups and pens. Returns the
    ''' parent's popup count after adding, which the caller compares with 1. Example: a group with
    ''' two pens returns 3 and is shown; an empty group returns 1 and is dropped.
    ''' </summary>
    Private Function LoadCatlogCascadingMenu(catlog As Catalog, parentButton As SplitButton, tier As Integer) As Integer
        If catlog.CatalogList IsNot Nothing Then
            For Each cg In catlog.CatalogList
                If cg.Hidden Then
                    Continue For
                End If

                Dim gp As SplitButton = New SplitButton
                gp.ParentSplitButton = parentButton
                gp.IsShowPin = True
                gp.Text = cg.Text
                If cg.Hidden Then
                    gp.Visibility = Visibility.Collapsed
                End If
                If cg.Icon <> String.Empty Then

                    ' Icons use paths relative to the built-in folder; a missing icon file leaves
                    ' the group without one.
                    Dim iconPath As String = ConvertToFullPath(Me.buildIn_PenTypePath, cg.Icon)

                    If File.Exists(iconPath) Then
                        Dim bi = UiHelpers.LoadBitmapResized(iconPath, -1, -1)
                        bi.Freeze()
                        gp.Icon = bi

                    End If
                End If
                Dim sp = New StackPanel
                gp.PopupContent.Add(sp)

                ' The group's own StackPanel counts as one, so a group needs more to be shown.
                If Me.LoadCatlogCascadingMenu(cg, gp, tier + 1) > 1 Then
                    parentButton.PopupContent.Add(gp)

                End If

                ' Pumps the dispatcher between items so the UI keeps responding during a long
                ' build. This is also where nested LoadBuiltInPenTypes calls can arrive.
                DispatcherHelper.DoEvents()
            Next
        End If

        If catlog.FrameDefinitionList IsNot Nothing Then
            For Each fd In catlog.FrameDefinitionList

                ' A pen whose file is missing is skipped; the full path goes into Tag for the
                ' click handler.
                Dim penFile = ConvertToFullPath(Me.buildIn_PenTypePath, fd.Uri)
                If Not File.Exists(penFile) Then
                    Continue For

                End If
                Dim RB = New CustomRadioButton()
                RB.GroupName = StringDecoder.GetString(-2143500664)
                RB.Tag = penFile
                RB.Text = fd.Title

                Dim hasIcon As Boolean = False
                If fd.Icon <> String.Empty Then
                    Dim iconPath As String = ConvertToFullPath(Me.buildIn_PenTypePath, fd.Icon)
                    If File.Exists(iconPath) Then
                        Dim bi = UiHelpers.LoadBitmapResized(iconPath, -1, -1)
                        bi.Freeze()
                        RB.Icon = bi
                        hasIcon = True

                    End If
                End If

                ' Without an icon file, the pen's own XAML rendered at 32×32 serves as its icon.
                If Not hasIcon Then

                    Try
                        Dim dp = Me.GetDrawingPen(penFile)
                        dp.Freeze()
                        RB.Icon = dp
                    Catch
                        ' A pen file that cannot be rendered is left out like a missing one.
                        Continue For
                    End Try
                End If

                ' The path comes from the clicked button's Tag and is checked again at click time,
                ' since the file can disappear after the menu was built. A missing file shows a
                ' message and leaves the tool unchanged.
                AddHandler RB.Click, Sub(x As Object, y As RoutedEventArgs)
                                         Dim penPath = CType(y.Source, CustomRadioButton).Tag.ToString
                                         If Not File.Exists(penPath) Then

                                             MainController2.GetInstance().ShowMessage(UiHelpers.GetResourceString(StringDecoder.GetString(-2143494476)), String.Empty)
                                             Return
                                         End If
                                         MainViewModel.Current.IDrawBoard.XamlFileURI = penPath
                                         MainViewModel.Current.IDrawBoard.CurrentTool = ToolType.personalPen
                                         If Not Me.splitBtnPenType.IsPinned Then
                                             Me.splitBtnPenType.IsPopupOpened = False
                                         End If

                                     End Sub

                parentButton.PopupContent.Add(RB)
                DispatcherHelper.DoEvents()

            Next
        End If

        Return parentButton.PopupContent.Count

    End Function

    ''' <summary>
    ''' Backslashes become forward slashes. If the result starts with the marker string, every
    ''' occurrence of the marker is replaced by the base path plus a separator string, not only the
    ''' leading one. Other paths come back unchanged apart from the slashes.
    ''' </summary>
    Private Shared Function ConvertToFullPath(reletivePath As String, filePath As String) As String
        Dim fullPath = filePath.Replace("\"c, "/"c)
        If fullPath.StartsWith(StringDecoder.GetString(-2143500647)) Then
            fullPath = fullPath.Replace(StringDecoder.GetString(-2143500647), reletivePath & StringDecoder.GetString(-2143500633))
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' 获取画笔
    ''' </summary>
    ''' <param name="penFile">画笔定义文件</param>
    Private Function GetDrawingPen(penFile As String) As ImageSource
        ' Loads the pen's XAML into a Viewbox, lays it out at 32×32 and renders it at 96 DPI, so
        ' 32 pixels equal 32 units. As a side step, the bitmap is saved as a PNG beside the pen
        ' file under a changed extension when no such file exists, and write failures are ignored.
        ' Invalid XAML throws, and the caller then leaves the pen out.
        Dim v As Viewbox
        Dim buttonMap As RenderTargetBitmap
        Using fs = New FileStream(penFile, FileMode.Open, FileAccess.Read)
            Dim w = 32
            Dim h = 32
            Dim penSize As New System.Windows.Size(w, h)
            v = New Viewbox()
            v.Child = Markup.XamlReader.Load(fs)
            v.Measure(penSize)
            v.Arrange(New Rect(penSize))

            buttonMap = New RenderTargetBitmap(w, h, 96, 96, PixelFormats.Pbgra32)
            buttonMap.Render(v)

            Try
                Dim tmpPicPath = Path.ChangeExtension(penFile, StringDecoder.GetString(-2143486643))
                If Not File.Exists(tmpPicPath) Then
                    Dim encoder = New PngBitmapEncoder()
                    encoder.Frames.Add(BitmapFrame.Create(buttonMap))
                    Using pngStream = New FileStream(tmpPicPath, FileMode.Create)
                        encoder.Save(pngStream)
                    End Using
                End If
            Catch

            End Try

            ' Returned from inside Using: the bitmap is already complete, and the file stream
            ' closes on the way out.
            Return buttonMap
        End Using
    End Function

    Friend Function GetPopupContentPanel() As StackPanel
        Return Me.stackPanel_pageManagerList_Bum
    End Function

    ''' <summary>
    ''' 加载实用工具按钮
    ''' </summary>
    Private Sub LoadUtilitiesButtons()
        ' Clearing the popup also drops the catalog tool groups that LoadCustomTools appended
        ' earlier, so a rebuild does not duplicate them.
        Me.splitBtnUtilities.PopupContent.Clear()

        Dim info As ButtonInfo
        Dim i As Integer
        Dim isNotPEDB As Boolean = True
        If AppState.LastMessage = ResourceKeys.Key22 Then
            isNotPEDB = True
        End If

        For Each info In ButtonManager.GetUtilitiesButtonInfo().Children
            If Not isNotPEDB AndAlso info.Children IsNot Nothing Then
                For i = 0 To info.Children.Count - 1
                    If info.Children(i).ID = StringDecoder.GetString(-2143497490) Then
                        info.Children.RemoveAt(i)
                        isNotPEDB = True
                        Exit For
                    End If
                Next
            End If

            ' Every ButtonManager entry is added except the one whose ID matches this key.
            If info.ID <> StringDecoder.GetString(-2143497555) Then
                Me.splitBtnUtilities.PopupContent.Add(MainViewModel.Current.CreateButtonControl(info))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sets materialPath to a per-culture subfolder of the registry folder, falling back to the
    ''' default language's subfolder without checking that it exists. A missing value returns early,
    ''' and a missing key throws and is ignored; either way materialPath keeps its earlier value.
    ''' </summary>
    Private Sub GetCustomToolFolder()
        Try
            Using baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32), uKey = baseKey.OpenSubKey(StringDecoder.GetString(-2143500587))
                If IsNothing(uKey.GetValue(StringDecoder.GetString(-2143500625))) Then
                    Return
                End If
                Dim ff As String = uKey.GetValue(StringDecoder.GetString(-2143500625)).ToString
                Me.materialPath = Path.Combine(ff, LanguageManager.Current.CurrentCultureLanguage)
                If Not Directory.Exists(Me.materialPath) Then
                    Me.materialPath = Path.Combine(ff, LanguageManager.Current.DefaultLanguage)
                End If
            End Using
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Skipped for one culture key. Otherwise it removes the previous catalog groups, then looks
    ''' for the catalog file: first inside materialPath, then in its parent under the current
    ''' culture's name, then under the default language's. Example: materialPath X\fr with no file
    ''' in it moves up to X and tries the culture-formatted names there.
    ''' </summary>
    Private Sub LoadCustomTools()
        If LanguageManager.Current.CurrentCultureLanguage <> StringDecoder.GetString(-2143500616) Then
            Me.GetCustomToolFolder()

            Dim configFile As String
            Dim index As Integer = -1
            For i As Integer = 0 To Me.splitBtnUtilities.PopupContent.Count - 1
                If Me.splitBtnUtilities.PopupContent(i).GetType = GetType(SplitButton) AndAlso CType(Me.splitBtnUtilities.PopupContent(i), SplitButton).Tag = StringDecoder.GetString(-2143500735) Then
                    index = i
                    Exit For
                End If
            Next
            If index > -1 Then
                ' Unlike the pen-type menu, the found group is removed too, since it and
                ' everything after it were added by AddCustomToolItems.
                For j As Integer = Me.splitBtnUtilities.PopupContent.Count - 1 To index Step -1
                    Me.splitBtnUtilities.PopupContent.RemoveAt(j)
                Next
            End If

            configFile = Path.Combine(Me.materialPath, StringDecoder.GetString(-2143500727))
            If Not File.Exists(configFile) Then
                ' materialPath itself moves up one level here, and AddCustomToolItems and
                ' OpenFrameWindow resolve relative paths against the updated value.
                Me.materialPath = Path.GetDirectoryName(Me.materialPath)
                configFile = Path.Combine(Me.materialPath, String.Format(StringDecoder.GetString(-2143500708), LanguageManager.Current.CurrentCultureLanguage))
                If Not File.Exists(configFile) Then
                    configFile = Path.Combine(Me.materialPath, String.Format(StringDecoder.GetString(-2143500708), LanguageManager.Current.DefaultLanguage))
                End If
            End If
            If File.Exists(configFile) Then
                Dim catlog = LoadFiles.LoadXML(configFile)
                If catlog IsNot Nothing Then
                    Me.AddCustomToolItems(catlog, Me.splitBtnUtilities.PopupContent)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recursive builder for the utilities catalog. Groups carry the tag that LoadCustomTools
    ''' searches for and are added only when they received at least one item, so empty branches
    ''' vanish. Returns the list's count after adding.
    ''' </summary>
    Private Function AddCustomToolItems(catlog As Catalog, items As IList) As Integer
        If catlog.CatalogList IsNot Nothing Then
            For Each cg In catlog.CatalogList
                Dim gp = New SplitButton
                gp.Tag = StringDecoder.GetString(-2143500735)
                gp.Text = cg.Text
                If cg.Icon <> String.Empty Then
                    Dim iconPath As String = ConvertToFullPath(Me.materialPath, cg.Icon)
                    If File.Exists(iconPath) Then
                        Dim bi = UiHelpers.LoadBitmapResized(iconPath, -1, -1)
                        bi.Freeze()
                        gp.Icon = bi
                    End If
                End If
                If Me.AddCustomToolItems(cg, gp.PopupContent) > 0 Then
                    items.Add(gp)
                End If
                DispatcherHelper.DoEvents()
            Next
        End If

        If catlog.FrameDefinitionList IsNot Nothing Then
            For Each fd In catlog.FrameDefinitionList
                ' Only definitions whose file exists become items; the definition itself goes into
                ' Tag.
                If File.Exists(ConvertToFullPath(Me.materialPath, fd.Uri)) Then
                    Dim rb = New CustomRadioButton()
                    rb.GroupName = StringDecoder.GetString(-2143500681)
                    rb.Tag = fd
                    rb.Text = fd.Title
                    If fd.Icon <> String.Empty Then
                        Dim iconPath As String = ConvertToFullPath(Me.materialPath, fd.Icon)
                        If File.Exists(iconPath) Then
                            Dim bi = UiHelpers.LoadBitmapResized(iconPath, -1, -1)
                            bi.Freeze()
                            rb.Icon = bi
                        End If
                    End If
                    ' The radio button is unchecked at once, so it acts as a launch button. The
                    ' popup closes unless pinned, and a failure to open is shown as an error
                    ' notification.
                    AddHandler rb.Click, Sub(x As Object, y As RoutedEventArgs)
                                             If Not Me.splitBtnUtilities.IsPinned Then
                                                 Me.splitBtnUtilities.IsPopupOpened = False
                                             End If
                                             Dim source = CType(y.Source, CustomRadioButton)
                                             source.IsChecked = False
                                             Try
                                                 Me.OpenFrameWindow(CType(source.Tag, FrameDefinition), Window.GetWindow(Me))
                                             Catch ex As Exception
                                                 MainController2.GetInstance().NotifyWithKind(ex.Message, String.Empty, WPFGrowlNotification.NotificationKind.Error)
                                             End Try
                                         End Sub
                    items.Add(rb)
                    DispatcherHelper.DoEvents()
                End If
            Next
        End If

        Return items.Count
    End Function

    ''' <summary>
    ''' Opens the definition's file in a Frame inside an owned window that has no taskbar entry.
    ''' Size limits are applied only where the definition holds a number rather than NaN. One
    ''' WindowState key makes the window cover AppState.WindowRect, and any other value centres it
    ''' on the owner. After showing, a FastInput value matching one of two keys, compared
    ''' lower-cased, opens the first or second fast input.
    ''' </summary>
    Private Sub OpenFrameWindow(definition As FrameDefinition, owner As Window)
        Dim wnd As Window
        Dim frameHost As New Frame()
        frameHost.NavigationUIVisibility = NavigationUIVisibility.Hidden
        Dim framePath As String = ConvertToFullPath(Me.materialPath, definition.Uri)
        If Not File.Exists(framePath) Then
            MainController2.GetInstance().ShowMessage(UiHelpers.GetResourceString(StringDecoder.GetString(-2143494476)), String.Empty)
            Return
        End If
        frameHost.Source = New Uri(framePath)
        wnd = New Window()
        If Not Double.IsNaN(definition.Width) Then
            wnd.Width = ConverterHelper.ConvertDoubleFromString(CStr(definition.Width))
        End If
        If Not Double.IsNaN(definition.Height) Then
            wnd.Height = ConverterHelper.ConvertDoubleFromString(CStr(definition.Height))
        End If
        If Not Double.IsNaN(definition.MinWidth) Then
            wnd.MinWidth = ConverterHelper.ConvertDoubleFromString(CStr(definition.MinWidth))
        End If
        If Not Double.IsNaN(definition.MinHeight) Then
            wnd.MinHeight = ConverterHelper.ConvertDoubleFromString(CStr(definition.MinHeight))
        End If
        If Not Double.IsNaN(definition.MaxWidth) Then
            wnd.MaxWidth = ConverterHelper.ConvertDoubleFromString(CStr(definition.MaxWidth))
        End If
        If Not Double.IsNaN(definition.MaxHeight) Then
            wnd.MaxHeight = ConverterHelper.ConvertDoubleFromString(CStr(definition.MaxHeight))
        End If
        wnd.Title = definition.Title
        wnd.Content = frameHost
        ' Declared before the lambda so the handler can remove itself. On close, the frame's
        ' source is cleared and it navigates to an empty string, dropping the loaded page.
        Dim closedHandler As EventHandler = Nothing
        closedHandler = Sub(sender As Object, e As EventArgs)
                            Dim closedWindow = CType(sender, Window)
                            RemoveHandler closedWindow.Closed, closedHandler
                            Dim closedFrame = CType(closedWindow.Content, Frame)
                            If closedFrame IsNot Nothing Then
                                closedFrame.Source = Nothing
                                closedFrame.Navigate(String.Empty)
                                closedFrame = Nothing
                            End If
                        End Sub
        AddHandler wnd.Closed, closedHandler
        wnd.ShowInTaskbar = False
        wnd.Owner = owner
        wnd.WindowStartupLocation = WindowStartupLocation.Manual
        Select Case definition.WindowState
            Case StringDecoder.GetString(-2143500792)
                Dim screenRect As Rect = AppState.WindowRect
                wnd.Left = screenRect.Left
                wnd.Top = screenRect.Top
                wnd.Width = screenRect.Width
                wnd.Height = screenRect.Height
            Case Else
                wnd.WindowStartupLocation = WindowStartupLocation.CenterOwner
        End Select
        wnd.Show()
        wnd.Activate()
        wnd.Focus()
        If Not String.IsNullOrEmpty(definition.FastInput) Then
            If definition.FastInput.ToLower = StringDecoder.GetString(-2143500775) Then
                MainController2.Placeholder.OpenFirstFastInput()
                Return
            End If
            If definition.FastInput.ToLower = StringDecoder.GetString(-2143500762) Then
                MainController2.Placeholder.OpenSecondFastInput()
            End If
        End If
    End Sub

    Private Sub Initialize_SplitListBum()

        ' The list holds a picture of each page, in the pages' order: a page itself can't stand in the list, it is
        ' shown on the board.
        Dim papers = MainViewModel.Current.IDrawBoard.DrawingPapers
        Dim thumbnailOf = Function(paper As Visual) New VisualBrush(paper) With {.Stretch = Stretch.Uniform}
        Dim thumbnails As New ObjectModel.ObservableCollection(Of VisualBrush)(papers.Cast(Of Visual)().Select(thumbnailOf))
        ' Keeps the thumbnails index-aligned with the pages for Add, Remove and Move of one item
        ' each; other actions leave the thumbnail list as it is.
        AddHandler papers.CollectionChanged, Sub(sender, e)
                                                 Select Case e.Action
                                                     Case Specialized.NotifyCollectionChangedAction.Add
                                                         thumbnails.Insert(e.NewStartingIndex, thumbnailOf(e.NewItems(0)))
                                                     Case Specialized.NotifyCollectionChangedAction.Remove
                                                         thumbnails.RemoveAt(e.OldStartingIndex)
                                                     Case Specialized.NotifyCollectionChangedAction.Move
                                                         thumbnails.Move(e.OldStartingIndex, e.NewStartingIndex)
                                                 End Select
                                             End Sub
        Me.listBox_Pages_Bum.ItemsSource = thumbnails
        ' SelectedIndex binds to a property of the page collection. Selector.SelectedIndex binds
        ' two-way by default, so picking a thumbnail also sets that property, and the index
        ' matches because the thumbnails stay aligned.
        Dim bin As New Binding(StringDecoder.GetString(-2143496597))
        bin.Source = MainViewModel.Current.IDrawBoard.DrawingPapers
        Me.listBox_Pages_Bum.SetBinding(Selector.SelectedIndexProperty, bin)
        ' Dropping a thumbnail moves the page itself, and the thumbnail follows through the Move
        ' branch above. The event is reached through the type name, so this handler also reacts to
        ' MoveItem raised for any other list using that behaviour.
        AddHandler AttachedBehaviours.DragAndDrop.MoveItem, Sub(sourceIndex As Integer, targetIndex As Integer)
                                                                 MainViewModel.Current.IDrawBoard.DrawingPapers.MovePaper(sourceIndex, targetIndex)
                                                             End Sub

    End Sub

    Private Sub paperListThumbnail_btn_Click(sender As Object, e As RoutedEventArgs)
        ClosePaperPopup()
    End Sub

    Friend Sub ClosePaperPopup()
        Me.splitBtnPageThumb.IsPopupOpened = False
    End Sub

    ''' <summary>
    ''' 切换 缩略图的 展开状态
    ''' </summary>
    Friend Sub TogglePaperPopup()

        Me.splitBtnPageThumb.IsPopupOpened = Not Me.splitBtnPageThumb.IsPopupOpened
    End Sub

    ''' <summary>
    ''' A double click closes the page popup only in single-selection mode.
    ''' </summary>
    Private Sub PageThumbnail_DoubleMouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If (Me.listBox_Pages_Bum.SelectionMode = SelectionMode.Single) AndAlso e.ClickCount = 2 Then
            Me.splitBtnPageThumb.IsPopupOpened = False
        End If

    End Sub

    ''' <summary>
    ''' In single-selection mode any touch down closes the popup, not only a double tap.
    ''' </summary>
    Protected Sub PageThumbnail_DoubleTouchDown(ByVal sender As Object, ByVal e As TouchEventArgs)
        If (Me.listBox_Pages_Bum.SelectionMode = SelectionMode.Single) Then

            Me.splitBtnPageThumb.IsPopupOpened = False

        End If

    End Sub

    Private Sub paperListDeleteEmptyPages_Btn_Click(sender As Object, e As RoutedEventArgs)
        MainViewModel.Current.RemoveEmptyPages()

    End Sub

    Private Sub PagesList_PreviewTouchDown(sender As Object, e As TouchEventArgs)
        touchStartPoint = e.GetTouchPoint(Me.listBox_Pages_Bum).Position
        isTouchDragReady = True
    End Sub

    Private Sub PagesList_PreviewTouchMove(sender As Object, e As TouchEventArgs)
        Dim current As Point = e.GetTouchPoint(Me.listBox_Pages_Bum).Position
        Dim diff As Vector = touchStartPoint - current
        ' A horizontal move past the system drag distance, while armed, selects the item under the
        ' start point and starts a move drag of it. A vertical move past the vertical distance
        ' disarms until the next touch down, so scrolling does not turn into a drag. Example:
        ' moving 3 units right and 20 down disarms, and moving right afterwards does nothing.
        If isTouchDragReady AndAlso Math.Abs(diff.X) > SystemParameters.MinimumHorizontalDragDistance Then
            Dim data As Object = AttachedBehaviours.DragAndDrop.GetObjectDataFromPoint(Me.listBox_Pages_Bum, touchStartPoint)
            If data IsNot Nothing Then
                Me.listBox_Pages_Bum.SelectedItem = data
                ' DoDragDrop blocks until the drop has finished.
                DragDrop.DoDragDrop(Me.listBox_Pages_Bum, data, DragDropEffects.Move)
                Return
            End If
        End If
        If Math.Abs(diff.Y) > SystemParameters.MinimumVerticalDragDistance Then
            isTouchDragReady = False
        End If
    End Sub

    ''' <summary>
    ''' PageDown and PageUp move the selection by one and clamp at the ends. Example with 5 pages:
    ''' index 4 stays 4 on PageDown, and with nothing selected (-1) either key selects 0.
    ''' </summary>
    Private Sub PagesList_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.PageDown Then
            Me.listBox_Pages_Bum.SelectedIndex = Math.Min(Me.listBox_Pages_Bum.SelectedIndex + 1, Me.listBox_Pages_Bum.Items.Count - 1)
            e.Handled = True
            Return
        End If
        If e.Key = Key.PageUp Then
            Me.listBox_Pages_Bum.SelectedIndex = Math.Max(Me.listBox_Pages_Bum.SelectedIndex - 1, 0)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' 使用 用户的材料库中的 文件在图片中加载到背景按钮中
    ''' </summary>
    Private Sub LoadBackgroundButtons()
        ' Rebuilds the background popup. Each CustomRadioButton from ButtonManager, top-level or
        ' inside a SplitButton's popup, goes through AddBackgroundItem, which adds the
        ' set-as-default menu and marks the favourite. Up to eight library images then go into the
        ' last control, which must be a SplitButton. If no button matched the saved default, an
        ' image or video default is restored from its backup, or reset when none exists, and added
        ' as an extra button.
        Me.GetRealMaterialLibraryFolderPath()
        Dim imageExtensions As ArrayList = New ArrayList(New String() {StringDecoder.GetString(-2143488172), StringDecoder.GetString(-2143495227), StringDecoder.GetString(-2143486643), StringDecoder.GetString(-2143495618)})
        Me.splitBtnBackground.PopupContent.Clear()
        ' The favourite button was among those cleared; AddBackgroundItem marks it anew.
        Me.favoriteRadioButton = Nothing
        For Each btnInfo In ButtonManager.GetBackgroundButtonInfo().Children
            Dim ctrl = MainViewModel.Current.CreateButtonControl(btnInfo)

            ' The type tests are exact, so subclasses of SplitButton or CustomRadioButton are
            ' added without this processing.
            If ctrl.GetType = GetType(SplitButton) Then
                Dim btn = CType(ctrl, SplitButton)
                For Each scb In btn.PopupContent
                    AddBackgroundItem(CType(scb, Control))
                Next
            ElseIf ctrl.GetType = GetType(CustomRadioButton) Then

                AddBackgroundItem(ctrl)

            End If
            Me.splitBtnBackground.PopupContent.Add(ctrl)
        Next
        Dim sbtn = CType(Me.splitBtnBackground.PopupContent.Last, SplitButton)
        Dim fi As New DirectoryInfo(materialLibraryFolderPath & StringDecoder.GetString(-2143500753))
        '将背景图片库图片加载到背景按钮中
        If fi.Exists Then
            '当前从 图片 库中加载的图片的数量
            Dim i As Integer = 0
            Dim infos = fi.GetFiles
            Dim newBg As PaperBackground
            For Each fc In infos
                If i >= 8 Then
                    Exit For
                End If

                If Not imageExtensions.Contains(fc.Extension) Then
                    Continue For
                End If
                newBg = New PaperBackground

                newBg.Type = BgType.image
                newBg.Opacity = 1
                ' The button uses the path returned by CacheFilesManager.SaveFileWithHashName for
                ' the library file, not the library path itself; images are tiled at full opacity.
                newBg.ImageURIString = CacheFilesManager.SaveFileWithHashName(fc.FullName, AppState.CacheFiles.CacheFolder, Path.GetExtension(fc.FullName))
                newBg.PicturePosition = PicturePositionEnum.tile

                Dim crb = MainViewModel.Current.AddBackgroundItem(sbtn.PopupContent, newBg)
                AddBackgroundItem(crb)

                i += 1

            Next

        End If

        If Me.favoriteRadioButton Is Nothing Then

            ' Only image and video defaults depend on a file, so only they need the file check.
            If AppSettings.Current.Page_DefaultBackground.Type = BgType.image OrElse AppSettings.Current.Page_DefaultBackground.Type = BgType.video Then

                Dim url As String = AppSettings.Current.Page_DefaultBackground.ImageURIString

                If Not File.Exists(url) Then
                    ' The backup sits in the data folder under the file's name plus bakExtension;
                    ' for example, a default at ...\sea.jpg is restored from the data folder's
                    ' sea.jpg followed by that extension. Without a backup, the default resets to
                    ' a new PaperBackground and settings are saved.
                    Dim bakFile = Path.Combine(AppFolders.EnsureDataFolder(), Path.GetFileName(url) & Me.bakExtension)
                    If Not File.Exists(bakFile) Then
                        AppSettings.Current.Page_DefaultBackground = New PaperBackground
                        AppSettings.Current.SaveSettings()
                    Else
                        File.Copy(bakFile, url)
                    End If
                End If
                If File.Exists(url) Then
                    Dim crb = MainViewModel.Current.AddBackgroundItem(sbtn.PopupContent, AppSettings.Current.Page_DefaultBackground)
                    AddBackgroundItem(crb)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only CustomRadioButton controls get the context menu; other controls pass through unchanged.
    ''' When a button is added, it is marked favourite and its background applied to the board if
    ''' PaperBackground.Equals finds it equal to the saved default.
    ''' </summary>
    Friend Sub AddBackgroundItem(backgroundButton As Control)
        If backgroundButton.GetType = GetType(CustomRadioButton) Then
            Dim rb As CustomRadioButton
            Dim menuItemPopyToDefaultBackGround = New MenuItem
            menuItemPopyToDefaultBackGround.SetResourceReference(HeaderedItemsControl.HeaderProperty, StringDecoder.GetString(-2143500739))

            ' A PaperBackground parameter is used as is, and a string is turned into a background
            ' by name. For image and video, old backups matching the pattern are deleted, with
            ' failures ignored, and the new file is backed up unless a backup of that name already
            ' exists. Settings are saved and the favourite mark moves to this button.
            AddHandler menuItemPopyToDefaultBackGround.Click, Sub()
                                                                  Dim selectedButton As CustomRadioButton
                                                                  Dim needsBackup As Boolean = False
                                                                  selectedButton = CType(backgroundButton, CustomRadioButton)

                                                                  If selectedButton.CommandParameter.GetType = GetType(PaperBackground) Then
                                                                      MainViewModel.Current.IDrawBoard.DefaultBackground = CType(selectedButton.CommandParameter, PaperBackground)

                                                                      If MainViewModel.Current.IDrawBoard.DefaultBackground.Type = BgType.image OrElse
                                                                          MainViewModel.Current.IDrawBoard.DefaultBackground.Type = BgType.video Then
                                                                          needsBackup = True
                                                                      End If

                                                                  Else
                                                                      MainViewModel.Current.IDrawBoard.DefaultBackground = MainViewModel.CreateBackgroundFromName(CStr(selectedButton.CommandParameter))
                                                                  End If
                                                                  If needsBackup Then
                                                                      Dim imageFileName = MainViewModel.Current.IDrawBoard.DefaultBackground.ImageURIString

                                                                      For Each bakFile In Directory.GetFiles(AppFolders.EnsureDataFolder(), StringDecoder.GetString(-2143500975) & Me.bakExtension)
                                                                          Try
                                                                              File.Delete(bakFile)
                                                                          Catch

                                                                          End Try
                                                                      Next
                                                                      Dim tmp = Path.Combine(AppFolders.EnsureDataFolder(), Path.GetFileName(imageFileName) & Me.bakExtension)
                                                                      If Not File.Exists(tmp) Then

                                                                          File.Copy(imageFileName, tmp)
                                                                      End If

                                                                  End If

                                                                  AppSettings.Current.Page_DefaultBackground = MainViewModel.Current.IDrawBoard.DefaultBackground
                                                                  AppSettings.Current.SaveSettings()
                                                                  If Me.favoriteRadioButton IsNot Nothing Then
                                                                      Me.favoriteRadioButton.IsFavorite = False
                                                                  End If
                                                                  Me.favoriteRadioButton = selectedButton
                                                                  selectedButton.IsFavorite = True
                                                              End Sub

            Dim paper As PaperBackground
            Dim menu = New ContextMenu()
            menu.Items.Add(menuItemPopyToDefaultBackGround)
            backgroundButton.ContextMenu = menu
            rb = CType(backgroundButton, CustomRadioButton)
            If rb.CommandParameter.GetType = GetType(PaperBackground) Then
                paper = CType(rb.CommandParameter, PaperBackground)
            Else
                paper = MainViewModel.CreateBackgroundFromName(CStr(rb.CommandParameter))
            End If

            If AppSettings.Current.Page_DefaultBackground.Equals(paper) Then
                rb.IsFavorite = True
                Me.favoriteRadioButton = rb
                If MainViewModel.Current.IDrawBoard IsNot Nothing Then
                    MainViewModel.Current.IDrawBoard.DefaultBackground = paper
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Called before each library scan so the root follows the registry; a missing key throws and
    ''' is ignored.
    ''' </summary>
    Private Sub GetRealMaterialLibraryFolderPath()
        Try
            Using baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32), uKey = baseKey.OpenSubKey(StringDecoder.GetString(-2143500587))
                If IsNothing(uKey.GetValue(StringDecoder.GetString(-2143488814))) Then
                    Return
                End If
                Dim ff As String = uKey.GetValue(StringDecoder.GetString(-2143488814)).ToString
                ' The registry value replaces the library root only when that folder exists. It
                ' also becomes AppState.MaterialLibraryFolderPath. Otherwise the folder under the base
                ' directory is kept.
                If Directory.Exists(ff) Then
                    Me.materialLibraryFolderPath = ff
                    AppState.MaterialLibraryFolderPath = Me.materialLibraryFolderPath
                End If
            End Using
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Refreshes the library root, then loads the localized catalog from one of its subfolders
    ''' (current culture, else default language) and collects folder display names for
    ''' FileSystemObjectViewModel. Each subfolder of that folder becomes an expanded tree node under
    ''' FileSystemObjectViewModel.Instance. Any exception ends the work silently.
    ''' </summary>
    Private Sub GetCustomDefineFileFolder()
        GetRealMaterialLibraryFolderPath()

        _CustomFolderNameDictionary.Clear()

        FileSystemObjectViewModel.Preset(FileSystemObjectViewModel.Instance)
        Try
            Dim locFolder As String = materialLibraryFolderPath & StringDecoder.GetString(-2143500324)
            If Directory.Exists(locFolder) Then
                Dim locLanguageFile = Path.Combine(locFolder, String.Format(StringDecoder.GetString(-2143500305), LanguageManager.Current.CurrentCultureLanguage))
                If Not File.Exists(locLanguageFile) Then
                    locLanguageFile = Path.Combine(locFolder, String.Format(StringDecoder.GetString(-2143500305), LanguageManager.Current.DefaultLanguage))
                End If
                If File.Exists(locLanguageFile) Then
                    Dim catlog = LoadFiles.LoadXML(locLanguageFile)

                    If catlog IsNot Nothing Then

                        Me.AddFolderNames(_CustomFolderNameDictionary, catlog, materialLibraryFolderPath)

                    End If
                End If
                FileSystemObjectViewModel.CustomFolderNameDictionary.Clear()
                For Each pair In _CustomFolderNameDictionary
                    FileSystemObjectViewModel.CustomFolderNameDictionary.Add(pair.Key, pair.Value)
                Next

                For Each folder In New DirectoryInfo(locFolder).GetDirectories

                    Dim folderModel = New FileSystemObjectViewModel(folder.FullName, FileSystemObjectViewModel.Instance)
                    FileSystemObjectViewModel.Instance.Folders.Add(folderModel)
                    folderModel.IsExpanded = True

                Next
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Starts a helper program from the base directory, passing the culture in its argument,
    ''' through StartOneInstance. If the program file is missing nothing happens, and start errors
    ''' are ignored.
    ''' </summary>
    Protected Sub SplitButton_Click(sender As Object, e As RoutedEventArgs)
        Dim stickerPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143500415))
        If Not File.Exists(stickerPath) Then
            Return
        End If

        Try
            Dim arg = String.Format(StringDecoder.GetString(-2143500385), LanguageManager.Current.CurrentCultureLanguage)
            Evdenex.Ex.Extensions.ProcessExtension.StartOneInstance(New ProcessStartInfo(stickerPath, arg) With {.UseShellExecute = True})
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Walks the catalog tree with nesting paths: each catalog's Folder is combined with its
    ''' parent's path. Example: root L, Folder a, child Folder b gives L\a and L\a\b. The first text
    ''' for a path wins, and later duplicates are skipped.
    ''' </summary>
    Private Sub AddFolderNames(ByRef coll As IDictionary, catlog As Catalog, reletivePath As String)
        Dim folderPath = Path.Combine(reletivePath, catlog.Folder)
        If Not coll.Contains(folderPath) Then
            coll.Add(folderPath, catlog.Text)
        End If

        If catlog.CatalogList IsNot Nothing Then
            For Each cg In catlog.CatalogList
                AddFolderNames(coll, cg, folderPath)
            Next
        End If

    End Sub

    ''' <summary>
    ''' 启动截屏程序
    ''' </summary>
    Private Sub StartScreenshot(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The screenshot helper is restarted as a single instance with the culture appended to its
        ' argument. Its process ID is recorded once in AppState.HelperProcessIds, and the app then
        ' switches to desktop mode.
        Dim proSsnapFromScreen As Process = Evdenex.Ex.Extensions.ProcessExtension.ReStartOneInstance(New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143500370)), StringDecoder.GetString(-2143500353) & LanguageManager.Current.CurrentCultureLanguage))
        If Not AppState.HelperProcessIds.Contains(proSsnapFromScreen.Id) Then
            AppState.HelperProcessIds.Add(proSsnapFromScreen.Id)
        End If

        MainController2.GetInstance().SetMode(DisplayMode.Desktop)

    End Sub

    ''' <summary>
    ''' Opens the button's context menu above it, while ShowContextMenu_Click below keeps the menu's
    ''' own placement; both need a ContextMenu on the button.
    ''' </summary>
    Private Sub ShowContextMenuAbove_Click(sender As Object, e As RoutedEventArgs)
        Dim btn = CType(sender, Button)
        btn.ContextMenu.Placement = PlacementMode.Top
        btn.ContextMenu.PlacementTarget = btn
        btn.ContextMenu.IsOpen = True
    End Sub

    Private Sub ShowContextMenu_Click(sender As Object, e As RoutedEventArgs)
        Dim btn = CType(sender, Button)
        btn.ContextMenu.PlacementTarget = btn
        btn.ContextMenu.IsOpen = True
    End Sub

    ''' <summary>
    ''' Collapses or expands the tool panel by animating its Height together with the Angle of a
    ''' named RotateTransform. Collapse runs from the current height to 0 and to 180 degrees over
    ''' Duration.Automatic, which a DoubleAnimation resolves to one second, and holds its end values
    ''' (HoldEnd). Expand runs 0.5 s and stops at the end (Stop), so height and angle return to
    ''' their unanimated values. The tooltip key is switched to match.
    ''' </summary>
    Private Sub WidthFlip()
        Dim anim = New DoubleAnimation
        Storyboard.SetTargetName(anim, Me.stackPanel_Tool_popupGroup.Name)
        Storyboard.SetTargetProperty(anim, New PropertyPath(FrameworkElement.HeightProperty))

        Dim myDoubleAnimation As New DoubleAnimation
        Storyboard.SetTargetName(myDoubleAnimation, StringDecoder.GetString(-2143500469))
        Storyboard.SetTargetProperty(myDoubleAnimation, New PropertyPath(RotateTransform.AngleProperty))

        Dim myWidthFlip As New Storyboard()
        myWidthFlip.Children.Add(anim)
        myWidthFlip.Children.Add(myDoubleAnimation)
        If isToolPanelCollapsed Then

            anim.To = Me.stackPanel_Tool_popupGroup.ActualHeight
            anim.Duration = New Duration(TimeSpan.FromSeconds(0.5))
            anim.BeginTime = New TimeSpan?(TimeSpan.FromSeconds(0))

            myDoubleAnimation.To = 0
            myDoubleAnimation.Duration = New Duration(TimeSpan.FromSeconds(0.5))
            myDoubleAnimation.BeginTime = New TimeSpan?(TimeSpan.FromSeconds(0))

            myWidthFlip.FillBehavior = FillBehavior.Stop
            myWidthFlip.Begin(Me)
            btnFullScreen.SetResourceReference(FrameworkElement.ToolTipProperty, StringDecoder.GetString(-2143500454))

        Else
            anim.From = Me.stackPanel_Tool_popupGroup.ActualHeight
            anim.To = 0

            anim.Duration = Duration.Automatic
            anim.BeginTime = New TimeSpan?(TimeSpan.FromSeconds(0))

            myDoubleAnimation.To = 180
            myDoubleAnimation.Duration = Duration.Automatic
            myDoubleAnimation.BeginTime = New TimeSpan?(TimeSpan.FromSeconds(0))

            myWidthFlip.FillBehavior = FillBehavior.HoldEnd
            myWidthFlip.Begin(Me)
            btnFullScreen.SetResourceReference(FrameworkElement.ToolTipProperty, StringDecoder.GetString(-2143500422))

            ' After collapsing, a toolbar above the top edge is moved down to 0.
            If Me.Top < 0 Then
                Me.Top = 0
            End If
        End If
        isToolPanelCollapsed = Not isToolPanelCollapsed
        Me.UpdateLayout()
    End Sub

    Private Sub widthBtn_Click(sender As Object, e As RoutedEventArgs)
        WidthFlip()
    End Sub

    ''' <summary>
    ''' Hiding disables the pen-type button and collapses both drawing lists and the opacity button.
    ''' Showing re-enables the button, shows each list only if that list is enabled, and always
    ''' shows the opacity button.
    ''' </summary>
    Friend Sub SetDrawingToolsHidden(hidden As Boolean)
        Me.splitBtnPenType.IsEnabled = Not hidden
        If hidden Then
            Me.drawingToolList1.Visibility = Visibility.Collapsed
            Me.drawingToolList2.Visibility = Visibility.Collapsed
            Me.btnOpacity.Visibility = Visibility.Collapsed

        Else
            If Me.drawingToolList1.IsEnabled Then
                Me.drawingToolList1.Visibility = Visibility.Visible

            End If
            If Me.drawingToolList2.IsEnabled Then
                Me.drawingToolList2.Visibility = Visibility.Visible
            End If
            Me.btnOpacity.Visibility = Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Returns whether UiHelpers.OpenFile reported success, and enters desktop mode only in that
    ''' case.
    ''' </summary>
    Private Function OpenMenuFile(filePath As String) As Boolean
        Dim opened As Boolean = UiHelpers.OpenFile(filePath)
        If opened Then
            MainController2.GetInstance().SetMode(DisplayMode.Desktop)
        End If
        Return opened
    End Function

    Private Sub SendPage_Click(sender As Object, e As RoutedEventArgs)
        SendingWindowManager.GetInstance().SendCurrentPage()
    End Sub

    ''' <summary>
    ''' Shows the launch button only when the registry gives a path to an existing file, and keeps
    ''' that path in Tag. A missing key leaves the button hidden; a missing value throws and is
    ''' ignored.
    ''' </summary>
    Private Sub LoadToolLauncher()
        Dim found As Boolean = False
        Dim exePath As String = String.Empty
        Try
            Using baseKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32), launcherKey = baseKey.OpenSubKey(StringDecoder.GetString(-2143500518))
                If Not IsNothing(launcherKey) Then
                    exePath = launcherKey.GetValue(StringDecoder.GetString(-2143502142)).ToString()
                    found = File.Exists(exePath)
                End If
            End Using
        Catch
        End Try
        If found Then
            Me.btnLaunchTool.Tag = exePath
        End If
        Me.btnLaunchTool.Visibility = IIf(found, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' The file is checked again at click time. The argument ends in 0 when the button sits on the
    ''' primary screen and 1 otherwise.
    ''' </summary>
    Private Sub LaunchTool_Click(sender As Object, e As RoutedEventArgs)
        Dim exePath As String = Me.btnLaunchTool.Tag.ToString()
        If File.Exists(exePath) Then
            Try
                Dim screenIndex As Integer = IIf(WpfScreen.GetScreenFrom(Me.btnLaunchTool.PointToScreen(New Point(0, 0))).IsPrimary, 0, 1)
                Evdenex.Ex.Extensions.ProcessExtension.StartOneInstance(New ProcessStartInfo(exePath, StringDecoder.GetString(-2143502131) & screenIndex.ToString()))
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The menu item's Tag holds the file path.
    ''' </summary>
    Private Sub OpenMenuFile_Click(sender As Object, e As RoutedEventArgs)
        Dim filePath As String = CStr(CType(sender, MenuItem).Tag)
        OpenMenuFile(filePath)
    End Sub

    ''' <summary>
    ''' 设置面板是否显示
    ''' </summary>
    Private Sub PoupupGroupIsVisible_Changed(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs)
        ' Hiding the settings panel leaves page-select mode.
        If e.NewValue = False Then
            MainViewModel.Current.InPageSelectMode = False
        End If

    End Sub

    ''' <summary>
    ''' Adds one item per theme and, under it, one checkable swatch per optional colour, checked
    ''' when it is the current theme and colour. Themes without optional colours get no sub-items
    ''' and cannot be picked from this menu.
    ''' </summary>
    Private Sub InitializeThemeComboBox()
        Dim currentTheme As Theme = ThemesManager.Current.CurrentTheme
        Dim indexColor As Integer = ThemesManager.Current.CurrentColor
        Dim themelist = ThemesManager.Themes

        For Each t In themelist
            Dim themeItem As New MenuItem
            themeItem.SetResourceReference(HeaderedItemsControl.HeaderProperty, t.NameKey)
            Me.menuItem_Themes.Items.Add(themeItem)

            If t.OptionalColors.Count > 0 Then
                Dim colorIndex = 0
                For Each optionColor In t.OptionalColors
                    Dim ttb As New TextBlock
                    ' Colours are labelled by index: the third option, with colorIndex = 2, is shown
                    ' as "C".
                    ttb.Text = Convert.ToChar(Asc("A") + colorIndex)
                    ttb.Foreground = optionColor.Foreground
                    ttb.FontStyle = FontStyles.Italic
                    ttb.HorizontalAlignment = HorizontalAlignment.Center
                    ttb.VerticalAlignment = VerticalAlignment.Center
                    ttb.TextAlignment = TextAlignment.Center
                    Dim b As New Border With {
                            .Background = optionColor.Background,
                            .BorderBrush = optionColor.BorderBrush,
                            .BorderThickness = optionColor.BorderThickness,
                            .Width = 32,
                            .Height = 32
                        }

                    Dim smi As New MenuItem With {
                            .DataContext = t,
                            .Tag = colorIndex,
                            .Header = b,
                            .IsCheckable = True,
                            .IsChecked = (currentTheme Is t AndAlso indexColor = colorIndex)
                        }
                    ' Checks only the clicked swatch across all themes, then sets the theme before
                    ' the colour index, reading both from the item's DataContext and Tag. Every
                    ' item in the theme menu and its submenus must be a MenuItem, or the loops
                    ' throw.
                    AddHandler smi.Click, Sub(x As Object, y As RoutedEventArgs)
                                              Dim tmp = CType(x, MenuItem)
                                              For Each cMenu As MenuItem In menuItem_Themes.Items
                                                  For Each ccMenu As MenuItem In cMenu.Items
                                                      ccMenu.IsChecked = ccMenu Is tmp
                                                  Next
                                              Next
                                              ThemesManager.Current.CurrentTheme = CType(tmp.DataContext, Theme)
                                              ThemesManager.Current.CurrentColor = CInt(tmp.Tag)

                                          End Sub
                    themeItem.Items.Add(smi)

                    colorIndex += 1
                Next
            End If

        Next

    End Sub

End Class
