''' <summary>
''' Launches a helper executable from the Tools folder under the application base directory and
''' drives it with Win32 messages sent to a window found by its exact title. StartHelperApp starts
''' the program only when no process with that full path is running. It then stores the window
''' handle in a shared field, which is 0 when no window matches. PrevPage and NextPage repeat this
''' step before each send and return -1 when there is no window; CloseHelperWindow only uses the
''' stored handle.
''' </summary>
Friend NotInheritable Class NativeWindowHelper
    Private Shared ReadOnly ChildProcessPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Tools\ScreenSender.exe")
    Private Shared _ScreenSenderFormhWnd As Integer = 0


    Public Shared Sub StartHelperApp()
        StartHiddenSender(ChildProcessPath)
        _ScreenSenderFormhWnd = FindWindow(Nothing, "商业版投屏程序")
    End Sub

    Public Shared Sub CloseHelperWindow()
        If (_ScreenSenderFormhWnd > 0) Then
            SendMessage(_ScreenSenderFormhWnd, 3036, 1203, 0)
        End If
    End Sub

    Public Shared Function PrevPage() As Integer
        Return SendMessage(3036, 1200, 0)
    End Function

    Public Shared Function NextPage() As Integer
        Return SendMessage(3036, 1201, 0)
    End Function

    Private Shared Function SendMessage(msg As Integer, wParam As Integer, lParam As Integer) As Integer
        StartHelperApp()
        Dim result As Integer = -1
        If _ScreenSenderFormhWnd <> 0 Then
            ' Four arguments resolve to the user32 declaration below, not to this three-argument
            ' wrapper.
            result = SendMessage(_ScreenSenderFormhWnd, msg, wParam, lParam)
        End If
        Return result
    End Function

#Region "Win32 API"
    Private Declare Auto Function FindWindow Lib "user32.dll" Alias "FindWindow" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer

    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer

    Private Shared Sub StopHiddenSender(ByVal AProcessPath As String)
        If System.IO.File.Exists(AProcessPath) = False Then Return
        Dim AProcessItemArr As Process() = Process.GetProcessesByName(System.IO.Path.GetFileNameWithoutExtension(AProcessPath))
        For Each p In AProcessItemArr
            If p.MainModule.FileName = AProcessPath Then
                p.Kill()
                Exit For
            End If
        Next
    End Sub

    Private Shared Sub StartHiddenSender(ByVal AProcessPath As String)
        If System.IO.File.Exists(AProcessPath) = False Then Return
        Dim AProcessItemArr As Process() = Process.GetProcessesByName(System.IO.Path.GetFileNameWithoutExtension(AProcessPath))
        For Each p In AProcessItemArr
            ' The path comparison is exact and case-sensitive; a match means the helper is already
            ' running, so nothing is started.
            If p.MainModule.FileName = AProcessPath Then
                Return
            End If
        Next
        Process.Start(AProcessPath)
        ' Gives the new process half a second to create its window before FindWindow runs; if it
        ' is slower, the handle stays 0.
        Threading.Thread.Sleep(500)
    End Sub

    Private Shared Sub RestartHiddenSender(ByVal AProcessPath As String)
        If System.IO.File.Exists(AProcessPath) = False Then Return
        StopHiddenSender(AProcessPath)
        Threading.Thread.Sleep(500)
        StartHiddenSender(AProcessPath)
    End Sub
#End Region
End Class
