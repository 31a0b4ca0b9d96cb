' Starts and shuts down a WPF launcher. The Startup handler applies the language and theme,
' handles the "/u" and "/q" switches and waits for or hands off to an instance that is already
' running. It then reads stored settings, shows a splash screen and checks for updates and a
' license before it hands control to MainController2. RelaunchApplication starts a new copy of the
' executable; the activation and sync dialogs use it to restart after they succeed. The Exit,
' SessionEnding and DispatcherUnhandledException handlers stop helper processes, delete temporary
' folders, offer to save, and report errors.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports System.Windows.Automation.Peers
Imports System.Windows.Input
Imports Brite.Controls
Imports Evdenex
Imports Evdenex.Ex
Imports Evdenex.Resources
Public NotInheritable Class LauncherApplication
    Inherits Application

    ''' <summary>
    ''' Set during startup only when a splash image applies; the activation path closes it before
    ''' showing its dialog.
    ''' </summary>
    Public Shared Splash As SplashScreen

    ''' <summary>
    ''' Starts a fresh copy of the entry executable from its own folder and appends arg when it is
    ''' not blank. UseShellExecute must stay True, because the "runas" verb only asks for elevation
    ''' through the shell.
    ''' </summary>
    Friend Shared Sub RelaunchApplication(ByVal runAsAdmin As Boolean, ByVal arg As String)
        Try
            Dim entryAssembly = Assembly.GetEntryAssembly()
            Dim dir = Path.GetDirectoryName(entryAssembly.Location)
            Dim info = New ProcessStartInfo With {
                .UseShellExecute = True,
                .WorkingDirectory = dir,
                .FileName = entryAssembly.Location
            }
            If runAsAdmin Then info.Verb = "runas"
            ' The original arguments are passed on, quoted where they hold a space, except "/u",
            ' which would show the sync dialog again. Any failure to start is swallowed,
            ' including the user declining the elevation prompt.
            info.Arguments = String.Join(" ", Environment.GetCommandLineArgs().Skip(1).Where(Function(a) a.ToLower() <> "/u").Select(Function(a) If(a.Contains(" "), """" & a & """", a))) + IIf(String.IsNullOrWhiteSpace(arg), String.Empty, " " + arg)
            Process.Start(info)
        Catch
        End Try
    End Sub

    Private Sub DoOnApplicationStarted(ByVal sender As Object, ByVal e As StartupEventArgs) Handles Me.Startup
        Dim wa As New WindowAutomationPeer(New Window)
        ' Makes relative paths such as "error.log" below resolve next to the executable rather
        ' than in the caller's folder.
        Directory.SetCurrentDirectory(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location))

        AddHandler AppDomain.CurrentDomain.UnhandledException,
            Sub(snd As Object, ev As UnhandledExceptionEventArgs)
                File.WriteAllText("error.log", ev.ExceptionObject.ToString())
            End Sub
        ' Drops the first merged resource dictionary before the language and theme managers load
        ' their own.
        Application.Current.Resources.MergedDictionaries.RemoveAt(0)
        If String.IsNullOrEmpty(AppSettings.Current.Locale) Then
            LanguageManager.Current.LoadCurrentCultureLanguage()
        Else
            LanguageManager.Current.LoadLanguageByCultureName(AppSettings.Current.Locale)
        End If
        ThemesManager.Current.Load()
        ThemesManager.Current.SetMasterKey("SybeRex")
        ThemesManager.Current.CanSaveChange = True
        Dim args As String() = Environment.GetCommandLineArgs

        ' Every argument is matched case-insensitively. "/u" ends startup here whatever the dialog
        ' result, and "/q" only sets AppState.IsDirty for the checks further down.
        For Each arg In args
            Select Case arg.ToLower()
                Case "/u"
                    If New DeviceSyncWindow().ShowDialog().Value Then
                        RelaunchApplication(False, String.Empty)
                    End If
                    System.Windows.Application.Current.Shutdown()
                    Exit Sub
                Case "/q"
                    AppState.IsDirty = True
            End Select
        Next

        Mouse.SetCursor(Cursors.AppStarting)
        Mouse.UpdateCursor()

        ' Polls for another running instance every 300 ms. count passes 20 after the 21st sleep,
        ' so the wait lasts about 6.3 seconds before it gives up on that instance exiting.
        Try
            Dim proc As Process = Extensions.ProcessExtension.GetCurrentRunningInstance()
            Dim count = 0
            While proc IsNot Nothing
                System.Threading.Thread.Sleep(300)
                proc = Extensions.ProcessExtension.GetCurrentRunningInstance
                count += 1
                If count > 20 Then
                    Exit While
                End If
            End While
            ' The other instance is still alive, so this process hands off to it and exits with
            ' code 0.
            If proc IsNot Nothing Then
                Extensions.ProcessExtension.HandleRunningInstance(proc)
                ' Forwards an existing file only when exactly one argument follows the executable
                ' path and that path ends with AppState.DefaultPath. The path goes as UTF-8 Base64
                ' behind "/s/", so spaces and non-ASCII characters pass intact.
                If args.Count = 2 Then
                    Dim strcommand = args(1)
                    If strcommand.EndsWith(AppState.DefaultPath) AndAlso File.Exists(strcommand) Then
                        SharedStateStore.LaunchProcess("/s/" & Convert.ToBase64String(Encoding.UTF8.GetBytes(strcommand)), -1)
                    End If
                End If
                System.Windows.Application.Current.Shutdown(0)
                Exit Sub
            End If
        Catch
            System.Windows.Application.Current.Shutdown(0)
            Exit Sub
        End Try

        Call SettingsStore2.GetInstance.LoadConfig()
        Call SettingsStore2.GetInstance.Release()

        Dim isSpecialOrg As Boolean = False
        Dim moInf As SettingsStore = Nothing
        ' A failure reading any stored value shows its message and exits with code -1 before any
        ' window opens.
        Try
            moInf = New SettingsStore
            AppState.CurrentPath = moInf.GetTertiaryValue()
            AppState.Mode = CInt(moInf.GetQuaternaryValue())
            AppState.ShareName = AppInfo.GetApplication().GetAssemblyInfo().Version.ToString(4)
            AppState.LastMessage = moInf.GetOctonaryValue()
            isSpecialOrg = moInf.ReadFlagG()
            AppState.IsBusy = moInf.GetEnabled()
        Catch excpt As Exception
            MessageBox.Show(excpt.Message, UiHelpers.GetResourceString("Tip"))
            System.Windows.Application.Current.Shutdown(-1)
            Exit Sub
        Finally
            If moInf IsNot Nothing Then
                moInf = Nothing
            End If
        End Try
        ' When both conditions hold, the second assignment replaces the first splash, so the local
        ' "SplashScreen.png" is the one shown.
        If isSpecialOrg Then
            Splash = New SplashScreen(System.Reflection.Assembly.Load("HW"), "SplashScreen.png")
        End If
        If AppState.IsBusy Then
            Splash = New SplashScreen("SplashScreen.png")
        End If
        If Splash IsNot Nothing Then
            Splash.Show(False)
        End If
        ' An empty LastMessage is treated as fatal: a critical message is shown and the app shuts
        ' down.
        If String.IsNullOrEmpty(AppState.LastMessage) Then
            MsgBox("请不要在虚拟机里使用授课助手！", MsgBoxStyle.Critical)
            System.Windows.Application.Current.Shutdown()
            Exit Sub
        End If
        ' A pending update starts the updater and exits, so the license check never runs in that
        ' case.
        If AppSettings.Current.AllowAutoUpdate Then
            Dim dxAutoUpdate = New UpdateChecker
            If dxAutoUpdate.CanUpdate() Then
                dxAutoUpdate.StartUpdater(False)
                System.Windows.Application.Current.Shutdown(0)
                Exit Sub
            End If
        End If

        ' With "/q" the shared-state sync is skipped and startup counts as licensed. Otherwise
        ' only a shared state equal to 2 skips the license check.
        Dim result = False
        If AppState.IsDirty Then
            Evdenex.Ex.Tablet.TabletHelper.TryDisableWPFTabletSupport()
            result = True
        Else
            SharedStateStore.SyncSharedState()
            result = SharedStateStore.GetState() = 2
        End If
        ' When the license check for AppState.Mode fails, the splash closes at once and the
        ' activation dialog is shown. On success the app restarts and keeps "/q" if it was given.
        ' Either way this process exits.
        If Not result Then
            Dim statistics = New LicenseChecker
            statistics.LoadSection(AppState.Mode)
            If Not statistics.buv() Then
                Dim limitApp As New ActivationWindow
                Dim dvalue As Integer = 1
                If Splash IsNot Nothing Then
                    Splash.Close(New TimeSpan(0))
                End If
                If dvalue = 1 Then
                    If limitApp.ShowDialog().Value Then
                        RelaunchApplication(False, IIf(AppState.IsDirty, "/q", String.Empty))
                    End If
                End If
                System.Windows.Application.Current.Shutdown()
                Exit Sub
            End If
        End If

        LicenseGuard.WriteLicenseFlag(Not AppState.IsDirty)
        ' The app no longer exits when its last window closes, so every later path must call
        ' Shutdown explicitly.
        System.Windows.Application.Current.ShutdownMode = ShutdownMode.OnExplicitShutdown

        Select Case AppState.LastMessage
            Case "1500408"
                AppState.HandSize.IconSize = New System.Windows.Size(60, 60)
                AppState.HandSize.FistSize = New System.Windows.Size(60, 60)
        End Select

        Call MainController2.GetInstance.Initialize()
        System.Windows.Input.Mouse.SetCursor(Cursors.Arrow)
        System.Windows.Input.Mouse.UpdateCursor()

        Call MainController2.GetInstance.ShowOnScreens(0)
        Call MainController2.GetInstance.ShowCarbonWindow()
        ' Screens of 1024×768 or smaller get a thinner drawing stroke of 2.
        If SystemParameters.PrimaryScreenWidth <= 1024 OrElse SystemParameters.PrimaryScreenHeight <= 768 Then
            MainViewModel.Current.IDrawBoard.StrokeThickness = 2
        End If
        ' When the primary screen equals the whole virtual screen, only one display is attached,
        ' so the toolbar and carbon window are hidden. Adding a display shows them again from
        ' screen 0.
        AddHandler Microsoft.Win32.SystemEvents.DisplaySettingsChanged,
            Sub(snd As Object, ev As EventArgs)
                If SystemParameters.PrimaryScreenWidth = SystemParameters.VirtualScreenWidth AndAlso
                   SystemParameters.PrimaryScreenHeight = SystemParameters.VirtualScreenHeight Then
                    Call MainController2.GetInstance.HideFloatingToolbar()
                    Call MainController2.GetInstance.CloseCarbonWindow()
                Else
                    Call MainController2.GetInstance.ShowOnScreens(0)
                    Call MainController2.GetInstance.ShowCarbonWindow()
                End If
            End Sub
    End Sub

    ''' <summary>
    ''' Each helper process is first asked to close its main window, then given 500 ms, then killed.
    ''' Errors on one process are ignored, so the rest are still handled.
    ''' </summary>
    Private Sub DoOnApplicationExit(ByVal sender As Object, ByVal e As ExitEventArgs) Handles Me.[Exit]
        Try
            For Each pId As Integer In AppState.HelperProcessIds
                Try
                    Dim Proc As Process = Process.GetProcessById(pId)
                    If Proc IsNot Nothing Then
                        If Not Proc.HasExited Then
                            Proc.CloseMainWindow()
                        End If
                        If Not Proc.HasExited Then
                            Proc.WaitForExit(500)
                        End If
                        If Not Proc.HasExited Then
                            Proc.Kill()
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
        ' Both temporary folders are deleted recursively, and each failure is ignored so the other
        ' deletion and the dispatcher shutdown still happen.
        Try
            Directory.Delete(MainViewModel.Current.IDrawBoard.LanuchPath, True)
        Catch
        End Try
        Try
            Directory.Delete(AppState.CacheFiles.CacheFolder, True)
        Catch ex As Exception
        End Try
        System.Windows.Threading.Dispatcher.CurrentDispatcher.InvokeShutdown()
    End Sub

    ''' <summary>
    ''' Offers to save through FileSaveCommand when the Windows session ends. Logoff is never
    ''' cancelled here.
    ''' </summary>
    Private Sub DoOnSessionEnding(ByVal sender As Object, ByVal e As SessionEndingCancelEventArgs) Handles Me.SessionEnding
        Dim result = MessageBoxEx.Show(UiHelpers.GetResourceString("操作系统注销，是否保存未保存的文件？"), UiHelpers.GetResourceString("提示"), MessageBoxExButtons.YesNo, MessageBoxExIcons.Information, 10)
        If result = MessageBoxExResults.Yes Then
            MainViewModel.Current.FileSaveCommand.Execute(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Builds an error box from the OS version, the exception message and details, with
    ''' AppState.CurrentPath and ShareName in the title. It is shown only while the dispatcher is
    ''' not already shutting down.
    ''' </summary>
    Private Sub DoOnDispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Dim info = New MessageBoxExInfo()
        info.Text = System.Environment.OSVersion.VersionString & System.Environment.NewLine & e.Exception.Message
        info.Title = String.Format("出现了异常 , 所属的版本为:{0}.{1}", AppState.CurrentPath, AppState.ShareName)
        info.Icon = MessageBoxExIcons.[Error]
        info.Buttons = New List(Of MessageBoxExButton)(
    {
    New MessageBoxExButton("Close", UiHelpers.GetResourceString("关闭"))
    })
        info.Details = WpfExtensions.GetExceptionDetail(e.Exception)
        If Not System.Windows.Application.Current Is Nothing AndAlso
               Not System.Windows.Application.Current.Dispatcher.HasShutdownStarted Then
            MessageBoxEx.Show(info)
        End If
    End Sub

    ''' <summary>
    ''' Reads version and other attributes from the assembly running this code rather than from the
    ''' entry assembly.
    ''' </summary>
    <System.Diagnostics.DebuggerHidden()>
    Friend Function GetAssemblyInfo() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
    End Function

End Class
