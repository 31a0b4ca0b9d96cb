Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Closes the Win32 dialog boxes (window class "#32770": message boxes, file, folder and print dialogs) that the
''' threads of a process have open, as if their close button were pressed.
''' </summary>
Friend NotInheritable Class DialogCloser
    Private Const WM_CLOSE As Integer = &H10
    Private Const DialogClassName As String = "#32770"

    Private Delegate Function EnumThreadWindowsCallback(hWnd As IntPtr, lParam As IntPtr) As Boolean

    Private Declare Auto Function EnumThreadWindows Lib "user32.dll" (threadId As Integer, callback As EnumThreadWindowsCallback, lParam As IntPtr) As Boolean
    Private Declare Auto Function GetClassName Lib "user32.dll" (hWnd As IntPtr, className As StringBuilder, maxCount As Integer) As Integer
    Private Declare Auto Function SendMessage Lib "user32.dll" (hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr

    Public Shared Sub CloseAllDialogs(target As Process)
        For Each thread As ProcessThread In target.Threads
            EnumThreadWindows(thread.Id, AddressOf CloseIfDialog, IntPtr.Zero)
        Next
    End Sub

    Private Shared Function CloseIfDialog(hWnd As IntPtr, lParam As IntPtr) As Boolean
        Dim className As New StringBuilder(256)
        GetClassName(hWnd, className, className.Capacity)
        If className.ToString() = DialogClassName Then
            SendMessage(hWnd, WM_CLOSE, IntPtr.Zero, IntPtr.Zero)
        End If
        Return True
    End Function
End Class
