Imports System.IO
Namespace Global.Evdenex.Ex.Extensions
''' <summary>
''' Finds, starts and brings forward processes by their executable file.
''' </summary>
Public Module ProcessExtension
    Private Declare Function ShowWindowAsync Lib "user32.dll" (hWnd As IntPtr, nCmdShow As Integer) As Boolean
    Private Declare Function SetForegroundWindow Lib "user32.dll" (hWnd As IntPtr) As Boolean
    Private Declare Function MoveWindow Lib "user32.dll" (hWnd As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, repaint As Boolean) As Boolean
    Private Declare Function SetWindowPos Lib "user32.dll" (hWnd As IntPtr, hWndInsertAfter As IntPtr, x As Integer, y As Integer, cx As Integer, cy As Integer, flags As Integer) As Boolean
    Private ReadOnly HWND_TOPMOST As New IntPtr(-1)
    Private Const SWP_NOSIZE As Integer = &H1
    Private Const SWP_NOMOVE As Integer = &H2

    ''' <summary>
    ''' Another running process of this program's executable, or Nothing.
    ''' </summary>
    Public Function GetCurrentRunningInstance() As Process
        Dim current As Process = Process.GetCurrentProcess()
        Return FindProcessByFileName(current.MainModule.FileName, current.Id)
    End Function

    ''' <summary>
    ''' Restores the process's main window and brings it to the front.
    ''' </summary>
    Public Sub HandleRunningInstance(instance As Process)
        ShowWindowAsync(instance.MainWindowHandle, 9)
        SetForegroundWindow(instance.MainWindowHandle)
    End Sub

    ''' <summary>
    ''' Brings forward the process already running the file, or starts it.
    ''' </summary>
    Public Function StartOneInstance(info As ProcessStartInfo) As Process
        Dim running As Process = FindProcessByFileName(Path.GetFullPath(info.FileName))
        If running Is Nothing Then
            Return Process.Start(info)
        End If
        HandleRunningInstance(running)
        Return running
    End Function

    ''' <summary>
    ''' Brings forward the process already running the file, or starts it with no arguments.
    ''' </summary>
    Public Function StartOneInstance(fileName As String) As Process
        Return StartOneInstance(New ProcessStartInfo(fileName))
    End Function

    ''' <summary>
    ''' Ends the process already running the file, if any, and starts it anew.
    ''' </summary>
    Public Function ReStartOneInstance(info As ProcessStartInfo) As Process
        Dim running As Process = FindProcessByFileName(Path.GetFullPath(info.FileName))
        If running IsNot Nothing Then
            running.Kill()
            running.WaitForExit()
        End If
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Moves and sizes the process's main window, in screen pixels, once the process waits for input.
    ''' </summary>
    Public Sub MoveMainWindow(target As Process, x As Integer, y As Integer, width As Integer, height As Integer)
        WaitForMainWindow(target)
        MoveWindow(target.MainWindowHandle, x, y, width, height, True)
    End Sub

    ''' <summary>
    ''' Keeps the process's main window above all windows that are not topmost.
    ''' </summary>
    Public Sub SetProcessTopmost(target As Process)
        WaitForMainWindow(target)
        SetWindowPos(target.MainWindowHandle, HWND_TOPMOST, 0, 0, 0, 0, SWP_NOMOVE Or SWP_NOSIZE)
    End Sub

    ''' <summary>
    ''' A process just started has no main window until it waits for input; one with no message loop never does.
    ''' </summary>
    Private Sub WaitForMainWindow(target As Process)
        Try
            target.WaitForInputIdle(5000)
        Catch ex As InvalidOperationException
        End Try
        target.Refresh()
    End Sub

    ''' <summary>
    ''' A running process whose executable is fileName, compared ignoring case, or Nothing.
    ''' </summary>
    Public Function FindProcessByFileName(fileName As String, Optional exceptId As Integer = -1) As Process
        For Each candidate As Process In Process.GetProcessesByName(Path.GetFileNameWithoutExtension(fileName))
            Try
                If candidate.Id <> exceptId AndAlso String.Equals(candidate.MainModule.FileName, fileName, StringComparison.OrdinalIgnoreCase) Then
                    Return candidate
                End If
            Catch
                ' A process of another user, or one that has just ended, cannot be inspected.
            End Try
        Next
        Return Nothing
    End Function
End Module
End Namespace
