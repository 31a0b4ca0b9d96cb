' Connects the main window's page, tool, zoom, background, texture and stamp controls to the
' shared drawing board held in _drawingBoard, which is also reached as IDrawBoard. Most members
' are ICommand properties that create their DelegateCommand on first read, keep it in a field and
' return that same instance afterwards. Several paths end in the same place: SetBackgroundCommand
' applies its result through SetCustomBackgroundCommand, and the texture and stamp commands switch
' tools through SetDrawingTool. The "more" commands let the user pick a file, add a radio button
' for it to the split button's popup list, and then run the matching set command. One wait dialog
' is created lazily and reused; ShowingDialogWhilePageChanging opens it and only
' CloseDialogAfterPageChanged closes it, so each show needs a matching close.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Evdenex.DrawingInterface
Imports Evdenex.Controls
Imports System.Windows.Input
Imports Evdenex.Ex.Commands
Imports System.Windows.Media.Effects
Imports Evdenex.UI.Buttons
Imports Microsoft.Win32
Imports System.Windows.Shapes
Imports WinForm = System.Windows.Forms
Imports Technewlogic.WpfDialogManagement
Imports Technewlogic.WpfDialogManagement.Contracts
Imports System.IO
Imports Evdenex.DrawingLib
Imports Evdenex.Ex
Imports System.Threading

Partial Friend NotInheritable Class MainViewModel
    Inherits ViewModelBase


#Region "字段"

#End Region

#Region "使用等待对话框"
    ''' <summary>
    ''' 翻页过程中可能会调用下拉到对话框,避免出BUG,显示一个等待对话框,页面改变后再关闭
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowingDialogWhilePageChanging()
        ' Does nothing while the main window is not visible, so no dialog is created or shown in
        ' that state.
        If MainController2.GetInstance().GetMainWindow().IsVisible = False Then Exit Sub
        ' The dialog is built once and kept in _waitDialog; later calls reuse the same instance
        ' with its caption and callbacks already set.
        If _waitDialog Is Nothing Then
            Dim _Dialog As IWaitDialog = MainController2.GetInstance().GetDialogManager().CreateWaitDialog(DialogMode.None)
            ' ExplicitClose together with CloseWhenWorkerFinished = False keeps the dialog open
            ' after its worker returns, so it stays up until CloseDialogAfterPageChanged closes
            ' it.
            _Dialog.CloseBehavior = DialogCloseBehavior.ExplicitClose
            _Dialog.CloseWhenWorkerFinished = False

            _Dialog.Caption = UiHelpers.GetResourceString(StringDecoder.GetString(-2143496443))

            ' When the worker is ready, command CanExecute states are re-evaluated so that bound
            ' buttons update their enabled state.
            _Dialog.WorkerReady = Sub()
                                      RaiseCommandsCanExecuteChanged()
                                  End Sub

            _waitDialog = _Dialog
        End If
        Try
            ' The worker only sleeps for two seconds; because of the close settings above, the
            ' dialog's lifetime depends on the explicit close and not on this worker.
            _waitDialog.Show(Sub()
                                 System.Threading.Thread.Sleep(2000)
                             End Sub)
        Catch ex As Exception
            ' Errors from showing the dialog are reported in a message box instead of being thrown
            ' to the caller.
            MessageBox.Show(ex.ToString)
        End Try

    End Sub


#End Region


#Region "关闭等待对话框"
    Public Sub CloseDialogAfterPageChanged()
        ' Does nothing if the wait dialog was never created, for example when the window was
        ' hidden during every earlier show call. The field is not cleared, so the next show reuses
        ' the same dialog.
        If Not _waitDialog Is Nothing Then
            Try
                _waitDialog.Close()
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            End Try
        End If
    End Sub

#End Region


#Region "删除所有空页"
    ''' <summary>
    ''' 删除所有的空页
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub RemoveEmptyPages()
        ' Without a drawing board nothing happens, and the RemoveEmptyPagesOnSave flag keeps its
        ' value.
        If Not _drawingBoard Is Nothing Then

            Dim _count = _drawingBoard.DrawingPapers.PaperCount
            ' The capacity is the page count because, at most, every page can be empty.
            Dim list As New List(Of Integer)(_count)

            ' Walking from the last page down yields indices in descending order. For example,
            ' with five pages where pages 1 and 3 are empty, the list becomes {3, 1}.
            For ii = _count - 1 To 0 Step -1
                Dim _Paper = _drawingBoard.DrawingPapers.GetPaper(ii)

                ' A page counts as empty only when it has neither drawn elements nor pinned tools.
                If _Paper.CountElements = 0 AndAlso _Paper.PinnedToolCount = 0 Then

                    list.Add(ii)
                End If
            Next
            ' RemovePapers is called even when the list is empty, and the RemoveEmptyPagesOnSave flag below is
            ' cleared in either case.
            RemovePapers(list.ToArray, False)
            '清除标识
            AppState.RemoveEmptyPagesOnSave = False
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Entering page-select mode remembers the selected page and clears the selection. Leaving it
    ''' restores a page only when none is selected, clamped to the last page that still exists.
    ''' </summary>
    Public Property InPageSelectMode() As Boolean
        Get
            Return _inPageSelectMode
        End Get
        Set(ByVal value As Boolean)
            If _inPageSelectMode <> value Then

                If value Then
                    _pageIndexBeforeSelect = IDrawBoard.DrawingPapers.SelectedIndex
                    IDrawBoard.DrawingPapers.SelectedIndex = -1

                Else
                    If IDrawBoard.DrawingPapers.SelectedIndex < 0 Then
                        ' Clamping covers pages removed while in select mode: a saved index of 4
                        ' with three pages left gives Math.Min(4, 2) = 2. With no pages left the
                        ' result is -1, so nothing is selected.
                        IDrawBoard.DrawingPapers.SelectedIndex = Math.Min(_pageIndexBeforeSelect, IDrawBoard.DrawingPapers.PaperCount - 1)
                    End If
                End If

                ' The field is set only after SelectedIndex has changed, so anything reacting to
                ' that change still reads the old mode.
                _inPageSelectMode = value

                ' Change notification is raised only when the value actually changed, because of
                ' the inequality check above.
                RaisePropertyChanged(StringDecoder.GetString(-2143496409))

            End If
        End Set
    End Property

#Region "删除选中的页等操作"
    ''' <summary>
    ''' The command parameter must be an IList whose items are all IDrawingPaper; any other item
    ''' type fails the cast in the For Each. Indices are gathered, sorted and reversed into
    ''' descending order, so pages {0, 4, 2} become {4, 2, 0}, the same high-to-low order that
    ''' RemoveEmptyPages builds.
    ''' </summary>
    Public ReadOnly Property RemoveSelectedItemsCommand As ICommand
        Get
            If _removeItemsCmd Is Nothing Then
                _removeItemsCmd = New DelegateCommand(Of Object)(Sub(items)
                                                                     Dim _list As IList = CType(items, IList)
                                                                     Dim indexList = New List(Of Int32)

                                                                     For Each item As IDrawingPaper In _list
                                                                         indexList.Add(item.Index)
                                                                     Next

                                                                     indexList.Sort()
                                                                     indexList.Reverse()

                                                                     ' An empty selection shows no confirmation and
                                                                     ' changes nothing.
                                                                     If indexList.Count > 0 Then
                                                                         Dim _MessageDialog As IMessageDialog = MainController2.GetInstance().GetDialogManager().CreateMessageDialog(UiHelpers.GetResourceString(StringDecoder.GetString(-2143494421)), DialogMode.YesNo)
                                                                         _MessageDialog.YesText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143490268))
                                                                         _MessageDialog.NoText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143490241))

                                                                         ' Yes hands the descending index list to
                                                                         ' SetSelectedPages.
                                                                         _MessageDialog.Yes = Sub()
                                                                                                  SetSelectedPages(indexList)
                                                                                              End Sub

                                                                         ' No leaves the pages as they are and refreshes
                                                                         ' command states on a background task.
                                                                         _MessageDialog.No = Sub()
                                                                                                 System.Threading.Tasks.Task.Factory.StartNew(Sub()
                                                                                                                                                  RaiseCommandsCanExecuteChanged()
                                                                                                                                              End Sub)

                                                                                             End Sub
                                                                         _MessageDialog.Show()

                                                                     End If

                                                                 End Sub)
            End If
            Return _removeItemsCmd
        End Get
    End Property


    ''' <summary>
    ''' The parameter rules are the same as for RemoveSelectedItemsCommand, but the indices stay
    ''' ascending, so {0, 4, 2} becomes {0, 2, 4}. Export runs without a confirmation dialog, and an
    ''' empty selection exports nothing.
    ''' </summary>
    Public ReadOnly Property ExportSelectedItemsCommand As ICommand
        Get
            If _exportItemsCmd Is Nothing Then
                _exportItemsCmd = New DelegateCommand(Of Object)(Sub(items)
                                                                     Dim _list As IList = CType(items, IList)
                                                                     Dim indexList = New List(Of Int32)

                                                                     For Each item As IDrawingPaper In _list
                                                                         indexList.Add(item.Index)
                                                                     Next

                                                                     indexList.Sort()

                                                                     If indexList.Count > 0 Then

                                                                         ExportItems(indexList.ToArray())

                                                                     End If

                                                                 End Sub)
            End If
            Return _exportItemsCmd
        End Get
    End Property

#End Region


#Region "切换当前画笔类型"
    ''' <summary>
    ''' The parameter is a ToolType member name parsed with Enum.Parse, which is case-sensitive and
    ''' also accepts a numeric string. A name that does not parse, or any exception from
    ''' SetDrawingTool, is swallowed by the empty Catch and leaves the current tool unchanged.
    ''' </summary>
    Public ReadOnly Property SetCurrentToolCommand As ICommand
        Get
            If _setCurrentToolCommand Is Nothing Then
                _setCurrentToolCommand = New DelegateCommand(Of String)(Sub(value As String)
                                                                        Try
                                                                            Dim tool = CType([Enum].Parse(GetType(ToolType), value), ToolType)
                                                                            SetDrawingTool(tool)

                                                                        Catch ex As Exception

                                                                        End Try

                                                                    End Sub)

            End If
            Return _setCurrentToolCommand
        End Get
    End Property

    ''' <summary>
    ''' 设置上一个工具
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetPrevTool()
        ' Switches back to the board's PrevTool and passes True for NotSavePreTool.
        SetDrawingTool(_drawingBoard.PrevTool, True)
    End Sub

#End Region





#Region "切换画笔"

    ''' <summary>
    ''' Maps the requested tool onto drawing board settings. Most cases simply assign the same
    ''' ToolType to CurrentTool; the exceptions are the highlighter, eraser, clipboard paste, ink
    ''' analysis and Shuttle cases noted below. Shuttle, and any ToolType without a case, leaves the
    ''' board unchanged apart from the multi-touch reset.
    ''' </summary>
    Public Sub SetDrawingTool(ByVal CurrentTool As ToolType, Optional ByVal NotSavePreTool As Boolean = False)
        ' Multi-touch is switched off when any tool other than the eraser is chosen; choosing the
        ' eraser keeps whatever multi-touch state the board had.
        If CurrentTool <> ToolType.Eraser AndAlso Current.IDrawBoard.IsMultiTouching Then
            Current.IDrawBoard.IsMultiTouching = False
        End If

        Select Case CurrentTool
            Case ToolType.HighLighter
                '关联Office软件
                If AppState.IsEnabled = True Then
                    ' The Office annotation command runs only when AppState.IsEnabled is set and
                    ' the current paper has no background. The highlighter is selected afterwards
                    ' either way.
                    If IDrawBoard.DrawingPapers.CurrentPaper IsNot Nothing AndAlso IDrawBoard.DrawingPapers.CurrentPaper.BG.Type = BgType.NoBg Then

                        AnnotationToOfficeAppCommand.Execute(Nothing)

                    End If
                End If

                _drawingBoard.CurrentTool = ToolType.HighLighter

            Case ToolType.Pen
                _drawingBoard.CurrentTool = ToolType.Pen


            Case ToolType.Eraser

                ' The eraser case sets an elliptical erase shape and resets CurrentEraserMode to
                ' None; it does not assign CurrentTool.
                _drawingBoard.EraseShape = EnumEraseShape.Elipse
                _drawingBoard.CurrentEraserMode = EraserMode.None

            Case ToolType.Rectangle
                _drawingBoard.CurrentTool = ToolType.Rectangle
            Case ToolType.Ellipse
                _drawingBoard.CurrentTool = ToolType.Ellipse

            Case ToolType.Line
                _drawingBoard.CurrentTool = ToolType.Line

            Case ToolType.Text
                _drawingBoard.CurrentTool = ToolType.Text
            Case ToolType.Ruler
                _drawingBoard.CurrentTool = ToolType.Ruler
            Case ToolType.Wand
                _drawingBoard.CurrentTool = ToolType.Wand
            Case ToolType.Bezier
                _drawingBoard.CurrentTool = ToolType.Bezier
            Case ToolType.TextureBrush
                _drawingBoard.CurrentTool = ToolType.TextureBrush
            Case ToolType.Triangle
                _drawingBoard.CurrentTool = ToolType.Triangle
            Case ToolType.RegularPolygon
                _drawingBoard.CurrentTool = ToolType.RegularPolygon
            Case ToolType.ShapeBrush
                _drawingBoard.CurrentTool = ToolType.ShapeBrush
            Case ToolType.Measurer
                _drawingBoard.CurrentTool = ToolType.Measurer
            Case ToolType.Compass
                _drawingBoard.CurrentTool = ToolType.Compass
            Case ToolType.Protractor
                _drawingBoard.CurrentTool = ToolType.Protractor
            Case ToolType.ImageSnipper
                _drawingBoard.CurrentTool = ToolType.ImageSnipper
            Case ToolType.ColorSuck
                _drawingBoard.CurrentTool = ToolType.ColorSuck
            Case ToolType.ColorPot
                _drawingBoard.CurrentTool = ToolType.ColorPot
            Case ToolType.Circle
                _drawingBoard.CurrentTool = ToolType.Circle
            Case ToolType.CircleQuarant
                _drawingBoard.CurrentTool = ToolType.CircleQuarant
            Case ToolType.Selector
                _drawingBoard.CurrentTool = ToolType.Selector

            Case ToolType.Screenshot
                _drawingBoard.CurrentTool = ToolType.Screenshot

            Case ToolType.RectangleOpacity
                _drawingBoard.CurrentTool = ToolType.RectangleOpacity
            Case ToolType.PaintBrush
                _drawingBoard.CurrentTool = ToolType.PaintBrush
            Case ToolType.LaserPen
                _drawingBoard.CurrentTool = ToolType.LaserPen
            Case ToolType.WhiteBoardBrush
                _drawingBoard.CurrentTool = ToolType.WhiteBoardBrush
            Case ToolType.ChalkBrush
                _drawingBoard.CurrentTool = ToolType.ChalkBrush
            Case ToolType.BallopoinPen
                _drawingBoard.CurrentTool = ToolType.BallopoinPen
            Case ToolType.ColorFilterShot
                _drawingBoard.CurrentTool = ToolType.ColorFilterShot
            Case ToolType.Stamp
                _drawingBoard.CurrentTool = ToolType.Stamp
            Case ToolType.PasteFromClipboard
                ' Pasting makes the highlighter the current tool and then pastes the clipboard
                ' content, passing an empty string to PasteFromClipboard.
                _drawingBoard.CurrentTool = ToolType.HighLighter
                _drawingBoard.PasteFromClipboard(String.Empty)

            Case ToolType.InkAnalysis
                ' Ink analysis support is checked only once, and the result is kept in
                ' AppState.IsInkAnalysisSupported, where Nothing means not yet checked. The "not supported"
                ' notice therefore appears only on the first attempt. Later selections do nothing
                ' without any message.
                If AppState.IsInkAnalysisSupported.HasValue = False Then
                    AppState.IsInkAnalysisSupported = Evdenex.DrawingLib.Controls.InkAnalysisInkCanvas.IsSupportInkAnalysis()
                    If AppState.IsInkAnalysisSupported.Value = False Then
                        MainController2.GetInstance().NotifyWithKind(UiHelpers.GetResourceString(StringDecoder.GetString(-2143496386)), String.Empty, WPFGrowlNotification.NotificationKind.Error)
                    End If
                End If

                ' Once support has been confirmed, each selection sets the ink analysis tool and
                ' shows a notification with a resource text.
                If AppState.IsInkAnalysisSupported.Value = True Then
                    _drawingBoard.CurrentTool = ToolType.InkAnalysis
                    MainController2.GetInstance().NotifyWithKind(UiHelpers.GetResourceString(StringDecoder.GetString(-2143498020)), String.Empty, WPFGrowlNotification.NotificationKind.Error)
                End If

            Case ToolType.AirPen
                _drawingBoard.CurrentTool = ToolType.AirPen

            Case ToolType.RoundEraser
                _drawingBoard.CurrentTool = ToolType.RoundEraser

            Case ToolType.TemporaryBoard
                _drawingBoard.CurrentTool = ToolType.TemporaryBoard

            Case ToolType.DetailEraser
                _drawingBoard.CurrentTool = ToolType.DetailEraser
            Case ToolType.Shuttle

        End Select
    End Sub
#End Region

#Region "视图缩放"

    ''' <summary>
    ''' Each zoom command is created once but reads CurrentPaper when it runs, so it acts on the
    ''' page that is current at that moment.
    ''' </summary>
    Public ReadOnly Property ZoomInCommand As ICommand
        Get
            If _zoomInCommand Is Nothing Then
                _zoomInCommand = New DelegateCommand(Sub()
                                                              _drawingBoard.DrawingPapers.CurrentPaper.ZoomIn()
                                                          End Sub)
            End If
            Return _zoomInCommand
        End Get
    End Property

    Public ReadOnly Property ZoomOutCommand As ICommand
        Get
            If _zoomOutCommand Is Nothing Then
                _zoomOutCommand = New DelegateCommand(Sub()
                                                        _drawingBoard.DrawingPapers.CurrentPaper.ZoomOut()
                                                    End Sub)
            End If
            Return _zoomOutCommand
        End Get
    End Property

    Public ReadOnly Property Zoom100Command As ICommand
        Get
            If _zoom100Command Is Nothing Then
                _zoom100Command = New DelegateCommand(Sub()
                                                        _drawingBoard.DrawingPapers.CurrentPaper.Zoom100()
                                                    End Sub)
            End If
            Return _zoom100Command
        End Get
    End Property


    Public ReadOnly Property ZoomToFillCommand As ICommand
        Get
            If _zoomToFillCommand Is Nothing Then
                _zoomToFillCommand = New DelegateCommand(Sub()
                                                          _drawingBoard.DrawingPapers.CurrentPaper.ZoomToFill()
                                                      End Sub)
            End If
            Return _zoomToFillCommand
        End Get
    End Property

    Public ReadOnly Property ZoomToFitCommand As ICommand
        Get
            If _zoomToFitCommand Is Nothing Then
                _zoomToFitCommand = New DelegateCommand(Sub()
                                                        _drawingBoard.DrawingPapers.CurrentPaper.ZoomToFit()
                                                    End Sub)
            End If
            Return _zoomToFitCommand
        End Get
    End Property

#End Region

#Region "背景模板设置"
    ''' <summary>
    ''' The parameter is a background name. After conversion, the result goes through
    ''' SetCustomBackgroundCommand, so named and custom backgrounds are applied the same way.
    ''' </summary>
    Public ReadOnly Property SetBackgroundCommand As ICommand
        Get
            If _setBackgroundCommand Is Nothing Then
                _setBackgroundCommand = New DelegateCommand(Of String)(Sub(value)
                                                                      Dim bg = CreateBackgroundFromName(value)
                                                                      SetCustomBackgroundCommand.Execute(bg)
                                                                  End Sub)
            End If
            Return _setBackgroundCommand
        End Get
    End Property
    ''' <summary>
    ''' 对字符串进行转换,如果获得背景。
    ''' </summary>
    Friend Shared Function CreateBackgroundFromName(ByVal value As String) As PaperBackground
        ' Five fixed names produce a transparent no-background (white with alpha 0), the stretched
        ' screen capture image, white, black, or a solid colour whose string comes from
        ' StringDecoder. Any other name is formatted into a resource URI; the resource stream is
        ' copied into the cache folder under a hash-based file name that keeps the resource's
        ' extension, and that cached path becomes a stretched image background. The function is
        ' Shared and reads only AppState besides its argument.
        Dim Bg As PaperBackground = Nothing

        Select Case value
            Case StringDecoder.GetString(-2143498110)
                Bg = New PaperBackground() With {.Type = BgType.NoBg, .ColorString = System.Windows.Media.Color.FromArgb(0, 255, 255, 255).ToString}

            Case StringDecoder.GetString(-2143498089)
                Bg = New PaperBackground() With {.Type = BgType.UserDefinedImage, .PicturePosition = PicturePositionEnum.Stretch, .ImageURIString = AppState.ScreenCaptureFile}

            Case StringDecoder.GetString(-2143498072)
                Bg = New PaperBackground() With {.Type = BgType.SolidColor, .ColorString = System.Windows.Media.Colors.White.ToString}

            Case StringDecoder.GetString(-2143498053)
                Bg = New PaperBackground() With {.Type = BgType.SolidColor, .ColorString = System.Windows.Media.Colors.Black.ToString}

            Case StringDecoder.GetString(-2143498166)
                Bg = New PaperBackground() With {.Type = BgType.SolidColor, .ColorString = StringDecoder.GetString(-2143498155)}

            Case Else
                Dim sItem As String = String.Format(StringDecoder.GetString(-2143498137), value)
                ' New Uri needs the formatted string to be an absolute URI, and nothing here
                ' catches exceptions, so an unknown name or a missing resource fails in the
                ' caller.
                Using stream = Application.GetResourceStream(New Uri(sItem)).Stream
                    Bg = New PaperBackground() With {.PicturePosition = PicturePositionEnum.Stretch, .Type = BgType.Image, .ImageURIString = CacheFilesManager.SaveFileWithHashName(stream, AppState.CacheFiles.CacheFolder, IO.Path.GetExtension(sItem))}
                End Using

        End Select

        Return Bg
    End Function



#End Region

#Region "自定义背景模板"
    Public ReadOnly Property SetCustomBackgroundCommand As ICommand
        Get
            If _applyBackgroundCommand Is Nothing Then
                ' Applies a PaperBackground to the current paper, then refreshes the colour set
                ' and the background mode. Any exception, including one from a Nothing argument,
                ' is shown to the user as a message instead of being thrown.
                _applyBackgroundCommand = New DelegateCommand(Of PaperBackground)(Sub(bg As PaperBackground)

                                                                                      Try
                                                                                          ' A user-defined image background is always
                                                                                          ' re-pointed to the current ScreenCaptureFile, whatever
                                                                                          ' string it arrived with.
                                                                                          If bg.Type = BgType.UserDefinedImage Then
                                                                                              bg.ImageURIString = AppState.ScreenCaptureFile
                                                                                          End If

                                                                                          ' The two refresh calls run only if this assignment
                                                                                          ' succeeds, because an exception jumps straight to
                                                                                          ' the Catch.
                                                                                          _drawingBoard.DrawingPapers.CurrentPaper.BG = bg

                                                                                          RefreshColorSet()
                                                                                          MainController2.GetInstance().ApplyBackgroundMode()

                                                                                      Catch ex As Exception

                                                                                          MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
                                                                                      End Try

                                                                                  End Sub)
            End If
            Return _applyBackgroundCommand
        End Get
    End Property

    Public ReadOnly Property MoreBackgroundCommand As ICommand
        Get
            If _moreBackgroundCmd Is Nothing Then
                ' The command parameter is a UI element inside the split button. Its SplitButton
                ' ancestor is found first so that the chosen background can be added to that
                ' button's popup list. The picker opens in the material library folder with the
                ' current page's background preselected.
                _moreBackgroundCmd = New DelegateCommand(Of Object)(Sub(value)
                                                                        Dim tbtn = SplitButtonExtension.FindAncestor(CType(value, DependencyObject))
                                                                        Dim picker As New PaperBackgroundPicker()
                                                                        picker.InitialDirectory(AppState.MaterialLibraryFolderPath)
                                                                        picker.ApplyBackground(_drawingBoard.DrawingPapers.CurrentPaper.BG)

                                                                        ' The dialog offers OK and Cancel. Only OK has a
                                                                        ' handler, so Cancel leaves the page background
                                                                        ' unchanged.
                                                                        Dim _mdialog = MainController2.GetInstance().GetDialogManager().CreateCustomContentDialog(picker, UiHelpers.GetResourceString(StringDecoder.GetString(-2143494516)), DialogMode.OkCancel)
                                                                        _mdialog.OkText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143489523))
                                                                        _mdialog.CancelText = UiHelpers.GetResourceString(StringDecoder.GetString(-2143493260))
                                                                        _mdialog.Ok = Sub()
                                                                                          ' When the bsp box has no text, its input is first
                                                                                          ' pushed to the binding source. If it then has text,
                                                                                          ' the PaperBackgroundLink in its Tag supplies the
                                                                                          ' background to apply and to list.
                                                                                          If picker.bsp.HasText = False Then
                                                                                              '需要尝试将文本更新到数据源
                                                                                              picker.bsp.UpdateBindingSource()

                                                                                              If picker.bsp.HasText = True Then
                                                                                                  Dim link As PaperBackgroundLink = CType(picker.bsp.Tag, PaperBackgroundLink)
                                                                                                  Dim _Bg = link.PaperBackground
                                                                                                  SetCustomBackgroundCommand.Execute(_Bg)
                                                                                                  ' The button's PopupContent is read here without a
                                                                                                  ' Nothing check, so this step needs the split button
                                                                                                  ' ancestor found above.
                                                                                                  AddBackgroundItem(CType(tbtn.PopupContent, IList), _Bg)
                                                                                              End If

                                                                                          End If

                                                                                      End Sub

                                                                        _mdialog.Show()
                                                                    End Sub)

            End If
            Return _moreBackgroundCmd
        End Get
    End Property

    ''' <summary>
    ''' Moves a background entry to the top of a popup list, or adds it there. An existing entry
    ''' whose Tag matches is removed first, compared by ColorString for solid colours and by
    ''' ImageURIString for image types, so adding the same background again moves it to index 0
    ''' instead of duplicating it. Returns Nothing when the list is Nothing; otherwise returns the
    ''' new radio button.
    ''' </summary>
    Friend Function AddBackgroundItem(ByVal bph As IList, ByVal AItem As PaperBackground) As CustomRadioButton
        Dim i As Integer
        Dim exist As Boolean = False
        Dim One As PaperBackground
        If bph Is Nothing Then
            Return Nothing
        End If
        ' Only the first match is removed, because the loop exits right after RemoveAt. Entries
        ' that are not FrameworkElements, or whose Tag is not a PaperBackground, fall into the
        ' empty Catch and are skipped; entries with a Nothing Tag are skipped explicitly.
        For i = 0 To bph.Count - 1
            Try
                One = CType(CType(bph(i), FrameworkElement).Tag, PaperBackground)

                If IsNothing(One) Then
                    Continue For
                End If


                ' A NoBg background matches no case, so no existing entry is removed for it.
                Select Case AItem.Type
                    Case BgType.SolidColor
                        If AItem.ColorString = One.ColorString Then
                            exist = True
                        End If
                    Case BgType.UserDefinedImage, BgType.Image
                        If AItem.ImageURIString = One.ImageURIString Then
                            exist = True
                        End If

                End Select
                If exist Then
                    bph.RemoveAt(i)
                    Exit For
                End If

            Catch

            End Try

        Next

        ' The button carries the background as both CommandParameter and Tag; the Tag is what the
        ' matching loop compares on later calls.
        Dim iBtn = CType(CreateButtonControl(New ButtonInfo() With {.TypeName = StringDecoder.GetString(-2143498180), .Command = StringDecoder.GetString(-2143496885), .CommandParameter = AItem, .Tag = AItem, .GroupName = StringDecoder.GetString(-2143497772), .Visibility = True}), CustomRadioButton)
        Select Case AItem.Type
            Case BgType.SolidColor
                ' Solid colours are shown as a 48 by 36 rectangle filled with the parsed colour; a
                ' ColorString that cannot be parsed makes ColorConverter throw.
                Dim fillColor As System.Windows.Media.Color = CType(ColorConverter.ConvertFromString(AItem.ColorString), System.Windows.Media.Color)
                Dim rect = New Rectangle()
                rect.Fill = New SolidColorBrush(fillColor)
                rect.Width = 48
                rect.Height = 36
                iBtn.Content = rect

            Case BgType.UserDefinedImage, BgType.Image

                Dim _Image As New Image
                Dim ImageSource As String = AItem.ImageURIString
                ' A path that starts with the StringDecoder prefix loses its first character and
                ' has the cache folder path put in front of it.
                If ImageSource.StartsWith(StringDecoder.GetString(-2143492725)) Then
                    ImageSource = AppState.CacheFiles.CacheFolder + ImageSource.Substring(1)
                End If

                ' The bitmap is loaded resized to width 48 and shown in a 48 by 36 image.
                _Image.Source = UiHelpers.LoadBitmapResized(ImageSource, 48, -1)
                _Image.Width = 48
                _Image.Height = 36
                iBtn.Content = _Image

        End Select


        ' Inserting at index 0 puts the newest background first; a NoBg background reaches this
        ' point with no content set.
        bph.Insert(0, iBtn)
        Return iBtn
    End Function

#End Region

#Region "画刷设置"

    Public ReadOnly Property SetTextureBrushCommand As ICommand
        Get
            If _setTextureBrushCommand Is Nothing Then
                ' A missing file shows a message and leaves both the tool and the texture
                ' unchanged. Otherwise the URI is stored first and then the texture brush tool is
                ' selected.
                _setTextureBrushCommand = New DelegateCommand(Of String)(Sub(textureUri As String)
                                                                    '设置默认的画刷纹理
                                                                    If Not File.Exists(textureUri) Then
                                                                        MainController2.GetInstance().ShowMessage(UiHelpers.GetResourceString(StringDecoder.GetString(-2143494476)), String.Empty)
                                                                    Else
                                                                        _drawingBoard.TextureBrushURI = textureUri
                                                                        SetDrawingTool(ToolType.TextureBrush)
                                                                    End If
                                                                End Sub)
            End If
            Return _setTextureBrushCommand
        End Get
    End Property


    Public ReadOnly Property MoreTextureCommand As ICommand
        Get
            If _moreTextureCmd Is Nothing Then
                ' Lets the user pick a texture image, shrinks it if needed, caches it, adds a
                ' checked entry to the split button's popup and applies it through
                ' SetTextureBrushCommand. Any error after a file is chosen is shown as a message,
                ' and cancelling the dialog does nothing.
                _moreTextureCmd = New DelegateCommand(Of Object)(Sub(value)
                                                                     Dim tbtn As SplitButton = SplitButtonExtension.FindAncestor(CType(value, DependencyObject))
                                                                     Dim openfile As New OpenFileDialog()
                                                                     openfile.Title = UiHelpers.GetResourceString(StringDecoder.GetString(-2143494569))

                                                                     openfile.Filter = StringDecoder.GetString(-2143492786)
                                                                     openfile.InitialDirectory = AppState.MaterialLibraryFolderPath + StringDecoder.GetString(-2143494542)

                                                                     If openfile.ShowDialog() = True Then
                                                                         Try

                                                                             Dim fName As String = openfile.FileName

                                                                             ' If the file cannot be read as an image, the empty
                                                                             ' Catch keeps the original path and processing
                                                                             ' continues.
                                                                             Try
                                                                                 Using _Image As System.Drawing.Image = System.Drawing.Image.FromFile(fName)
                                                                                     ' Images over 80 pixels in either dimension are
                                                                                     ' replaced by an 80 by 80 PNG thumbnail without
                                                                                     ' keeping the aspect ratio. A 200 by 50 image
                                                                                     ' becomes 80 by 80, while a 60 by 80 image is used
                                                                                     ' as it is.
                                                                                     If _Image.Width > 80 OrElse _Image.Height > 80 Then
                                                                                         ' GetTempFileName creates an empty file; appending
                                                                                         ' the extension gives a separate file name for the
                                                                                         ' thumbnail.
                                                                                         Dim _filename = IO.Path.GetTempFileName() & StringDecoder.GetString(-2143486643)
                                                                                         Using _Temp = _Image.GetThumbnailImage(80, 80, Function() True, IntPtr.Zero)
                                                                                             _Temp.Save(_filename, System.Drawing.Imaging.ImageFormat.Png)
                                                                                         End Using

                                                                                         fName = _filename
                                                                                     End If
                                                                                 End Using
                                                                             Catch

                                                                             End Try

                                                                             ' The path goes through GetCacheFile before the
                                                                             ' popup entry is added and the brush applied;
                                                                             ' AddImageItem then applies GetCacheFile to it once
                                                                             ' more.
                                                                             fName = AppState.CacheFiles.GetCacheFile(fName)
                                                                             ' Without a split button ancestor, no popup entry is
                                                                             ' added, but the texture is still applied.
                                                                             If tbtn IsNot Nothing Then
                                                                                 Dim iRadioButton = AddImageItem(CType(tbtn.PopupContent, IList), fName)

                                                                                 If iRadioButton IsNot Nothing Then
                                                                                     ' The new entry is checked so the popup shows the
                                                                                     ' chosen texture as selected.
                                                                                     iRadioButton.IsChecked = True

                                                                                 End If
                                                                             End If

                                                                             ' Running the command means its file-exists check
                                                                             ' and tool switch apply to the cached path.
                                                                             SetTextureBrushCommand.Execute(fName)

                                                                         Catch ex As Exception

                                                                             MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
                                                                         End Try

                                                                     End If

                                                                 End Sub)
            End If
            Return _moreTextureCmd
        End Get
    End Property

    ''' <summary>
    ''' Texture and stamp entries are both created by InsertRadioButton and differ only in its third
    ''' argument.
    ''' </summary>
    Friend Function AddImageItem(ByVal bph As IList, ByVal fName As String) As CustomRadioButton
        Return InsertRadioButton(bph, AppState.CacheFiles.GetCacheFile(fName), StringDecoder.GetString(-2143496945))

    End Function


#End Region

#Region "图章"

    Public ReadOnly Property SetStampCommand As ICommand
        Get
            If _setStampCommand Is Nothing Then
                ' Same pattern as SetTextureBrushCommand: a missing file shows a message and
                ' changes nothing; otherwise StampURI is set and the stamp tool is selected.
                _setStampCommand = New DelegateCommand(Of String)(Sub(StampUri As String)
                                                                    If Not File.Exists(StampUri) Then
                                                                        MainController2.GetInstance().ShowMessage(UiHelpers.GetResourceString(StringDecoder.GetString(-2143494476)), String.Empty)
                                                                    Else
                                                                        _drawingBoard.StampURI = StampUri

                                                                        SetDrawingTool(ToolType.Stamp)
                                                                    End If
                                                                End Sub)
            End If
            Return _setStampCommand
        End Get
    End Property


    Public ReadOnly Property MoreStampCommand As ICommand
        Get
            If _moreStampCmd Is Nothing Then
                ' Same flow as MoreTextureCommand, except that UiHelpers.CacheScaledImage does the
                ' scaling and caching instead of the inline thumbnail code, and the result goes
                ' through GetCacheFile again when it is applied.
                _moreStampCmd = New DelegateCommand(Of Object)(Sub(value)
                                                                   Dim tbtn As SplitButton = SplitButtonExtension.FindAncestor(CType(value, DependencyObject))
                                                                   Dim openfile As New OpenFileDialog()
                                                                   openfile.Title = UiHelpers.GetResourceString(StringDecoder.GetString(-2143494531))

                                                                   openfile.Filter = StringDecoder.GetString(-2143492786)
                                                                   openfile.InitialDirectory = AppState.MaterialLibraryFolderPath + StringDecoder.GetString(-2143494630)

                                                                   If openfile.ShowDialog() = True Then
                                                                       Try

                                                                           Dim fName As String = UiHelpers.CacheScaledImage(openfile.FileName)

                                                                           If Not tbtn Is Nothing Then
                                                                               Dim iRadioButton = AddStampItem(CType(tbtn.PopupContent, IList), fName)
                                                                               If iRadioButton IsNot Nothing Then
                                                                                   iRadioButton.IsChecked = True
                                                                               End If
                                                                           End If
                                                                           SetStampCommand.Execute(AppState.CacheFiles.GetCacheFile(fName))

                                                                       Catch ex As Exception

                                                                           MainController2.GetInstance().ShowMessage(ex.Message, String.Empty)
                                                                       End Try

                                                                   End If

                                                               End Sub)
            End If
            Return _moreStampCmd
        End Get
    End Property

    ''' <summary>
    ''' Adds the stamp entry through InsertRadioButton after passing the file name through
    ''' GetCacheFile, in the same way as AddImageItem.
    ''' </summary>
    Friend Function AddStampItem(ByVal bph As IList, ByVal fName As String) As CustomRadioButton
        Return InsertRadioButton(bph, AppState.CacheFiles.GetCacheFile(fName), StringDecoder.GetString(-2143496905))
    End Function

#End Region

End Class
