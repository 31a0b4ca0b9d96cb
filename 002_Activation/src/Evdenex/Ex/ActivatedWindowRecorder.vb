Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Namespace Global.Evdenex.Ex
''' <summary>
''' Remembers which window of another program was active before the given window took the activation, so that the
''' activation can be handed back to it (a toolbar clicked over a presentation returns the keyboard to it).
''' </summary>
Public NotInheritable Class ActivatedWindowRecorder
    Private Const WM_ACTIVATE As Integer = &H6
    Private Const WA_INACTIVE As Integer = 0

    <DllImport("user32.dll")>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsWindow(hWnd As IntPtr) As Boolean
    End Function

    Private ReadOnly _window As Window
    Private _previous As IntPtr

    Public Sub New(window As Window)
        _window = window
        Dim helper As New WindowInteropHelper(window)
        If helper.Handle <> IntPtr.Zero Then
            Hook(helper.Handle)
        Else
            AddHandler window.SourceInitialized, Sub() Hook(New WindowInteropHelper(window).Handle)
        End If
    End Sub

    Private Sub Hook(handle As IntPtr)
        HwndSource.FromHwnd(handle).AddHook(AddressOf WndProc)
    End Sub

    Private Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        ' On activation, lParam is the window that lost it, or zero.
        If msg = WM_ACTIVATE AndAlso (wParam.ToInt64() And &HFFFF) <> WA_INACTIVE AndAlso lParam <> IntPtr.Zero AndAlso lParam <> hwnd Then
            _previous = lParam
        End If
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Activates the window recorded last, if it still exists.
    ''' </summary>
    Public Sub FocusToPreviousWindow()
        If _previous <> IntPtr.Zero AndAlso IsWindow(_previous) Then
            SetForegroundWindow(_previous)
        End If
    End Sub
End Class
End Namespace
