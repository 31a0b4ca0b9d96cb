' Declares the managed signatures for a native touch-device library, where every entry point uses
' the cdecl calling convention and the nested structures and delegates fix the exact memory
' layouts and callback shapes that cross that boundary. The array-taking enumeration calls are
' declared In/Out, so records the native side writes are copied back into the caller's TouchDevice
' array, and a TouchDevice is the argument taken by the per-device getters, setters and
' enable/disable pairs. Registration, start and stop work through a TouchHandle instead, while the
' init calls take callback delegates and a context pointer. Because these structures get
' sequential layout, field order, field types and fixed array sizes decide the native layout.
Imports System.Runtime.InteropServices
Imports System.Text

Partial Friend NotInheritable Class TouchDeviceApi

    ''' <summary>
    ''' Each per-device call passes TouchDevice ByRef with In only, so the native side gets a
    ''' pointer to a marshaled copy; since the structure holds arrays and Booleans it is not
    ''' blittable, and anything written into that copy is not brought back to the caller.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="DisableDejitter", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function DisableDejitter(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="DisableDrag", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function DisableDrag(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="DisableRawData", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function DisableRawData(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="DisableRightButton", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function DisableRightButton(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="DisableSmooth", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function DisableSmooth(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="DisableTouch", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function DisableTouch(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="DisableTouchTUIO", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function DisableTouchTUIO(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="DisableWheel", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function DisableWheel(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    ''' <summary>
    ''' Enable and disable calls come in matching pairs, each taking only the device and returning a
    ''' single Byte.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="EnableDejitter", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function EnableDejitter(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="EnableDrag", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function EnableDrag(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="EnableRawData", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function EnableRawData(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="EnableRightButton", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function EnableRightButton(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="EnableSmooth", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function EnableSmooth(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="EnableTouch", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function EnableTouch(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="EnableTouchTUIO", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function EnableTouchTUIO(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="EnableWheel", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function EnableWheel(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    ''' <summary>
    ''' ExitTouch takes no device and returns an Integer rather than the Byte that most calls here
    ''' return.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="ExitTouch", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ExitTouch() As Integer
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetDejitterLevel", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetDejitterLevel(<[In]> ByRef device As TouchDevice) As Integer
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetDejitterStatus", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetDejitterStatus(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetDragStatus", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetDragStatus(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    ''' <summary>
    ''' The length parameter is a Byte, so 255 is the largest value it can carry; key is an array of
    ''' a blittable type, so it is pinned rather than copied, and bytes the native side writes into
    ''' it are visible to the caller even without an Out attribute.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetKey", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetKey(<[In]> ByRef device As TouchDevice, key As Byte(), length As Byte) As Byte
    End Function

    ''' <summary>
    ''' The enum is returned directly, so its underlying type must match the width of the native
    ''' return value.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetLastStatusCode", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetLastStatusCode() As TouchStatusCode
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetMaxPointNum", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetMaxPointNum(<[In]> ByRef device As TouchDevice) As UShort
    End Function

    ''' <summary>
    ''' Char arrays marshal under the default ANSI character set, one byte per element, and In/Out
    ''' copies the native writes back; no buffer size is passed, so the caller allocates the array
    ''' before the call.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetProductModel", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetProductModel(<[In]> ByRef device As TouchDevice, <[In], Out> model As Char()) As UShort
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetRbRange", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetRbRange(<[In]> ByRef device As TouchDevice) As Integer
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetRbStatus", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetRbStatus(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetRbTime", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetRbTime(<[In]> ByRef device As TouchDevice) As Integer
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetSettingParam", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetSettingParam(<[In]> ByRef device As TouchDevice, <[In], Out> param As Char()) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetSmoothLevel", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetSmoothLevel(<[In]> ByRef device As TouchDevice) As Integer
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetSmoothStatus", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetSmoothStatus(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    ''' <summary>
    ''' Takes no arguments and returns the count as an Integer.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetTouchDevCount", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetTouchDevCount() As Integer
    End Function

    ''' <summary>
    ''' In/Out on the array makes the marshaler copy every element out to native memory and back
    ''' again after the call, because TouchDevice is not blittable; without Out, records filled in
    ''' natively would never reach the caller.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetTouchDevDetail", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetTouchDevDetail(<[In], Out> devices As TouchDevice(), count As Integer) As Integer
    End Function

    ''' <summary>
    ''' The ByIndex and ByInfo variants take the same In/Out array, ByIndex with an index in place
    ''' of a count and ByInfo with the array pointer alone.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetTouchDevDetailByIndex", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetTouchDevDetailByIndex(<[In], Out> devices As TouchDevice(), index As Integer) As Integer
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetTouchDevDetailByInfo", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetTouchDevDetailByInfo(<[In], Out> devices As TouchDevice()) As Integer
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetTouchDevInfo", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetTouchDevInfo(<[In], Out> devices As TouchDevice(), count As Integer) As Integer
    End Function

    ''' <summary>
    ''' Under the default ANSI character set this Char is a single byte, the same one-byte form that
    ''' SetTouchMode accepts.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetTouchMode", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetTouchMode(<[In]> ByRef device As TouchDevice) As Char
    End Function

    ''' <summary>
    ''' Unlike the product-model and setting-parameter calls, this call is also given the buffer's
    ''' length.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetTouchModulePathName", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetTouchModulePathName(<[In], Out> path As Char(), length As Integer) As Integer
    End Function

    ''' <summary>
    ''' No length accompanies id; the pinned byte array is passed only as an address.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetUniqueID", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetUniqueID(<[In]> ByRef device As TouchDevice, id As Byte()) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetWheelSensitivity", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetWheelSensitivity(<[In]> ByRef device As TouchDevice) As Integer
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetWheelStatus", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetWheelStatus(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    ''' <summary>
    ''' WidthInfo holds only two UShorts and is blittable, so passed ByRef it is pinned and values
    ''' written by native code land in the caller's variable despite the In attribute.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetWidthData", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetWidthData(<[In]> ByRef device As TouchDevice, <[In]> ByRef width As WidthInfo) As Byte
    End Function

    ''' <summary>
    ''' These return UShort while the matching TouchDevice fields are signed Short, so a value above
    ''' 32767 reads as negative when held in the structure.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="GetXTotal", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetXTotal(<[In]> ByRef device As TouchDevice) As UShort
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="GetYTotal", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetYTotal(<[In]> ByRef device As TouchDevice) As UShort
    End Function

    ''' <summary>
    ''' Declared as a Sub, so no result is read from this call.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="HWReset", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub HWReset(<[In]> ByRef device As TouchDevice)
    End Sub

    ''' <summary>
    ''' Both delegates are converted to native function pointers; the caller must keep the delegate
    ''' objects referenced for as long as native code may call them, because the pointer alone does
    ''' not keep them from being garbage collected.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="InitTouch", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function InitTouch(<[In], Out> devices As TouchDevice(), count As Integer, eventCallback As TouchEventCallback, dataCallback As TouchDataCallback, <[In]> context As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Same shape as InitTouch, except that a RawDataCallback takes the place of the event
    ''' callback.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="InitTouchRawData", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function InitTouchRawData(<[In], Out> devices As TouchDevice(), count As Integer, rawCallback As RawDataCallback, dataCallback As TouchDataCallback, <[In]> context As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' OiTouchStatus is six Bytes and blittable, so ByRef it is pinned and native writes reach the
    ''' caller despite the In attribute; the setter below passes the same six bytes.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="OIGetTouchDevStatus", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function OIGetTouchDevStatus(<[In]> ByRef device As TouchDevice, <[In]> ByRef status As OiTouchStatus) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="OISetTouchDevStatus", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function OISetTouchDevStatus(<[In]> ByRef device As TouchDevice, <[In]> ByRef status As OiTouchStatus) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="ReloadKey", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ReloadKey(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SaveKey", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SaveKey(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    ''' <summary>
    ''' request is copied in only, while response is In/Out, so its CommandPacket, including the
    ''' 64-byte payload, is marshaled out to native memory and copied back after the call.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="SendCmdTouchDev", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SendCmdTouchDev(<[In]> ByRef device As TouchDevice, <[In]> ByRef request As CommandPacket, <[In], Out> ByRef response As CommandPacket) As Byte
    End Function

    ''' <summary>
    ''' data and result are bare Byte arrays with no lengths, so the native side receives only their
    ''' addresses; both are pinned because Byte is blittable.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="SendData", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SendData(<[In]> ByRef device As TouchDevice, <[In]> data As Byte(), <[In], Out> result As Byte()) As Byte
    End Function

    ''' <summary>
    ''' enable is passed as a Byte, one byte wide, whereas SetPtStatusOIMode takes a Boolean.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="SetAllEnable", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetAllEnable(<[In]> ByRef device As TouchDevice, enable As Byte) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetDejitterLevel", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetDejitterLevel(<[In]> ByRef device As TouchDevice, level As Integer) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetKey", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetKey(<[In]> ByRef device As TouchDevice, key As Byte(), length As Byte) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetMouseMode", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetMouseMode(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetMultiTouchMode", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetMultiTouchMode(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    ''' <summary>
    ''' A Boolean parameter marshals by default as a four-byte Win32 BOOL, with 0 for False and 1
    ''' for True.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="SetPtStatusOIMode", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub SetPtStatusOIMode(<[In]> ByRef device As TouchDevice, enable As Boolean)
    End Sub

    <DllImport("TouchAPI.dll", EntryPoint:="SetRbRange", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetRbRange(<[In]> ByRef device As TouchDevice, range As Integer) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetRbTime", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetRbTime(<[In]> ByRef device As TouchDevice, time As Integer) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetSignalInit", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetSignalInit(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetSingleTouchMode", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetSingleTouchMode(<[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetSmoothLevel", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetSmoothLevel(<[In]> ByRef device As TouchDevice, level As Integer) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetTouchMode", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetTouchMode(<[In]> ByRef device As TouchDevice, mode As Char) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetWheelSensitivity", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetWheelSensitivity(<[In]> ByRef device As TouchDevice, sensitivity As Integer) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="SetWidthDataEnable", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function SetWidthDataEnable(<[In]> ByRef device As TouchDevice, enable As Byte) As Byte
    End Function

    ''' <summary>
    ''' TouchHandle holds delegates, so it is not blittable and is marshaled as a copy; these
    ''' In-only calls never return changes to it, whereas TouchRegister is In/Out so native writes
    ''' to the handle come back.
    ''' </summary>
    <DllImport("TouchAPI.dll", EntryPoint:="StartTouchDev", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function StartTouchDev(<[In]> ByRef handle As TouchHandle, <[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="StopTouchDev", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function StopTouchDev(<[In]> ByRef handle As TouchHandle, <[In]> ByRef device As TouchDevice) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="TouchIsReg", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function TouchIsReg(<[In]> ByRef handle As TouchHandle) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="TouchRegister", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function TouchRegister(<[In], Out> ByRef handle As TouchHandle) As Byte
    End Function

    <DllImport("TouchAPI.dll", EntryPoint:="TouchUnRegister", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function TouchUnRegister(<[In]> ByRef handle As TouchHandle) As Byte
    End Function

    ''' <summary>
    ''' Empty constructor; every member of the class is Shared or a nested type, so no instance
    ''' state exists.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The Cdecl attribute makes the function pointer produced from this delegate use the cdecl
    ''' convention; the StringBuilder arrives as an ANSI character buffer.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function TouchStringCallback(text As StringBuilder, <[In]> code As Byte, <[In]> context As IntPtr) As Integer

    ''' <summary>
    ''' The device record arrives by reference and is marshaled into a managed TouchDevice for the
    ''' duration of the call.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function TouchDataCallback(<[In]> ByRef device As TouchDevice, <[In]> status As Byte, <[In]> context As IntPtr) As Integer

    ''' <summary>
    ''' Two UShorts, four bytes in total with no padding.
    ''' </summary>
    Public Structure WidthInfo
        Public WidthX As UShort
        Public WidthY As UShort
    End Structure

    ''' <summary>
    ''' data is a raw pointer paired with a count, so the callback must read the count entries from
    ''' it itself, for example with Marshal.PtrToStructure.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Sub TouchEventCallback(<[In]> data As IntPtr, count As Integer, <[In]> context As IntPtr)

    ''' <summary>
    ''' Four 32-bit integers in the Win32 RECT order Left, Top, Right, Bottom, 16 bytes.
    ''' </summary>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' Six single bytes laid out back to back with no padding, six bytes in total.
    ''' </summary>
    Public Structure OiTouchStatus
        Public Status1 As Byte
        Public Status2 As Byte
        Public Status3 As Byte
        Public Status4 As Byte
        Public Status5 As Byte
        Public Status6 As Byte
    End Structure

    ''' <summary>
    ''' Layout depends on the width of SensorKind; with a four-byte enum, DeviceId at offset 0 is
    ''' followed by two padding bytes so that Sensor starts at offset 4.
    ''' </summary>
    Public Structure TouchInfo
        Public DeviceId As UShort
        Public Sensor As SensorKind
        Public Code As UShort
        Public X As Integer
        Public Y As Integer
        Public Pressure As UShort
        Public Size As UShort
        Public Tracking As UShort
    End Structure

    ''' <summary>
    ''' Receives a single CommandPacket by reference on each call.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Sub RawDataCallback(<[In]> ByRef packet As CommandPacket, <[In]> context As IntPtr)

    ''' <summary>
    ''' Sequential layout puts the two-byte _length first, then three inline byte blocks: 2 + 512 +
    ''' 512 + 34 = 1060 bytes; _length is private, so only code inside the structure can set it.
    ''' </summary>
    Public Structure TouchModuleInfo
        Private _length As UShort
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public Vendor As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)>
        Public Product As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=34)>
        Public Serial As Byte()
    End Structure

    ''' <summary>
    ''' Five Shorts take 10 bytes; the delegate fields that follow marshal as pointer-aligned
    ''' function pointers, so 2 padding bytes follow Status in a 32-bit process and 6 in a 64-bit
    ''' one.
    ''' </summary>
    Public Structure TouchHandle
        Public [Type] As Short
        Public Index As Short
        Public Flags As Short
        Public Mode As Short
        Public Status As Short
        ''' <summary>
        ''' Each delegate stored here becomes a native function pointer when the handle is
        ''' marshaled, and it must stay referenced while native code can still call it.
        ''' </summary>
        Public RawDataCallback As RawDataCallback
        Public EventCallback As TouchEventCallback
        Public StringCallback As TouchStringCallback
        Public DataCallback As TouchDataCallback
        Public Context As IntPtr
    End Structure

    ''' <summary>
    ''' Layout is Command at offset 0, Flag at 2, one padding byte, Param1 at 4, Param2 at 6 and
    ''' Payload at 8, giving 72 bytes in all.
    ''' </summary>
    Public Structure CommandPacket
        Public Command As Short
        Public Flag As Byte
        Public Param1 As Short
        Public Param2 As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public Payload As Byte()
    End Structure

    ''' <summary>
    ''' Sequential layout places each field directly after the previous one, subject to alignment,
    ''' so order and types here fix the native offsets; ScreenArea is inlined as a 16-byte RECT and
    ''' Info as the 1060-byte TouchModuleInfo.
    ''' </summary>
    Public Structure TouchDevice
        Public DeviceType As DeviceKind
        Public Connection As ConnectionKind
        Public VendorId As Short
        Public ProductId As Short
        Public Revision As Short
        Public SerialNumber As UInteger
        Public MaxPoints As Short
        Public XResolution As Short
        Public YResolution As Short
        Public XTotal As Short
        Public YTotal As Short
        ''' <summary>
        ''' Key and the seven 260-byte blocks are inline fixed arrays, adding 16 + 7 × 260 = 1836
        ''' bytes of array data to the marshaled record.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)>
        Public Key As Byte()
        Public DejitterLevel As Short
        Public SmoothLevel As Short
        Public RbRange As Short
        Public ScreenArea As RECT
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=260)>
        Public ModulePath As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=260)>
        Public Description As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=260)>
        Public FirmwareVersion As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=260)>
        Public Manufacturer As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=260)>
        Public RawBuffer1 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=260)>
        Public RawBuffer2 As Byte()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=260)>
        Public RawBuffer3 As Byte()
        ''' <summary>
        ''' TouchMode is one byte, while the two Booleans that follow each marshal as four-byte
        ''' BOOLs aligned to four bytes, so padding can fall between TouchMode and IsRegistered.
        ''' </summary>
        Public TouchMode As Byte
        Public IsRegistered As Boolean
        Public IsEnabled As Boolean
        Public Info As TouchModuleInfo
    End Structure

    ''' <summary>
    ''' Two 32-bit integers, eight bytes.
    ''' </summary>
    Public Structure Dimensions
        Public Width As Integer
        Public Height As Integer
    End Structure
End Class
