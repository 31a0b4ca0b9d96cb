' Opens drawing-utility tool windows above the main window and feeds their results back into the
' current drawing paper, exports annotations to Office, and switches the board between one monitor
' and all monitors. ShowToolWindow builds a control for each known button name. CreateToolWindow
' then wraps it in a window owned by the main window and tagged with that name, which lets a later
' call find and close it. Measuring tools report shapes in screen units, so each result is scaled,
' offset and normalized before InsertShape. The dual-screen toggle runs through
' RunWithDualScreenCheck, and then through the IsDualScreenMode setter, which calls
' ApplyScreenMode only when the value actually changes.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Evdenex
Imports Evdenex.DrawingInterface
Imports Evdenex.Ex
Imports Evdenex.Ex.Commands
Imports Evdenex.Ex.Extensions

Partial Friend NotInheritable Class MainViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' When visible is True, the first owned window of the main window whose Tag equals name is
    ''' closed before a new one is built. When visible is False, nothing is closed. A non-empty
    ''' bounds is applied to the mask, searchlight or zoom control after its window is shown. A name
    ''' that matches no Case opens nothing.
    ''' </summary>
    Private Sub ShowToolWindow(name As String, visible As Boolean, bounds As Rect)
        If (visible) Then
            Try
                ' Exit For stops the loop right after the first match is closed, so enumeration
                ' goes no further. Any exception from the lookup or from Close is swallowed by the
                ' empty Catch, and the new window is still created.
                For Each window As Window In MainController2.GetInstance().GetMainWindow().OwnedWindows
                    If (window.Tag = name) Then
                        window.Close()
                        Exit For
                    End If
                Next
            Catch
            End Try
        End If
        ' item collects the controls that share the common window setup at the end of the method.
        ' Cases that build and show their own window leave it as Nothing.
        Dim item As Windows.Controls.UserControl
        item = Nothing
        Select Case name
            Case "MaskLayerButton"
                Dim control As New Utilities.MaskLayer()
                Dim window = CreateToolWindow(control, name)
                window.Owner = MainController2.GetInstance().GetMainWindow()
                window.Topmost = True
                window.Show()
                ' Return leaves the whole Sub, not just the Case. It skips the common block, which
                ' is harmless here because item is still Nothing. An empty bounds keeps the
                ' control's own default rectangle.
                If (bounds.IsEmpty) Then Return
                control.SetMaskRect(bounds)
            Case "SearchlightButton"
                Dim control As New Utilities.Searchlight()
                Dim window = CreateToolWindow(control, name)
                window.Owner = MainController2.GetInstance().GetMainWindow()
                window.Topmost = True
                window.Show()
                If (bounds.IsEmpty) Then Return
                control.SetLightRect(bounds)
            Case "TimeDeviceButton"
                Dim control As New Utilities.TimeDevice()
                ' sender carries one of the action keys offered through Actions. PageUp and PageDw
                ' turn the page. The tool keys reopen that tool through ExecuteToolCommand with
                ' Rect.Empty, so the tool starts at its default area. A Nothing sender is ignored.
                AddHandler control.TimesUp, Sub(sender As Object)
                                                If (sender Is Nothing) Then
                                                    Return
                                                End If
                                                Select Case CStr(sender)
                                                    Case "PageUp"
                                                        PagePrevCommand.Execute(Nothing)
                                                    Case "PageDw"
                                                        PageNextCommand.Execute(Nothing)
                                                    Case "MaskLayerButton"
                                                        ExecuteToolCommand(CStr(sender), Rect.Empty)
                                                    Case "SearchlightButton"
                                                        ExecuteToolCommand(CStr(sender), Rect.Empty)
                                                    Case "ZoomPanelButton"
                                                        ExecuteToolCommand(CStr(sender), Rect.Empty)
                                                    Case "ProtractorButton"
                                                        ExecuteToolCommand(CStr(sender), Rect.Empty)
                                                    Case "RulerButton"
                                                        ExecuteToolCommand(CStr(sender), Rect.Empty)
                                                    Case "CompassesButton"
                                                        ExecuteToolCommand(CStr(sender), Rect.Empty)
                                                End Select
                                            End Sub
                ' Keys are the exact strings that the TimesUp handler switches on, and values are
                ' the localized labels shown for them. A duplicate key would make Add throw.
                Dim actions = New Dictionary(Of Object, String)
                actions.Add("PageUp", UiHelpers.GetResourceString("PageBtnLeft"))
                actions.Add("PageDw", UiHelpers.GetResourceString("PageBtnRight"))
                actions.Add("MaskLayerButton", UiHelpers.GetResourceString("MaskLayerButton"))
                actions.Add("ProtractorButton", UiHelpers.GetResourceString("ProtractorButton"))
                actions.Add("RulerButton", UiHelpers.GetResourceString("RulerButton"))
                actions.Add("CompassesButton", UiHelpers.GetResourceString("CompassesButton"))
                control.Actions = actions
                item = control
                ' The host window covers the whole application window, so this margin places the
                ' control 300 units in from its top-left corner.
                item.Margin = New Thickness(300, 300, 0, 0)
            Case "ScreenShotButton"
                Dim control As New Utilities.ImageCropper.ImageCropperControlPanel()
                control.WorkingBounds = AppState.WindowRect
                AddHandler control.ImageCropped, Sub(image As System.Windows.Media.Imaging.BitmapSource, rest As Int32Rect, type As Utilities.ImageCropper.CropperTypeEnum)
                                                     ' The crop rectangle is shifted by 10 units on each
                                                     ' axis and keeps its size. For example, a crop at
                                                     ' (100, 50, 400, 300) becomes (110, 60, 400, 300).
                                                     ' NormalizeRect then turns that rectangle into paper
                                                     ' coordinates for the insert.
                                                     Dim targetBounds As New Rect(rest.X + 10, rest.Y + 10, rest.Width, rest.Height)
                                                     Dim defaultExtensions = ".png"
                                                     ' Stream crops are saved as gif and everything else
                                                     ' as png. The same extension is passed to ToBytes
                                                     ' and to the cached file name, so the encoding and
                                                     ' the file name stay consistent.
                                                     If (type = Utilities.ImageCropper.CropperTypeEnum.Stream) Then
                                                         defaultExtensions = ".gif"
                                                     End If
                                                     ' The bytes are stored in the cache folder under a
                                                     ' hash-based name, and the returned path becomes the
                                                     ' Uri that InsertImage loads.
                                                     Dim f = CacheFilesManager.SaveFileWithHashName(image.ToBytes(defaultExtensions), AppState.CacheFiles.CacheFolder, defaultExtensions)
                                                     Dim newBounds As Rect = _drawingBoard.DrawingPapers.CurrentPaper.NormalizeRect(targetBounds)
                                                     Dim x = New Uri(f)
                                                     _drawingBoard.DrawingPapers.CurrentPaper.InsertImage(x, newBounds.Location, newBounds.Size, False, 0, True)
                                                     ' After an insert from any other mode, the display
                                                     ' is forced back to Default. The switch is wrapped
                                                     ' in SetSuppressed(True) and SetSuppressed(False),
                                                     ' in that order, so the mode change runs while
                                                     ' suppressed and the flag is restored afterwards.
                                                     If (MainController2.GetInstance().GetMode() <> DisplayMode.Default) Then
                                                         MainController2.GetInstance().SetSuppressed(True)
                                                         MainController2.GetInstance().SetMode(DisplayMode.Default)
                                                         MainController2.GetInstance().SetSuppressed(False)
                                                     End If
                                                 End Sub
                AddHandler control.CustomEvent, Sub(sender, e)
                                                    Select Case e
                                                        Case Utilities.ImageCropper.CustomEventEnum.Close
                                                            ' Closing the cropper sends the display to Floating
                                                            ' mode. Other CustomEvent values are ignored.
                                                            MainController2.GetInstance().SetMode(DisplayMode.Floating)
                                                    End Select
                                                End Sub
                ' The screenshot panel replaces the transparent, full-window defaults from
                ' CreateToolWindow. The window is centered on its owner, sized to its content and
                ' drawn on white, and SizeToContent overrides the width and height set there.
                Dim window = CreateToolWindow(control, name)
                window.Owner = MainController2.GetInstance().GetMainWindow()
                window.WindowStartupLocation = WindowStartupLocation.CenterOwner
                window.ResizeMode = ResizeMode.NoResize
                window.SizeToContent = SizeToContent.WidthAndHeight
                window.Background = Brushes.White
                ' AllowsTransparency is turned off before WindowStyle becomes ToolWindow. WPF
                ' rejects a transparent window whose style is not None, so this order avoids that
                ' conflict.
                window.AllowsTransparency = False
                window.WindowStyle = System.Windows.WindowStyle.ToolWindow
                window.ShowInTaskbar = False
                window.Topmost = True
                ' A resource reference, unlike a fixed string, lets the title follow the
                ' "ScreenShot" resource if the resource dictionary changes later.
                window.SetResourceReference(System.Windows.Window.TitleProperty, "ScreenShot")
                window.Show()

            Case "ZoomPanelButton"
                ' The VisualBrush renders the live current paper, so the magnifier shows what is
                ' on the board. VsX and VsY pass the paper's translation, and VsW and VsH pass the
                ' main window's size as the area the brush maps over.
                Dim zoomVB As New VisualBrush
                zoomVB.Visual = _drawingBoard.DrawingPapers.CurrentPaper

                Dim control As New Utilities.Magnifier.ZoomPanel()
                control.VsX = _drawingBoard.DrawingPapers.CurrentPaper.Translate.X
                control.VsY = _drawingBoard.DrawingPapers.CurrentPaper.Translate.Y
                control.VsW = MainController2.GetInstance().GetMainWindow().ActualWidth
                control.VsH = MainController2.GetInstance().GetMainWindow().ActualHeight
                control.Zoomvb = zoomVB
                Dim window = CreateToolWindow(control, name)
                window.Owner = MainController2.GetInstance().GetMainWindow()
                window.Topmost = True
                window.Show()
                If (bounds.IsEmpty) Then Return
                control.SetZoomRect(bounds)
            Case "CalculatorButton"
                ' The calculator gets an ordinary opaque tool window, centered on the screen and
                ' not topmost, unlike the overlay tools.
                Dim control As New Utilities.Calculator.Views.Calculator()
                Dim window = CreateToolWindow(control, name)
                window.ResizeMode = ResizeMode.NoResize
                window.Title = UiHelpers.GetResourceString("Calculator")
                window.Owner = MainController2.GetInstance().GetMainWindow()
                window.SizeToContent = SizeToContent.WidthAndHeight
                window.WindowStartupLocation = WindowStartupLocation.CenterScreen
                window.AllowsTransparency = False
                window.WindowStyle = System.Windows.WindowStyle.ToolWindow
                window.Show()
            Case "ProtractorButton"
                ' The function builds a fresh ShapeProperties from the board's current stroke
                ' color, thickness, style and element opacity each time the control invokes it.
                Dim control As New Utilities.Protractor(Function()
                                                            Dim p As New Utilities.ShapeProperties
                                                            p.color = _drawingBoard.StrokeColor
                                                            p.thickness = _drawingBoard.StrokeThickness
                                                            p.style = _drawingBoard.StrokeStyle
                                                            p.opacity = _drawingBoard.ElementOpacity
                                                            Return p
                                                        End Function)
                ' b is divided by the screen scale factors and then shifted by the application
                ' window's origin. With b = (300, 150, 600, 300), a scale of 1.5 and the window at
                ' (100, 0), b scales to (200, 100, 400, 200) and shifts to (100, 100, 400, 200).
                ' NormalizeRect then maps that to paper coordinates.
                AddHandler control.DrawingComplete, Sub(shape As Shape, pl As List(Of Point), t As String, s As Double, f As Double, b As Rect, con As Utilities.UtilityControl)
                                                        Dim rect As Rect = b
                                                        rect.Scale(1 / WpfScreen.ScaleX, 1 / WpfScreen.ScaleY)
                                                        rect.Offset(-AppState.WindowRect.Left, -AppState.WindowRect.Top)
                                                        Dim normalBounds = _drawingBoard.DrawingPapers.CurrentPaper.NormalizeRect(rect)
                                                        ' t must be the exact name of a ToolType member;
                                                        ' otherwise Enum.Parse throws and the shape is not
                                                        ' inserted.
                                                        Dim tt As ToolType = System.Enum.Parse(GetType(ToolType), t)
                                                        _drawingBoard.DrawingPapers.CurrentPaper.InsertShape(shape, pl, tt, s, f, True, True, normalBounds, Nothing, False)
                                                    End Sub
                item = control
                item.Margin = New Thickness(300, 300, 0, 0)
            Case "RulerButton"
                ' Ruler and triangle share one control class. The object initializer sets Shape
                ' after the constructor runs, which picks the ruler here.
                Dim control As New Utilities.RulerAndTriangle(Function()
                                                                  Dim p As New Utilities.ShapeProperties
                                                                  p.color = _drawingBoard.StrokeColor
                                                                  p.thickness = _drawingBoard.StrokeThickness
                                                                  p.style = _drawingBoard.StrokeStyle
                                                                  p.opacity = _drawingBoard.ElementOpacity
                                                                  Return p
                                                              End Function) With {.Shape = Utilities.RulerAndTriangle.ShapeEnum.Ruler}
                ' This handler does the same screen-to-paper conversion as the protractor handler,
                ' but this class raises DrawingCompleted rather than DrawingComplete.
                AddHandler control.DrawingCompleted, Sub(shape As Shape, pl As List(Of Point), t As String, s As Double, f As Double, b As Rect, con As Utilities.UtilityControl)
                                                         Dim rect As Rect = b
                                                         rect.Scale(1 / WpfScreen.ScaleX, 1 / WpfScreen.ScaleY)
                                                         rect.Offset(-AppState.WindowRect.Left, -AppState.WindowRect.Top)
                                                         Dim normalBounds = _drawingBoard.DrawingPapers.CurrentPaper.NormalizeRect(rect)
                                                         Dim tt As ToolType = System.Enum.Parse(GetType(ToolType), t)
                                                         _drawingBoard.DrawingPapers.CurrentPaper.InsertShape(shape, pl, tt, s, f, True, True, normalBounds, Nothing, False)
                                                     End Sub
                item = control
                item.Margin = New Thickness(300, 300, 0, 0)
            Case "TriangleButton"
                ' Same class as the ruler case, with Shape set to RightAngleTriangle.
                Dim control As New Utilities.RulerAndTriangle(Function()
                                                                  Dim p As New Utilities.ShapeProperties
                                                                  p.color = _drawingBoard.StrokeColor
                                                                  p.thickness = _drawingBoard.StrokeThickness
                                                                  p.style = _drawingBoard.StrokeStyle
                                                                  p.opacity = _drawingBoard.ElementOpacity
                                                                  Return p
                                                              End Function) With {.Shape = Utilities.RulerAndTriangle.ShapeEnum.RightAngleTriangle}
                ' Converts the triangle's result exactly as the ruler handler does before calling
                ' InsertShape.
                AddHandler control.DrawingCompleted, Sub(shape As Shape, pl As List(Of Point), t As String, s As Double, f As Double, b As Rect, con As Utilities.UtilityControl)
                                                         Dim rect As Rect = b
                                                         rect.Scale(1 / WpfScreen.ScaleX, 1 / WpfScreen.ScaleY)
                                                         rect.Offset(-AppState.WindowRect.Left, -AppState.WindowRect.Top)
                                                         Dim normalBounds = _drawingBoard.DrawingPapers.CurrentPaper.NormalizeRect(rect)
                                                         Dim tt As ToolType = System.Enum.Parse(GetType(ToolType), t)
                                                         _drawingBoard.DrawingPapers.CurrentPaper.InsertShape(shape, pl, tt, s, f, True, True, normalBounds, Nothing, False)
                                                     End Sub
                item = control
                item.Margin = New Thickness(300, 300, 0, 0)
            Case "CompassesButton"
                ' The compasses read their stroke settings through the same kind of function as
                ' the other measuring tools.
                Dim control As New Utilities.Compasses(Function()
                                                           Dim p As New Utilities.ShapeProperties
                                                           p.color = _drawingBoard.StrokeColor
                                                           p.thickness = _drawingBoard.StrokeThickness
                                                           p.style = _drawingBoard.StrokeStyle
                                                           p.opacity = _drawingBoard.ElementOpacity
                                                           Return p
                                                       End Function)
                ' The compasses' result takes the same scale, offset and NormalizeRect path into
                ' InsertShape.
                AddHandler control.DrawingComplete, Sub(shape As Shape, pl As List(Of Point), t As String, s As Double, f As Double, b As Rect, con As Utilities.UtilityControl)
                                                        Dim rect As Rect = b
                                                        rect.Scale(1 / WpfScreen.ScaleX, 1 / WpfScreen.ScaleY)
                                                        rect.Offset(-AppState.WindowRect.Left, -AppState.WindowRect.Top)
                                                        Dim normalBounds = _drawingBoard.DrawingPapers.CurrentPaper.NormalizeRect(rect)
                                                        Dim tt As ToolType = System.Enum.Parse(GetType(ToolType), t)
                                                        _drawingBoard.DrawingPapers.CurrentPaper.InsertShape(shape, pl, tt, s, f, True, True, normalBounds, Nothing, False)
                                                    End Sub
                item = control
                item.Margin = New Thickness(300, 300, 0, 0)
        End Select
        ' This is the shared path for the time device, protractor, ruler, triangle and compasses:
        ' a transparent full-window host that is owned by the main window and kept topmost.
        If (item IsNot Nothing) Then
            Dim window = CreateToolWindow(item, name)
            window.Owner = MainController2.GetInstance().GetMainWindow()
            window.Topmost = True
            window.Show()
        End If
    End Sub

    ''' <summary>
    ''' The new window is borderless, transparent and kept out of the taskbar. It is placed manually
    ''' over AppState.WindowRect. WindowStyle None is set together with AllowsTransparency True, as
    ''' WPF requires. The Tag carries tagName so ShowToolWindow can find this window again by name.
    ''' The caller sets the owner and shows the window.
    ''' </summary>
    Private Function CreateToolWindow(control As Windows.Controls.UserControl, tagName As String) As Window
        Dim home = New Window With {.WindowStyle = WindowStyle.None, .AllowsTransparency = True, .Background = Brushes.Transparent, .ShowInTaskbar = False, .WindowState = WindowState.Normal, .WindowStartupLocation = WindowStartupLocation.Manual}
        Dim bounds = AppState.WindowRect
        home.Left = bounds.Left
        home.Top = bounds.Top
        home.Width = bounds.Width
        home.Height = bounds.Height
        home.Content = control
        home.Tag = tagName
        Return home
    End Function


#Region "AnnotationToOffice"
    ''' <summary>
    ''' The command is created on first read and cached in _annotationToOfficeCommand. Its
    ''' CanExecute returns False while a slideshow is loaded.
    ''' </summary>
    Public ReadOnly Property AnnotationToOfficeAppCommand As ICommand
        Get

            If _annotationToOfficeCommand Is Nothing Then
                _annotationToOfficeCommand = New DelegateCommand(
                    Sub()
                        ' Any background other than a single color asks for confirmation first.
                        ' Only OK switches the background and exports, and Cancel does nothing. A
                        ' single-color background exports at once.
                        If IDrawBoard.DrawingPapers.CurrentPaper.BG.Type <> BgType.SingleColor Then
                            Dim dialog = MainController2.GetInstance().GetDialogManager().CreateMessageDialog(UiHelpers.GetResourceString("ChangeToWhiteBgForAnnoToOffice"), Technewlogic.WpfDialogManagement.DialogMode.OkCancel)
                            dialog.OkText = UiHelpers.GetResourceString("ChangeToWhiteBg")
                            dialog.CancelText = UiHelpers.GetResourceString("Cancel")

                            dialog.Ok = Sub()
                                            ' FromArgb(0, 255, 255, 255) has alpha 0, so the
                                            ' background is white at zero opacity. It is passed as
                                            ' its string form, #00FFFFFF.
                                            SetCustomBackgroundCommand.Execute(New PaperBackground With {.Type = BgType.SingleColor, .ColorString = Color.FromArgb(0, 255, 255, 255).ToString})
                                            ExportAnnotationsToOffice()
                                            ' After export, command availability is refreshed so
                                            ' bound buttons query CanExecute again.
                                            RaiseCommandsCanExecuteChanged()
                                        End Sub
                            dialog.Show()
                        Else
                            ExportAnnotationsToOffice()
                            RaiseCommandsCanExecuteChanged()
                        End If
                    End Sub, Function() Not AppState.IsSlideshowLoaded)
            End If
            Return _annotationToOfficeCommand
        End Get
    End Property

    Private Sub ExportAnnotationsToOffice()
        ' The application stays disabled while ProcessAnnotationToOffice runs and is re-enabled as
        ' soon as that call returns.
        AppState.IsEnabled = False
        Dim bounds = New List(Of Rect)
        Dim texts = New List(Of String)
        ' The state object shares the bounds and texts lists and holds this view model as Owner.
        ' Every queued callback calls into this one instance.
        Dim state As New AnnotationExportState(Nothing) With {.InsertRects = bounds, .ImagePaths = texts, .Owner = Me}
        ' The appends are queued with BeginInvoke, so they run later on the UI thread in queue
        ' order. The lists can still be empty when ProcessAnnotationToOffice returns; the last
        ' item inserts them all into the Office window.
        Dim p As AnnotationToPPFCallback = Sub(pageIndex, itemIndex, itemCount, location, width, height, imagePath) System.Windows.Application.Current.Dispatcher.BeginInvoke(New Action(Sub()
                                                                                                                                                                                             state.InsertPicturesAtRects(itemIndex, itemCount, pageIndex, location, width, height, imagePath)
                                                                                                                                                                                         End Sub))
        ' The callback goes along with the index of the current paper, so only that page's
        ' annotations are processed.
        IDrawBoard.ProcessAnnotationToOffice(Current.IDrawBoard.DrawingPapers.CurrentPaper.Index, p)
        AppState.IsEnabled = True
    End Sub

    ''' <summary>
    ''' The action runs at once when read-only, when the stored key is valid, or when the shared
    ''' value is 1, in that order of checks. Otherwise the activation panel is shown in a dialog,
    ''' and the action runs only from an OK whose entered key the panel accepts.
    ''' </summary>
    Private Sub RunWithDualScreenCheck(action As Action)
        If _isReadOnly = True Then
            action.Invoke()
        Else
            ' The panel is created before any check because it both validates the stored key and
            ' becomes the dialog's content if neither check passes.
            Dim saver As New ActivationPanel()
            If saver.IsStoredKeyValid() Then
                action.Invoke()
                Return
            End If

            ' Compared as a raw value; any result other than 1 falls through to the dialog.
            If SharedStateStore.ReadSharedValue() = 1 Then
                action.Invoke()
                Return
            End If

            Dim dialog = MainController2.GetInstance().GetDialogManager().CreateCustomContentDialog((saver), UiHelpers.GetResourceString("SavingAnnotation"), Technewlogic.WpfDialogManagement.DialogMode.OkCancel)
            ' With ExplicitClose, Cancel and an accepted OK call Close themselves.
            dialog.CloseBehavior = Technewlogic.WpfDialogManagement.DialogCloseBehavior.ExplicitClose
            dialog.OkText = UiHelpers.GetResourceString("DeleteAnnoAndQuit")
            dialog.CancelText = UiHelpers.GetResourceString("Cancel")
            dialog.Cancel = Sub()

                                dialog.Close()
                            End Sub
            dialog.Ok = Sub()
                            ' When the panel rejects the entered key, the handler returns without
                            ' closing. The dialog stays open for another try, and the action does
                            ' not run.
                            If Not saver.ApplyEnteredKey() Then Return
                            dialog.Close()
                            action.Invoke()
                        End Sub

            dialog.Show()
        End If
    End Sub
#End Region
#Region "DualMode"
    ''' <summary>
    ''' Setting the current value again returns early, so nothing is raised and the layout is not
    ''' reapplied. PropertyChanged fires before ApplyScreenMode, so bindings see the new value
    ''' before the screens are rearranged.
    ''' </summary>
    Public Property IsDualScreenMode As Boolean
        Get
            Return _dualScreenMode
        End Get
        Set(ByVal value As Boolean)
            If _dualScreenMode = value Then
                Return
            End If
            _dualScreenMode = value
            RaisePropertyChanged(NameOf(IsDualScreenMode))
            ApplyScreenMode(value)
        End Set
    End Property

    ''' <summary>
    ''' True spans the bounding box of all monitors; False confines the board to one monitor.
    ''' _isOnPrimaryScreen holds whether the reference window sits on the primary screen, and it
    ''' picks the overlay text and IDrawBoard.IsHomeScreen.
    ''' </summary>
    Friend Sub ApplyScreenMode(enableDualScreenMode As Boolean)
        If enableDualScreenMode Then
            ' In Floating mode the stroke window decides which screen counts; otherwise the main
            ' window does. IIf evaluates both branches, so both getters are called either way.
            _isOnPrimaryScreen = WpfScreen.GetScreenFrom(IIf(MainController2.GetInstance().GetMode() = DisplayMode.Floating, MainController2.GetInstance().GetStrokeWindow(), MainController2.GetInstance().GetMainWindow())).IsPrimary()
            ' The virtual screen spans every monitor. For example, two 1920x1080 monitors side by
            ' side give (0, 0, 3840, 1080).
            Dim bounds = New Rect(SystemParameters.VirtualScreenLeft, SystemParameters.VirtualScreenTop, SystemParameters.VirtualScreenWidth, SystemParameters.VirtualScreenHeight)
            MainController2.GetInstance().SetScreenBounds(bounds)
            ' The floating toolbar is hidden whenever the board spans all monitors.
            MainController2.GetInstance().HideFloatingToolbar()
            If _isOnPrimaryScreen Then
                MainController2.GetInstance().GetCanvasOverlay().UpdateText("CloseDualScreenMode")
            Else
                MainController2.GetInstance().GetCanvasOverlay().UpdateText("OpenDualScreenMode")
            End If
            If IDrawBoard IsNot Nothing Then
                IDrawBoard.ChangeScreenMode(True)
            End If
        Else
            ' Outside Floating mode, the screen is taken from the canvas overlay's top-left point
            ' rather than from a window.
            If MainController2.GetInstance().GetMode() = DisplayMode.Floating Then
                _isOnPrimaryScreen = WpfScreen.GetScreenFrom(MainController2.GetInstance().GetStrokeWindow()).IsPrimary()
            Else
                _isOnPrimaryScreen = WpfScreen.GetScreenFrom(New Point(MainController2.GetInstance().GetCanvasOverlay().Left, MainController2.GetInstance().GetCanvasOverlay().Top)).IsPrimary()
            End If
            If _isOnPrimaryScreen Then
                MainController2.GetInstance().SetScreenBounds(WpfScreen.Primary.VirtualDeviceBounds)
                MainController2.GetInstance().GetCanvasOverlay().UpdateText("CloseDualScreenMode")
            Else
                ' The board moves to the first non-primary screen in AllScreens order. If every
                ' screen is primary, Primary is used.
                Dim s = WpfScreen.Primary
                For Each ss In WpfScreen.AllScreens
                    If Not ss.IsPrimary Then
                        s = ss
                        Exit For
                    End If
                Next
                MainController2.GetInstance().SetScreenBounds(s.VirtualDeviceBounds())
                MainController2.GetInstance().GetCanvasOverlay().UpdateText("OpenDualScreenMode")
            End If
            If IDrawBoard IsNot Nothing Then
                IDrawBoard.ChangeScreenMode(False)
                IDrawBoard.IsHomeScreen = _isOnPrimaryScreen
            End If
            ' Only the single-screen branch shows the windows again in Default mode.
            MainController2.GetInstance().ShowOnScreens(DisplayMode.Default)
        End If
    End Sub


    ''' <summary>
    ''' There is no equality check, so every set raises PropertyChanged and writes
    ''' IDrawBoard.CanDualScreen. IDrawBoard must not be Nothing here, unlike in ApplyScreenMode.
    ''' </summary>
    Public Property CanDualScreenMode As Boolean
        Get
            Return _dualScreenAllowed
        End Get
        Set(value As Boolean)
            _dualScreenAllowed = value
            RaisePropertyChanged(NameOf(CanDualScreenMode))
            IDrawBoard.CanDualScreen = value
        End Set
    End Property

    Public ReadOnly Property ToggleDualScreenModeCommand As ICommand
        Get
            ' Created on first read and cached in _toggleDualScreenModeCommand.
            If _toggleDualScreenModeCommand Is Nothing Then
                _toggleDualScreenModeCommand = New DelegateCommand(Sub()
                                                                ' CanDualScreenMode is checked again at execution
                                                                ' time, and the actual toggle only happens after
                                                                ' RunWithDualScreenCheck lets the action run.
                                                                If CanDualScreenMode Then
                                                                    RunWithDualScreenCheck(Sub()
                                                                                               IsDualScreenMode = Not IsDualScreenMode
                                                                                           End Sub)
                                                                End If
                                                            End Sub, Function()
                                                                         ' Each CanExecute query also writes
                                                                         ' CanDualScreenMode from HasSameSizeScreen. That
                                                                         ' raises PropertyChanged and updates the board every
                                                                         ' time WPF asks.
                                                                         CanDualScreenMode = HasSameSizeScreen
                                                                         Return CanDualScreenMode
                                                                     End Function)
            End If
            Return _toggleDualScreenModeCommand
        End Get
    End Property


    ''' <summary>
    ''' Returns True only for exactly two monitors with equal VirtualDeviceBounds sizes. Two
    ''' 1920x1080 monitors give True, 1920x1080 with 2560x1440 gives False, and one or three
    ''' monitors always give False.
    ''' </summary>
    Public Shared ReadOnly Property HasSameSizeScreen As Boolean
        Get
            Dim allScreens = WpfScreen.AllScreens
            If allScreens.Count = 2 Then

                If allScreens(0).VirtualDeviceBounds.Size.Equals(allScreens(1).VirtualDeviceBounds.Size) Then
                    Return True
                Else
                    Return False
                End If
            End If

            Return False
        End Get
    End Property
#End Region
End Class
