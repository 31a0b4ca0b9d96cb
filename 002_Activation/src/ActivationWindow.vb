' Drives a license activation dialog. On load it copies stored settings into AppState and fills
' the code boxes from a LicenseChecker. It then offers three ways to activate: checking a typed
' value locally (ConfirmButton_Click), online activation with the built-in codes, and online
' activation with a typed serial. Both online paths go through Activate, which picks the codes to
' send, and RequestActivation, which fetches a page through DownloadPage, parses it with
' HtmlAgilityPack and tests the returned tokens with LicenseChecker. An empty string from these
' functions means success, and any other string is a message to show. Successful activation and
' the new-user button set DialogResult to True for the caller of ShowDialog.
Imports System.Net
Imports System.Text.RegularExpressions
Imports HtmlAgilityPack
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Evdenex.Ex

Partial Public NotInheritable Class ActivationWindow

    ''' <summary>
    ''' 网站地址
    ''' </summary>
    Private Shared ReadOnly SiteUrl As String = StringDecoder.GetString(-2143498371)
    ''' <summary>
    ''' 更新程序路径
    ''' </summary>
    Private UpdaterPath As String =
            IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143498449))


    ''' <summary>
    ''' InitializeComponent builds the XAML controls, so it must run before any handler touches
    ''' CodeBox, LicenseBox or the other named elements.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' 窗口加载
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ActivationWindow_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        '取用户信息
        LoadUserInfo()

        ' LoadUserInfo has already filled LicenseBox, so this check must come after it; when the
        ' last message matches Key20, the code it loaded is cleared again.
        If AppState.LastMessage = ResourceKeys.Key20 Then
            LicenseBox.Text = String.Empty
        End If

        '显示盾牌
        If Not UACShield.IsAdmin() Then
            ' The shield image is only set for a non-admin process, and without an updater file it
            ' is hidden again just below.
            ShieldImage.Source = UACShield.ShieldIcon()
        End If

        '没有更新程序, 隐藏更新
        If Not File.Exists(UpdaterPath) Then
            ' Without the updater executable, both the shield and the help button are collapsed,
            ' so the updater entry point disappears entirely.
            ShieldImage.Visibility = Visibility.Collapsed
            HelpButton.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' 取用户信息
    ''' </summary>
    Private Sub LoadUserInfo()
        ' Any failure while reading settings or license data is fatal: the message is shown and
        ' the application exits with code -1.
        Dim store As SettingsStore = Nothing

        Try
            store = New SettingsStore
            AppState.CurrentPath = store.GetTertiaryValue
            ' CInt throws if the stored value is not numeric, which lands in the Catch and shuts
            ' the application down.
            AppState.Mode = CInt(store.GetQuaternaryValue)
            '取产品版本号
            AppState.ShareName = AppInfo.GetApplication().GetAssemblyInfo().Version.ToString(4)

            '取激活码
            Dim checker As New LicenseChecker
            ' The section loaded here decides which Flag and Token are shown; Activate and
            ' RequestActivation reload the same AppState.Mode section.
            checker.LoadSection(AppState.Mode)
            '显示激活码
            CodeBox.Text = checker.Flag
            ' Focusing and selecting the whole code lets the user copy it in one step.
            CodeBox.Focus()
            CodeBox.SelectAll()

            LicenseBox.Text = checker.Flag
            KeyInput.Text = checker.Token
            Me.Title = String.Format(StringDecoder.GetString(-2143500090), UiHelpers.GetResourceString(StringDecoder.GetString(-2143500084)))
        Catch ex As Exception
            MessageBox.Show(ex.Message, UiHelpers.GetResourceString(StringDecoder.GetString(-2143489612)))
            Application.Current.Shutdown(-1)
        Finally
            If store IsNot Nothing Then
                ' This only drops the local reference; nothing is disposed.
                store = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' 关闭窗口
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CloseButton.Click, ExitButton.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' 打开网站
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub SiteLink_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        Try
            ' Failures to open the site are swallowed, so the click has no visible effect if no
            ' browser handler starts.
            Process.Start(SiteUrl)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 检查输入的激活码
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ConfirmButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ConfirmButton.Click
        '检查激活码

        Dim checker As New LicenseChecker
        ' Both checks read the trimmed NameInput text: CheckFlag gets it with the separator string
        ' removed, CheckToken gets it as typed. AndAlso skips CheckToken when CheckFlag fails.
        checker.LoadSection(AppState.Mode)

        '开始激活，先检查Flag
        If checker.CheckFlag(NameInput.Text.Trim.Replace(StringDecoder.GetString(-2143501270), String.Empty)) AndAlso
                checker.CheckToken(NameInput.Text.Trim) Then
            '检查 Token
            MessageBox.Show(UiHelpers.GetResourceString(StringDecoder.GetString(-2143498253)))

            '激活成功, Return True
            DialogResult = True
            ' Setting DialogResult only works when the window was opened with ShowDialog; WPF then
            ' closes it and returns True to the caller.
            Me.Close()
        Else
            MessageBox.Show(UiHelpers.GetResourceString(StringDecoder.GetString(-2143500060)))
            Exit Sub
        End If

    End Sub


    ''' <summary>
    ''' 在线激活
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub OnlineActivate_MouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        If MessageBox.Show(
                UiHelpers.GetResourceString(StringDecoder.GetString(-2143500158)) & StringDecoder.GetString(-2143486912) &
                StringDecoder.GetString(-2143486912) & UiHelpers.GetResourceString(StringDecoder.GetString(-2143500122)),
                UiHelpers.GetResourceString(StringDecoder.GetString(-2143500218)),
                MessageBoxButton.OKCancel, MessageBoxImage.Information) = MessageBoxResult.OK Then
            Try
                '检查激活码
                Me.Cursor = Cursors.Wait

                ' With an empty serial, Activate ignores the second argument and tries the
                ' built-in codes, so the LicenseBox text is not sent on this path.
                Dim result As String = Activate(String.Empty, LicenseBox.Text.Trim)
                Me.Cursor = Cursors.Arrow


                ' A non-empty result is an error message from RequestActivation, not a code.
                If result.Length > 0 Then
                    MessageBox.Show(result, AppState.CurrentPath, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Else
                    MessageBox.Show(UiHelpers.GetResourceString(StringDecoder.GetString(-2143498253)), AppState.CurrentPath)

                    '写入成功, 关闭窗口
                    DialogResult = True
                    Me.Close()
                    Exit Sub
                End If
            Catch
            Finally
                Me.Cursor = Cursors.Arrow
            End Try
        End If

    End Sub

    ''' <summary>
    ''' 手工输入序列号激活
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ActivateButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ActivateButton.Click

        Dim serial As String = KeyInput.Text.Trim
        ' The serial must be exactly 20 characters once separators are removed; 19 or 21
        ' characters are rejected here before any network request.
        If serial.Replace(StringDecoder.GetString(-2143501270), String.Empty).Length <> 20 Then
            MessageBox.Show(UiHelpers.GetResourceString(StringDecoder.GetString(-2143500184)), AppState.CurrentPath, MessageBoxButton.OK, MessageBoxImage.Error)
            KeyInput.Focus()
            KeyInput.SelectAll()
            Exit Sub
        End If

        'serial = 序列号
        Me.Cursor = Cursors.Wait
        Dim result As String = String.Empty

        result = Activate(serial, LicenseBox.Text.Trim)
        Me.Cursor = Cursors.Arrow
        If result.Length > 0 Then
            MessageBox.Show(result, AppState.CurrentPath, MessageBoxButton.OK, MessageBoxImage.Error)

            Exit Sub
        End If

        '写入成功
        MessageBox.Show(UiHelpers.GetResourceString(StringDecoder.GetString(-2143498253)), AppState.CurrentPath)

        DialogResult = True
        Me.Close()

    End Sub


    ''' <summary>
    ''' 连接网站服务器, 获取序列号token, 并校验token,
    ''' 返回出错信息, 如果成功, 返回的是空字符串
    ''' </summary>
    ''' <param name="serial"></param>
    ''' <param name="token"></param>
    ''' <returns></returns>
    Private Function Activate(serial As String, token As String) As String
        Dim checker As New LicenseChecker
        checker.LoadSection(AppState.Mode)

        Dim result As String = String.Empty
        ' Online activation with no serial tries up to three codes in order: Flag, then BackupFlag
        ' (only if it differs from Flag), then SeriesID, stopping at the first empty result. For
        ' example, if Flag fails and BackupFlag equals it, the next request uses SeriesID.
        If serial.Length = 0 Then
            '没有输入序列号, 用系统内置的序列号
            result = RequestActivation(String.Empty, checker.Flag)
            If result.Length > 0 Then
                '用备份序列号
                If checker.Flag <> checker.BackupFlag Then
                    result = RequestActivation(String.Empty, checker.BackupFlag)
                End If
            End If
            '最后使用的默认序列号
            If result.Length > 0 Then
                result = RequestActivation(String.Empty, checker.SeriesID)
            End If
            ' If all three attempts fail, the message from the last attempt is returned.
            Return result
        Else
            'serial = 序列号
            Return RequestActivation(serial, token)
        End If

    End Function

    ''' <summary>
    ''' 连接网站服务器, 获取序列号token, 并校验token, 
    ''' 返回出错信息, 如果成功, 返回的是空字符串
    ''' </summary>
    ''' <param name="serial">序列号, 如果serial.length = 0, 返回的字符串用于服务器激活</param>
    ''' <param name="token">传过来的校验码, 校验时, 返回的token不等于这个校验码, 激活失败</param>
    ''' <returns></returns>
    Private Function RequestActivation(serial As String, token As String) As String

        ' Every exception path ends in this message. The inner Catch returns it directly, and the
        ' empty outer Catch falls through to the final Return.
        Dim failMessage As String = UiHelpers.GetResourceString(StringDecoder.GetString(-2143500276))
        '连接web服务器
        Dim response As String = String.Empty
        Try
            ' The request is built by joining decoded fragments with the serial and token;
            ' DownloadPage adds SiteUrl in front.
            response = DownloadPage(StringDecoder.GetString(-2143500244) & serial & StringDecoder.GetString(-2143499833) & token)

            Dim doc As New HtmlAgilityPack.HtmlDocument
            doc.LoadHtml(response)
            ' The value is discarded. The call's only effect is to throw when the element is
            ' missing (GetElementbyId returns Nothing), which sends a page without it to the
            ' failure message.
            doc.GetElementbyId(StringDecoder.GetString(-2143499820)).GetAttributeValue(StringDecoder.GetString(-2143499801), False)
            Try
                '先读取newToken
                Dim newToken As String = doc.GetElementbyId(StringDecoder.GetString(-2143499795)).GetAttributeValue(StringDecoder.GetString(-2143499781), String.Empty)
                Dim serverToken As String = doc.GetElementbyId(StringDecoder.GetString(-2143499898)).GetAttributeValue(StringDecoder.GetString(-2143499781), String.Empty)

                '获取本机的在线激活码
                Dim checker As New LicenseChecker
                checker.LoadSection(AppState.Mode)

                ' A token is accepted only if it passes CheckFlag under the AppState.Mode section
                ' and then CheckToken after reloading the section named by the KeyInput text.
                If checker.CheckFlag(newToken) Then
                    '本地序列号与服务器返回的token一致？
                    checker.LoadSection(KeyInput.Text.Trim)
                    If checker.CheckToken(newToken) Then
                        Return String.Empty
                    End If
                End If

                Try
                    '用备份的Token，有可能不存在, Nothing
                    Dim backupNode As HtmlNode = doc.GetElementbyId(StringDecoder.GetString(-2143499892))
                    If backupNode IsNot Nothing Then
                        Dim backupText As String = backupNode.GetAttributeValue(StringDecoder.GetString(-2143499781), String.Empty)
                        Dim tokenRegex As New Regex(StringDecoder.GetString(-2143499877))
                        Dim matches As MatchCollection = tokenRegex.Matches(backupText)
                        If matches IsNot Nothing Then
                            For i As Integer = 0 To matches.Count - 1
                                '过滤掉 {}
                                Dim candidate As String = matches(i).Value.TrimStart(New Char() {"{"c}).TrimEnd(New Char() {"}"c})
                                If checker.CheckFlag(candidate) Then
                                    '本地序列号与服务器返回的token一致？
                                    checker.LoadSection(KeyInput.Text.Trim)
                                    If checker.CheckToken(candidate) Then
                                        Return String.Empty
                                    End If
                                End If
                            Next
                        End If
                    End If

                Catch ex As Exception
                End Try

                '检查最新的token
                If serverToken.Replace(StringDecoder.GetString(-2143501270), String.Empty) <> token.Replace(StringDecoder.GetString(-2143501270), String.Empty) Then
                    Return UiHelpers.GetResourceString(StringDecoder.GetString(-2143499853))
                Else
                    ' Equal tokens still fail; the message only differs between built-in-code
                    ' activation (empty serial) and serial activation.
                    If serial.Length = 0 Then
                        Return UiHelpers.GetResourceString(StringDecoder.GetString(-2143499925))
                    Else
                        Return UiHelpers.GetResourceString(StringDecoder.GetString(-2143500060))
                    End If
                End If

            Catch ex As Exception
                Return failMessage
            End Try
        Catch ex As Exception
        End Try

        Return failMessage
    End Function

    ''' <summary>
    ''' 连接服务器
    ''' </summary>
    ''' <param name="url"></param>
    ''' <returns></returns>
    Private Shared Function DownloadPage(url As String) As String
        Dim result As String = String.Empty

        ' The method and response encoding come from decoded strings. Network or HTTP errors throw
        ' from GetResponse and are handled by RequestActivation.
        Dim request As HttpWebRequest = WebRequest.Create(SiteUrl & url)
        request.Method = StringDecoder.GetString(-2143500019)
        Using responseStream As Stream = CType(request.GetResponse(), HttpWebResponse).GetResponseStream()
            Using reader As StreamReader = New StreamReader(responseStream, System.Text.Encoding.GetEncoding(StringDecoder.GetString(-2143500005)))
                result = reader.ReadToEnd()
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' 更新客户端
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub SkipButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles SkipButton.Click

        ' The relaunch is requested before the window closes, and the dialog is left without
        ' setting DialogResult.
        LauncherApplication.RelaunchApplication(True, StringDecoder.GetString(-2143489642))

        Me.Close()
    End Sub

    ''' <summary>
    ''' 新用户
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub NewUser_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The new-user path counts as a successful dialog result, and IsDirty tells later code to
        ' treat the state as changed.
        AppState.IsDirty = True

        DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' 切换到序列号选项卡
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ShowSerialTab_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Indexes refer to tab order in MainTabControl: 1 is the serial tab here and 2 the license
        ' tab below.
        MainTabControl.SelectedIndex = 1
    End Sub

    ''' <summary>
    ''' 切换到授权信息选项卡
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ShowLicenseTab_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MainTabControl.SelectedIndex = 2
    End Sub

    ''' <summary>
    ''' 启动更新程序
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Updater_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' If starting the updater throws, Close is skipped and the dialog stays open.
            Process.Start(UpdaterPath, StringDecoder.GetString(-2143499996))
            Me.Close()
        Catch
        End Try
    End Sub


    ''' <summary>
    ''' 选项卡改变时
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub MainTabControl_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        ' The title follows the selected tab, so each Header must be convertible to a string.
        Me.Title = CStr(CType(MainTabControl.SelectedItem, TabItem).Header)
    End Sub

End Class
