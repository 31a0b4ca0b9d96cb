Imports System.Runtime.InteropServices
Imports System.Windows.Input
Imports System.Windows.Interop
Namespace Global.Evdenex.Ex
''' <summary>
''' A system-wide keyboard shortcut: HotKeyPressed is raised on the creating thread, whatever program has the focus,
''' until Dispose. With window IntPtr.Zero the shortcut belongs to the thread's message loop.
''' </summary>
Public NotInheritable Class HotKey
    Implements IDisposable

    Private Const WM_HOTKEY As Integer = &H312
    Private Const MOD_NOREPEAT As Integer = &H4000

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function RegisterHotKey(hWnd As IntPtr, id As Integer, fsModifiers As Integer, vk As Integer) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function UnregisterHotKey(hWnd As IntPtr, id As Integer) As Boolean
    End Function

    Private Shared _lastId As Integer

    Private ReadOnly _window As IntPtr
    Private ReadOnly _id As Integer

    Public Event HotKeyPressed As EventHandler

    ''' <summary>
    ''' Throws when the shortcut cannot be registered, for example when another program holds it.
    ''' </summary>
    Public Sub New(modifiers As ModifierKeys, key As Key, window As IntPtr)
        _window = window
        _id = Threading.Interlocked.Increment(_lastId)
        ' ModifierKeys Alt, Control, Shift and Windows have the values of MOD_ALT, MOD_CONTROL, MOD_SHIFT and MOD_WIN.
        If Not RegisterHotKey(window, _id, CInt(modifiers) Or MOD_NOREPEAT, KeyInterop.VirtualKeyFromKey(key)) Then
            Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If
        AddHandler ComponentDispatcher.ThreadFilterMessage, AddressOf OnThreadFilterMessage
    End Sub

    Private Sub OnThreadFilterMessage(ByRef msg As MSG, ByRef handled As Boolean)
        If Not handled AndAlso msg.message = WM_HOTKEY AndAlso msg.wParam.ToInt32() = _id Then
            RaiseEvent HotKeyPressed(Me, EventArgs.Empty)
            handled = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler ComponentDispatcher.ThreadFilterMessage, AddressOf OnThreadFilterMessage
        UnregisterHotKey(_window, _id)
    End Sub
End Class
End Namespace
