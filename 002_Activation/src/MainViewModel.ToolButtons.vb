' Builds toolbar buttons, runs utility tools by name and manages the screen recorder for the main
' view model. InsertRadioButton and CreateButtonControl create controls through ButtonManager and
' bind each one to an entry of the Commands dictionary by its command name. OpenUtilitiesCommand
' passes its string parameter to ExecuteToolCommand, which resets the drawing tool and then picks
' a handler by tool name. Most handlers forward to IDrawBoard.OpenUtilities or ShowToolWindow. The
' recorder path shares the _isRecorderActive flag: ShowScreenRecorder opens or reuses the tagged
' window, and a Started state swaps that window for a control panel in the popup panel. A Stopped
' state from the panel clears the flag and reopens the window so it lists the videos.
Imports System.IO
Imports System.Windows
Imports System.Windows.Automation
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Evdenex.Controls
Imports Evdenex.Cloud.Storage
Imports Evdenex.DrawingInterface
Imports Evdenex.Ex.Commands
Imports Evdenex.Ex.Extensions
Imports Evdenex.UI.Buttons
Imports Evdenex.Utilities.ScreenRecord.Core

Partial Friend NotInheritable Class MainViewModel
    Inherits ViewModelBase

#Region "操作语句块"

    ''' <summary>创建一组的单选按钮，如画笔类工具，页面类工具</summary>
    Private Function InsertRadioButton(toolbarItems As IList, currentTag As String, command As String) As Evdenex.Controls.CustomRadioButton
        ' Removes the first item whose Tag equals currentTag and then puts a new button at index
        ' 0, so repeated calls with the same tag leave that tool's button first in the list. A
        ' Nothing list returns Nothing without building anything.
        Dim i As Integer
        If toolbarItems Is Nothing Then Return Nothing
        ' The loop bound is Count itself. The empty Catch absorbs the out-of-range read at that
        ' last index and any item that is not a FrameworkElement, so the search just moves on.
        For i = 0 To toolbarItems.Count
            Try
                If CType(toolbarItems(i), FrameworkElement).Tag = currentTag Then
                    ' Exit For right after RemoveAt stops the loop before the shifted indexes are
                    ' read, so only the first match is removed.
                    toolbarItems.RemoveAt(i)
                    Exit For
                End If
            Catch
            End Try
        Next
        ' currentTag serves as the image resource key, the command parameter and the control's
        ' Tag, so the command receives the same tag it was built from.
        Dim img = New System.Windows.Controls.Image() With {
            .Source = UiHelpers.LoadBitmapResized(currentTag, 36, -1),
            .Width = 36,
            .Height = 36
        }
        ' Every button built here shares the GroupName "GroupEnum".
        Dim newCur As Evdenex.Controls.CustomRadioButton = CreateButtonControl(New ButtonInfo With {
                       .TypeName = "Evdenex.Controls.CustomRadioButton",
                       .Command = command,
                       .CommandParameter = currentTag,
                       .Tag = currentTag,
                       .GroupName = "GroupEnum",
                       .Content = img,
                       .Visibility = True
                    })
        toolbarItems.Insert(0, newCur)
        Return newCur
    End Function
    ''' <summary>
    ''' ButtonManager builds the control from the ButtonInfo, and its command is bound by name. Only
    ''' a control whose exact type is SplitButton gets its popup items bound. Each item takes the
    ''' command of the child ButtonInfo at the same index, which relies on PopupContent keeping the
    ''' order of Children.
    ''' </summary>
    Friend Function CreateButtonControl(button As ButtonInfo) As Control
        Dim btn = ButtonManager.CreateButton(button)
        ApplyCommand(btn, button.Command)
        If btn.GetType Is GetType(Evdenex.Controls.SplitButton) Then
            Dim sp = CType(btn, Evdenex.Controls.SplitButton)
            If button.Children IsNot Nothing Then
                For i As Integer = 0 To button.Children.Count - 1
                    ApplyCommand(sp.PopupContent(i), button.Children(i).Command)
                Next
            End If
        End If
        Return btn
    End Function


    ''' <summary>
    ''' An empty name, or a name that is not in Commands, leaves the control's Command as it is.
    ''' When a name is found, a control that is not a ButtonBase makes the cast throw.
    ''' </summary>
    Private Sub ApplyCommand(btn As Control, cmd As String)
        If String.IsNullOrEmpty(cmd) = False AndAlso Commands.ContainsKey(cmd) Then
            CType(btn, ButtonBase).Command = Commands(cmd)
        End If
    End Sub
    ''' <summary>
    ''' 打开放映实用工具集合
    ''' </summary>
    Public ReadOnly Property OpenUtilitiesCommand As ICommand
        Get
            ' The DelegateCommand is created on the first get and reused afterwards. It dispatches
            ' through Current rather than this instance, and it swallows any exception the tool
            ' throws so the failure does not reach the caller.
            If _openUtilitiesCommand Is Nothing Then _openUtilitiesCommand = New DelegateCommand(Of String)(Sub(command)
                                                                                                  Try
                                                                                                      Current.ExecuteToolCommand(command, Rect.Empty)
                                                                                                  Catch ex As Exception

                                                                                                  End Try
                                                                                              End Sub)
            Return _openUtilitiesCommand
        End Get
    End Property

    ''' <summary>
    ''' 打开放映互动工具内部调用
    ''' </summary>
    Friend Sub ExecuteToolCommand(toolName As String, param As Rect)
        ' Every tool first switches the board to ToolType_Normal. Names without a Case of their
        ' own reach Case Else and open through ShowToolWindow with True, while OpenImageEditor
        ' passes False.
        Current.SetDrawingTool(ToolType.ToolType_Normal, False)
        Select Case toolName
            Case "CaptureScreenButtons"
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "ShowPPT"
                ' ShowPPT also switches the board's tool to WebBrowser_Sidebar. PPTLocal opens the
                ' same "ShowPPT" utility but passes True as the third argument instead of Nothing.
                _drawingBoard.CurrentTool = Evdenex.DrawingInterface.ToolType.WebBrowser_Sidebar
                IDrawBoard.OpenUtilities("ShowPPT", param, Nothing)
            Case "PPTLocal"
                IDrawBoard.OpenUtilities("ShowPPT", param, True)
            Case "ShowBackgroundGallery"
                Dim ss = New Evdenex.Utilities.PictureViewer.Views.SelectFolderDialog With {
                            .Width = 400,
                            .Height = 400
                        }
                Dim cd = MainController2.GetInstance().GetDialogManager().CreateCustomContentDialog(ss, Technewlogic.WpfDialogManagement.DialogMode.OkCancel)
                cd.OkText = UiHelpers.GetResourceString("OK")
                cd.CancelText = UiHelpers.GetResourceString("Cancel")
                cd.Ok = Sub()
                        End Sub
                cd.Show()
            Case "PPTPlay"
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "CloseImageCapture"
                MainController2.Placeholder.CloseImageCapture()
            Case "CloseBrushEditor"
                MainController2.Placeholder.CloseBrushEditor()
            Case "CloseImageCaptureTools"
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "CloseBrushEditorTools"
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "OpenImageEditor"
                '打开图片编辑器
                ShowToolWindow(toolName, False, param)
            Case "ComputingDebug"
                '语数外速算测试
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "StartEagle"
                '开启老鹰（可拓展）
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "StopEagle"
                '停止老鹰（可拓展）
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "StartSeewo"
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "EndSeewo"
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "ShowResourceDialog"
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "boardCapture"
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "板书速录"
                Try
                    ' Passing False opens the recorder without listing videos. An exception is
                    ' shown as a message together with AppState.CurrentPath.
                    ShowScreenRecorder(False)
                Catch ex As Exception
                    MainController2.GetInstance().ShowMessage(ex.Message, AppState.CurrentPath)
                End Try
            Case "Snapshot"
                ' The tool runs only when SnapshotJsb.exe sits beside the application. Its
                ' arguments are "0", a space and the current culture language, and any failure to
                ' start it is ignored.
                Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SnapshotJsb.exe")
                If System.IO.File.Exists(file) = False Then Exit Sub
                Dim args As String
                Try
                    args = String.Format("{0} {1}", 0, Evdenex.Resources.LanguageManager.Current.CurrentCultureLanguage)
                    Dim info = New ProcessStartInfo(file, args) With {
                        .UseShellExecute = True
                    }
                    Global.Evdenex.Ex.Extensions.ProcessExtension.StartOneInstance(info)
                Catch
                End Try
            Case "PictureViewer"
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "LotteryControl"
                '打开抽奖系统
                Dim lotteryWindow = New Window With {
                .ShowInTaskbar = False,
                .WindowState = WindowState.Normal,
                .Width = 400,
                .Height = 150
                }
                Dim lotteryControl = New Evdenex.Utilities.LotteryControl
                '姓名列表
                lotteryControl.TextList = SettingsStore2.GetInstance().GetSetting(AppSettings.CacheMaxCapacityKey)
                Dim em As Integer
                If Not Integer.TryParse(SettingsStore2.GetInstance().GetSetting(AppSettings.AutoSaveWorkingBasePathKey), em) Then
                    em = 50
                End If
                lotteryControl.FontEmSize = em
                ' When the control unloads, the list is saved back joined by CRLF, without the
                ' first occurrence of the selected name if it is present. For example, the list A,
                ' B, C with B selected is saved as "A" CRLF "C", so B cannot be drawn again later.
                ' With no match, the list is saved unchanged.
                AddHandler lotteryControl.Unloaded, Sub(oob, evp)
                                                        Dim qindex As Integer = lotteryControl.TextList.IndexOf(lotteryControl.SelectText)
                                                        If qindex > -1 Then
                                                            Dim listS = lotteryControl.TextList.ToList
                                                            listS.RemoveAt(qindex)
                                                            SettingsStore2.GetInstance().SetSetting(AppSettings.CacheMaxCapacityKey, String.Join(vbCrLf, listS))
                                                        Else
                                                            Dim listS = lotteryControl.TextList.ToList
                                                            SettingsStore2.GetInstance().SetSetting(AppSettings.CacheMaxCapacityKey, String.Join(vbCrLf, listS))
                                                        End If
                                                    End Sub
                lotteryWindow.Content = lotteryControl
                '窗体标题
                lotteryWindow.Title = UiHelpers.GetResourceString("__抽奖__")
                ' The window is tagged "LotteryControl", centred on the main window and shown
                ' modelessly.
                lotteryWindow.Tag = "LotteryControl"
                '获取主窗体
                lotteryWindow.Owner = MainController2.GetInstance().GetMainWindow()
                lotteryWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
                lotteryWindow.WindowStyle = WindowStyle.ToolWindow
                lotteryWindow.Show()
            Case "CarbonCopy"
                IDrawBoard.OpenUtilities(toolName, param, Nothing)
            Case "OpenScreenLock"
                ' ShowDialog blocks until the password form closes, and its FinalPassword is kept
                ' in _password. A non-empty password starts PPTLocker.exe with "-key " plus the
                ' password, and a failure to start is reported through Notify.
                Dim sl As New Evdenex.ScreenLock.PasswordForm
                sl.Owner = MainController2.GetInstance().GetMainWindow()
                sl.ShowDialog()
                _password = sl.FinalPassword
                If String.IsNullOrEmpty(_password) = False Then
                    Try
                        Process.Start(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PPTLocker.exe"), "-key " & _password)
                    Catch ex As Exception
                        MainController2.GetInstance().Notify(ex.Message)
                    End Try
                End If
            Case Else
                ShowToolWindow(toolName, True, param)
        End Select
    End Sub

    ''' <summary>
    ''' Disposes the recorder core's shared controller only while the flag is set, and the flag
    ''' itself is left unchanged.
    ''' </summary>
    Private Sub DisposeRecorder()
        If _isRecorderActive Then
            Evdenex.Utilities.ScreenRecord.Core.MainController.Current.Dispose()
            GC.Collect()
        End If
    End Sub
    Private Sub ShowScreenRecorder(listVideos As Boolean)
        ' The recorder opens only while _isRecorderActive is False and the codec library sits beside the
        ' executable; otherwise the call does nothing and shows no message.
        If Not _isRecorderActive AndAlso IO.File.Exists(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Microsoft.WindowsAPICodePack.dll")) Then
            ' Clearing the popup panel removes any control panel left from an earlier recording.
            ' EnsureControlPanel adds a panel only when this panel is empty, so the clear lets the
            ' next Started state add a new one.
            MainController2.GetInstance().GetCanvasOverlay().GetPopupContentPanel().Children.Clear()
            GC.Collect()
            Dim win As Evdenex.Utilities.ScreenRecord.Core.ScreenRecorderWindow = Nothing
            ' An owned window that is already tagged 板书速录 is reused. Handlers are attached only to
            ' a newly created window, so a reused window never gets them twice.
            For Each w As Window In MainController2.GetInstance().GetMainWindow().OwnedWindows
                If w.Tag = "板书速录" Then
                    win = w
                    Exit For
                End If
            Next
            If win Is Nothing Then
                win = New Evdenex.Utilities.ScreenRecord.Core.ScreenRecorderWindow()
                AddHandler win.Closing, Sub(sender As Object, e As System.ComponentModel.CancelEventArgs)
                                            GC.Collect()
                                        End Sub
                Dim context As New RecorderContext(Nothing) With {.Recorder = win, .Owner = Me}
                AddHandler win.Closing, AddressOf context.OnRecorderClosing
                Dim rsc As Evdenex.Utilities.ScreenRecord.Core.RecordStateChangedEventHandler = AddressOf OnRecorderWindowStateChanged
                AddHandler win.RecordStateChanged, rsc
                ' The flag string picks the action. "OnButtonClick_Open ImageEditor" carries a
                ' FileInfo whose full path goes to SendingWindowManager. "OnButtonClick_Insert"
                ' carries a path string that is inserted as a Video resource. Any other flag is
                ' ignored.
                AddHandler win.OnButtonClick, Sub(o As Object, flag As String)
                                                  Select Case flag
                                                      Case "OnButtonClick_Open ImageEditor"
                                                          Dim vi = DirectCast(o, IO.FileInfo)
                                                          SendingWindowManager.GetInstance().SendFile(vi.FullName)
                                                      Case "OnButtonClick_Insert"
                                                          Dim val As String = o
                                                          Insert(val, Nothing, Nothing, ResourceType.Video)
                                                  End Select
                                              End Sub
                win.Tag = "板书速录"
                win.Owner = MainController2.GetInstance().GetMainWindow()
            End If
            win.Show()
            If listVideos Then
                win.ListVideos(True)
            End If
            ' Set after every show, which blocks further opens until the window is closed (its
            ' RecorderContext clears it) or a recording stops.
            _isRecorderActive = True
        End If
    End Sub

    ''' <summary>
    ''' On Started, the window closes only if EnsureControlPanel added a panel, so the recording
    ''' carries on under that panel. If the popup already had children, the window stays open and
    ''' the flag is not touched here.
    ''' </summary>
    Private Sub OnRecorderWindowStateChanged(ByVal sender As Object, e As Evdenex.Utilities.ScreenRecord.Core.RecordStatusEnum)
        If e = Evdenex.Utilities.ScreenRecord.Core.RecordStatusEnum.Started Then
            If EnsureControlPanel() Then
                CType(sender, Window).Close()
                ' Closing the window cleared _isRecorderActive; it is set again while recording, so the
                ' recorder cannot be reopened until the control panel reports a stop.
                _isRecorderActive = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when it adds a separator and a 64-high control panel to an empty popup
    ''' panel. A non-empty panel gets nothing and returns False, so there is at most one control
    ''' panel until ShowScreenRecorder clears the popup.
    ''' </summary>
    Private Function EnsureControlPanel() As Boolean
        Dim menuitemsvp = MainController2.GetInstance().GetCanvasOverlay().GetPopupContentPanel()
        If menuitemsvp.Children.Count = 0 Then
            menuitemsvp.Children.Add(New Separator)
            Dim videocontrol As Evdenex.Utilities.ScreenRecord.Core.ScreenRecordControlPanel = New Evdenex.Utilities.ScreenRecord.Core.ScreenRecordControlPanel
            videocontrol.Height = 64
            videocontrol.HorizontalAlignment = HorizontalAlignment.Center
            Dim rsc As Evdenex.Utilities.ScreenRecord.Core.RecordStateChangedEventHandler = AddressOf OnControlPanelStateChanged
            AddHandler videocontrol.RecordStateChanged, rsc
            menuitemsvp.Children.Add(videocontrol)
            Return True
        End If
        Return False
    End Function
    Private Sub OnControlPanelStateChanged(ByVal sender As Object, e As Evdenex.Utilities.ScreenRecord.Core.RecordStatusEnum)
        If e = Evdenex.Utilities.ScreenRecord.Core.RecordStatusEnum.Stopped OrElse e = Evdenex.Utilities.ScreenRecord.Core.RecordStatusEnum.Stopped_InQueue Then
            ' The sender is the control panel that raised the event. Its handler is removed below,
            ' so later states from that panel no longer reach this method.
            Dim videocontrol As Evdenex.Utilities.ScreenRecord.Core.ScreenRecordControlPanel = sender
            ' Detach first so this panel cannot call back again. _isRecorderActive must be cleared before
            ' ShowScreenRecorder, which refuses to open while it is True; passing True makes the
            ' window list the recorded videos.
            RemoveHandler videocontrol.RecordStateChanged, AddressOf OnControlPanelStateChanged
            _isRecorderActive = False
            ShowScreenRecorder(True)
        End If
    End Sub

#End Region

End Class
