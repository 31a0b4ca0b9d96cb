Imports System.IO
Namespace Global.Evdenex.Ex.Extensions
''' <summary>
''' Finds, starts and brings forward processes by their executable file.
''' </summary>
Public Module ProcessExtension
    Private Declare Function ShowWindowAsync Lib "user32.dll" (hWnd As IntPtr, nCmdShow As Integer) As Boolean
    Private Declare Function SetForegroundWindow Lib "user32.dll" (hWnd As IntPtr) As Boolean

    ''' <summary>
    ''' Another running process of this program's executable, or Nothing.
    ''' </summary>
    Public Function GetCurrentRunningInstance() As Process
        Dim current As Process = Process.GetCurrentProcess()
        Dim found As Process = FindProcessByFileName(current.MainModule.FileName, current.Id)
        Return found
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
