Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Interop
Namespace Global.Evdenex.Ex
''' <summary>
''' Raises DeviceAttached and DeviceDetached when Windows reports a device interface arriving or leaving
''' (WM_DEVICECHANGE to the window), for the notifications DeviceNotificationFilter lets through. The handle given to
''' the handlers and the filter is the message's DEV_BROADCAST_HDR, valid only during the call.
''' </summary>
Public NotInheritable Class DeviceChangeNotifier
    Private Const WM_DEVICECHANGE As Integer = &H219
    Private Const DBT_DEVICEARRIVAL As Integer = &H8000
    Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
    Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5
    Private Const DEVICE_NOTIFY_WINDOW_HANDLE As Integer = 0
    Private Const DEVICE_NOTIFY_ALL_INTERFACE_CLASSES As Integer = 4
    ' dbcc_size, dbcc_devicetype and dbcc_reserved come before dbcc_classguid, which is followed by dbcc_name.
    Private Const ClassGuidOffset As Integer = 12
    Private Const NameOffset As Integer = 28

    ''' <summary>The device interface class of HID devices (GUID_DEVINTERFACE_HID).</summary>
    Public Shared ReadOnly CLASS_GUID_HID As New Guid("4D1E55B2-F16F-11CF-88CB-001111000030")

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function RegisterDeviceNotification(hRecipient As IntPtr, notificationFilter As IntPtr, flags As Integer) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function UnregisterDeviceNotification(handle As IntPtr) As Boolean
    End Function

    Private ReadOnly _window As Window
    Private _source As HwndSource
    Private _notification As IntPtr
    Private _isEnabled As Boolean

    Public Event DeviceAttached(handle As IntPtr)
    Public Event DeviceDetached(handle As IntPtr)

    ''' <summary>
    ''' Decides from the DEV_BROADCAST_HDR which notifications are raised; Nothing lets all through.
    ''' </summary>
    Public Property DeviceNotificationFilter As Func(Of IntPtr, Boolean)

    Public Sub New(window As Window)
        _window = window
    End Sub

    ''' <summary>
    ''' True registers the window for device interface notifications (on SourceInitialized if it has no handle yet); False
    ''' unregisters it.
    ''' </summary>
    Public Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
        Set(value As Boolean)
            If value = _isEnabled Then Return
            ' A window with no handle yet registers when it gets one, so that its frame and transparency can still be
            ' set before it is shown.
            If value AndAlso New WindowInteropHelper(_window).Handle = IntPtr.Zero Then
                AddHandler _window.SourceInitialized, Sub() IsEnabled = True
                Return
            End If
            If value Then
                Dim handle As IntPtr = New WindowInteropHelper(_window).EnsureHandle()
                _source = HwndSource.FromHwnd(handle)
                _source.AddHook(AddressOf WndProc)
                Dim size As Integer = NameOffset + 4
                Dim filter As IntPtr = Marshal.AllocHGlobal(size)
                Try
                    For i As Integer = 0 To size - 1
                        Marshal.WriteByte(filter, i, 0)
                    Next
                    Marshal.WriteInt32(filter, 0, size)
                    Marshal.WriteInt32(filter, 4, DBT_DEVTYP_DEVICEINTERFACE)
                    _notification = RegisterDeviceNotification(handle, filter, DEVICE_NOTIFY_WINDOW_HANDLE Or DEVICE_NOTIFY_ALL_INTERFACE_CLASSES)
                Finally
                    Marshal.FreeHGlobal(filter)
                End Try
            Else
                _source.RemoveHook(AddressOf WndProc)
                If _notification <> IntPtr.Zero Then UnregisterDeviceNotification(_notification)
                _notification = IntPtr.Zero
            End If
            _isEnabled = value
        End Set
    End Property

    Private Function WndProc(hwnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr, ByRef handled As Boolean) As IntPtr
        If msg = WM_DEVICECHANGE AndAlso lParam <> IntPtr.Zero Then
            Dim kind As Integer = wParam.ToInt32()
            If (kind = DBT_DEVICEARRIVAL OrElse kind = DBT_DEVICEREMOVECOMPLETE) AndAlso
               (DeviceNotificationFilter Is Nothing OrElse DeviceNotificationFilter(lParam)) Then
                If kind = DBT_DEVICEARRIVAL Then
                    RaiseEvent DeviceAttached(lParam)
                Else
                    RaiseEvent DeviceDetached(lParam)
                End If
            End If
        End If
        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' True when the notification is about a device interface of the class, and, for each of vendorId and productId
    ''' given (four hex digits), its device path names that "vid_" or "pid_".
    ''' </summary>
    Public Shared Function IsNotificationForTargetDeviceInterface(handle As IntPtr, classGuid As Guid, Optional vendorId As String = Nothing, Optional productId As String = Nothing) As Boolean
        Dim foundGuid As Guid
        Dim deviceName As String = Nothing
        If Not TryGetDeviceInterface(handle, foundGuid, deviceName, Nothing) OrElse foundGuid <> classGuid Then Return False
        deviceName = deviceName.ToLowerInvariant()
        If Not String.IsNullOrEmpty(vendorId) AndAlso Not deviceName.Contains("vid_" & vendorId.ToLowerInvariant()) Then Return False
        If Not String.IsNullOrEmpty(productId) AndAlso Not deviceName.Contains("pid_" & productId.ToLowerInvariant()) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Reads a device interface notification: its class and its device path ("\\?\hid#vid_1234&amp;pid_5678#...#{class}");
    ''' friendlyName is not looked up and comes back empty. False for any other notification.
    ''' </summary>
    Public Shared Function TryGetDeviceInterface(handle As IntPtr, ByRef classGuid As Guid, ByRef deviceName As String, ByRef friendlyName As String) As Boolean
        If handle = IntPtr.Zero OrElse Marshal.ReadInt32(handle, 4) <> DBT_DEVTYP_DEVICEINTERFACE Then Return False
        Dim guidBytes(15) As Byte
        Marshal.Copy(handle + ClassGuidOffset, guidBytes, 0, 16)
        classGuid = New Guid(guidBytes)
        deviceName = Marshal.PtrToStringUni(handle + NameOffset)
        friendlyName = String.Empty
        Return True
    End Function
End Class
End Namespace
