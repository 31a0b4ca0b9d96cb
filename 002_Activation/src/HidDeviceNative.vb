Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

''' <summary>
''' Talks to a USB HID hardware key and uses it to check device authenticity and to store a license
''' number in the key's memory. SetupAPI enumeration finds HID interfaces whose vendor and product
''' ids match one fixed pair. Each low-level command opens the device, sends a feature report with
''' report ID 2 whose byte 1 is an opcode, reads back feature report 1 and closes the handle. The
''' public wrappers hold a named semaphore around each command so every caller using that name waits
''' its turn. A software TEA-style block cipher, built on 32-bit arithmetic emulated in Long,
''' produces text that is compared with the key's own encryption of the same input.
''' IsDeviceAuthentic must run before the license calls because it fills the device path they use.
''' </summary>
Module HidDeviceNative

    ''' <summary>
    ''' Carry bit passed from one Byte_Move_Left or Byte_Move_Right call to the next;
    ''' RotateLeftBytes and RotateRightBytes zero it at the start of every one-bit pass, so each
    ''' pass starts from a known carry.
    ''' </summary>
    Private rotateCarry As Long
    ''' <summary>
    ''' Path of the first matching device, set by IsDeviceAuthentic and read by WriteLicenseText and
    ''' ReadLicenseText; until IsDeviceAuthentic has run it is Nothing, and OpenDevice then opens
    ''' the first matching device.
    ''' </summary>
    Private currentDevicePath As String

    ''' <summary>
    ''' Several overloads bind the same kernel32 copy routine so the marshaller can pass a byte
    ''' array, a ByRef Integer's address, an ANSI string or a StringBuilder buffer as either end;
    ''' copying 4 bytes between an Integer and a Byte(3) moves its little-endian image.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Ansi)>
    Public Sub RtlMoveMemory(ByVal Destination() As Byte, ByRef Source As Integer, ByVal Length As Integer)
    End Sub
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Ansi)>
    Public Sub RtlMoveMemory(ByRef Destination As Integer, ByVal Source() As Byte, ByVal Length As Integer)
    End Sub
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Ansi)>
    Private Sub RtlMoveMemory(ByVal Destination() As Byte, ByVal Source() As Byte, ByVal Length As Integer)
    End Sub
    ''' <summary>
    ''' With CharSet.Ansi the String is marshalled as a null-terminated ANSI buffer, so copying
    ''' lstrlenA + 1 bytes also copies the terminating zero.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Ansi)>
    Private Sub RtlMoveMemory(ByVal Destination() As Byte, ByVal Source As String, ByVal Length As Integer)
    End Sub
    ''' <summary>
    ''' The StringBuilder is marshalled as a native ANSI buffer that is converted back to a string
    ''' after the call, so the copied bytes become characters and the text ends at the first zero
    ''' byte.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory", CharSet:=CharSet.Ansi)>
    Private Sub RtlMoveMemory(ByVal Destination As System.Text.StringBuilder, ByVal Source() As Byte, ByVal Length As Integer)
    End Sub

#Region "HID函数"

    ''' <summary>
    ''' Device handles and preparsed-data pointers are held in Integer here and are passed straight
    ''' through to HID.dll.
    ''' </summary>
    <DllImport("HID.dll", EntryPoint:="HidD_GetAttributes", CharSet:=CharSet.Ansi)>
    Private Function HidD_GetAttributes(ByVal HidDeviceObject As Integer, ByRef Attributes As DeviceAttributes) As Boolean
    End Function
    <DllImport("HID.dll", EntryPoint:="HidD_GetHidGuid", CharSet:=CharSet.Ansi)>
    Private Function HidD_GetHidGuid(ByRef HidGuid As DeviceGuid) As Integer
    End Function
    <DllImport("HID.dll", EntryPoint:="HidD_GetPreparsedData", CharSet:=CharSet.Ansi)>
    Private Function HidD_GetPreparsedData(ByVal HidDeviceObject As Integer, ByRef PreparsedData As Integer) As Boolean
    End Function
    <DllImport("HID.dll", EntryPoint:="HidP_GetCaps", CharSet:=CharSet.Ansi)>
    Private Function HidP_GetCaps(ByVal PreparsedData As Integer, ByRef Capabilities As HidCapabilities) As Integer
    End Function
    <DllImport("HID.dll", EntryPoint:="HidD_FreePreparsedData", CharSet:=CharSet.Ansi)>
    Private Function HidD_FreePreparsedData(ByVal PreparsedData As Integer) As Boolean
    End Function
    ''' <summary>
    ''' SetFeature and GetFeature exchange whole feature reports; the buffer's first byte is the
    ''' report ID, and HidWrite and HidRead set it to 2 and 1.
    ''' </summary>
    <DllImport("HID.dll", EntryPoint:="HidD_SetFeature", CharSet:=CharSet.Ansi)>
    Private Function HidD_SetFeature(ByVal HidDeviceObject As Integer, ByVal ReportBuffer() As Byte, ByVal ReportBufferLength As Integer) As Boolean
    End Function
    <DllImport("HID.dll", EntryPoint:="HidD_GetFeature", CharSet:=CharSet.Ansi)>
    Private Function HidD_GetFeature(ByVal HidDeviceObject As Integer, ByVal ReportBuffer() As Byte, ByVal ReportBufferLength As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Flags passed by the finders are 18, the sum of DIGCF_PRESENT (0x2) and DIGCF_DEVICEINTERFACE
    ''' (0x10), so only present devices exposing the HID interface class are listed.
    ''' </summary>
    <DllImport("SetupApi.dll", EntryPoint:="SetupDiGetClassDevsA", CharSet:=CharSet.Ansi)>
    Private Function SetupDiGetClassDevs(ByRef ClassGuid As DeviceGuid, ByVal Enumerator As Integer, ByVal HwndParent As Integer, ByVal Flags As Integer) As Integer
    End Function
    <DllImport("SetupApi.dll", EntryPoint:="SetupDiDestroyDeviceInfoList", CharSet:=CharSet.Ansi)>
    Private Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Each SetupAPI interface call has two overloads so FindDevice32 and FindDevice64 can pass
    ''' interface data laid out for their pointer size.
    ''' </summary>
    <DllImport("SetupApi.dll", EntryPoint:="SetupDiGetDeviceInterfaceDetailA", CharSet:=CharSet.Ansi)>
    Private Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As Integer, ByRef DeviceInterfaceData As PackedDeviceInterfaceInfo, ByRef DeviceInterfaceDetailData As DeviceInterfaceDetail, ByVal DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, ByVal DeviceInfoData As Integer) As Boolean
    End Function
    <DllImport("SetupApi.dll", EntryPoint:="SetupDiEnumDeviceInterfaces", CharSet:=CharSet.Ansi)>
    Private Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As Integer, ByVal DeviceInfoData As Integer, ByRef InterfaceClassGuid As DeviceGuid, ByVal MemberIndex As Integer, ByRef DeviceInterfaceData As PackedDeviceInterfaceInfo) As Boolean
    End Function
    <DllImport("SetupApi.dll", EntryPoint:="SetupDiGetDeviceInterfaceDetailA", CharSet:=CharSet.Ansi)>
    Private Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As Integer, ByRef DeviceInterfaceData As DeviceInterfaceInfo, ByRef DeviceInterfaceDetailData As DeviceInterfaceDetail, ByVal DeviceInterfaceDetailDataSize As Integer, ByRef RequiredSize As Integer, ByVal DeviceInfoData As Integer) As Boolean
    End Function
    <DllImport("SetupApi.dll", EntryPoint:="SetupDiEnumDeviceInterfaces", CharSet:=CharSet.Ansi)>
    Private Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As Integer, ByVal DeviceInfoData As Integer, ByRef InterfaceClassGuid As DeviceGuid, ByVal MemberIndex As Integer, ByRef DeviceInterfaceData As DeviceInterfaceInfo) As Boolean
    End Function

    ''' <summary>
    ''' Returns an Integer handle; -1 is INVALID_HANDLE_VALUE, the value every caller in this module
    ''' tests for.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateFileA", CharSet:=CharSet.Ansi)>
    Private Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    End Function
    <DllImport("kernel32.dll", EntryPoint:="CloseHandle", CharSet:=CharSet.Ansi)>
    Private Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function
    <DllImport("kernel32.dll", EntryPoint:="GetLastError", CharSet:=CharSet.Ansi)>
    Private Function GetLastError() As Integer
    End Function
    <DllImport("kernel32.dll", EntryPoint:="lstrcpyA", CharSet:=CharSet.Ansi)>
    Private Function lstrcpy(ByVal lpString1 As String, ByRef lpString2 As Byte) As Integer
    End Function
    ''' <summary>
    ''' A named semaphore with initial and maximum count 1 behaves as a mutex shared by every
    ''' process that opens the same name; each wrapper creates or opens it, waits, runs one command,
    ''' releases and closes.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateSemaphoreA", CharSet:=CharSet.Ansi)>
    Private Function CreateSemaphore(ByVal lpSemaphoreAttributes As Integer, ByVal lInitialCount As Integer, ByVal lMaximumCount As Integer, ByVal lpName As String) As Integer
    End Function
    <DllImport("kernel32.dll", EntryPoint:="WaitForSingleObject", CharSet:=CharSet.Ansi)>
    Private Function WaitForSingleObject(ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    End Function
    <DllImport("kernel32.dll", EntryPoint:="ReleaseSemaphore", CharSet:=CharSet.Ansi)>
    Private Function ReleaseSemaphore(ByVal hSemaphore As Integer, ByVal lReleaseCount As Integer, ByRef lpPreviousCount As Integer) As Integer
    End Function
    <DllImport("kernel32.dll", EntryPoint:="lstrlenA", CharSet:=CharSet.Ansi)>
    Public Function lstrlenA(ByVal lpString As String) As Integer
    End Function

    ''' <summary>
    ''' These strings are decoded once when the module is initialised; MarkerText is written at
    ''' address 0 of device memory and compared there, and the password halves are fed to
    ''' BuildPassword.
    ''' </summary>
    Private ReadOnly MarkerText As String = StringDecoder.GetString(-2143504001)
    Private ReadOnly SpareText1 As String = StringDecoder.GetString(-2143504110)
    Private ReadOnly SpareText2 As String = StringDecoder.GetString(-2143504099)
    ''' <summary>
    ''' Write passwords authorise WriteBlock commands in WriteLicenseText; the read pair authorises
    ''' ReadBlock commands in the reading paths.
    ''' </summary>
    Private ReadOnly WritePasswordHigh As String = StringDecoder.GetString(-2143504084)
    Private ReadOnly WritePasswordLow As String = StringDecoder.GetString(-2143504065)
    Private ReadOnly ReadPasswordHigh As String = StringDecoder.GetString(-2143503666)
    Private ReadOnly ReadPasswordLow As String = StringDecoder.GetString(-2143503655)
    ''' <summary>
    ''' Hex key text for EncryptText and DecryptText; hooteaStrToLng turns its first 32 characters
    ''' into the four 32-bit key words.
    ''' </summary>
    Private ReadOnly TextCipherKey As String = StringDecoder.GetString(-2143503640)
    Private ReadOnly LicensePrefix As String = StringDecoder.GetString(-2143503725)
    ''' <summary>
    ''' Device memory layout used by the license code: marker from address 0, random filler up to
    ''' address 31, a one-byte length at 31 and the encrypted license text from 32.
    ''' </summary>
    Private ReadOnly LicenseAddress As Short = 31

#End Region

#Region "HooTEAHoo算法函数"

    ''' <summary>
    ''' Parses a digit string into an Integer, most significant character first; every caller in
    ''' this module passes a two-character slice, so the result stays in 0..255.
    ''' </summary>
    Private Function Hex_To_Long(ByVal Hex As String) As Integer
        Hex = UCase(Hex)
        Dim X, i, j, l, V As Integer
        ' Lookup string whose first 16 characters define the digit values: a character's value is
        ' its zero-based position there.
        Dim t As String = StringDecoder.GetString(-2143503701)
        V = 1
        j = 0
        ' Walks from the last character to the first while V tracks the place weight 1, 16, 256
        ' and so on; two characters at positions a and b of t give a * 16 + b.
        For i = Hex.Length To 1 Step -1
            Dim k As String = Mid(Hex, i, 1)
            l = 0
            ' The scan does not stop at a match, and a character absent from t leaves l at 0, so
            ' unknown characters count as zero.
            For X = 1 To 16
                If k = Mid(t, X, 1) Then
                    l = X - 1
                End If
            Next
            j = j + l * V
            ' After the eighth character V would reach 16 to the 8th, which does not fit in an
            ' Integer, so inputs of eight or more characters end in an OverflowException.
            V = V * 16
        Next
        Hex_To_Long = j
    End Function

    ''' <summary>
    ''' Adds two signed 32-bit values held in Long and wraps the sum to 32 bits; for example
    ''' CLng_Add_(&amp;H7FFFFFFF, 1) gives -2147483648.
    ''' </summary>
    Private Function CLng_Add_(ByVal l As Long, ByVal J As Long) As Long
        Dim resultL As Long
        ' The unsuffixed literal &H80000000 is an Integer (-2147483648) widened to Long, so this
        ' mask keeps bits 31 to 63; for inputs in Int32 range it is either 0 or -2147483648.
        Dim lngByteA As Long = l And &H80000000
        Dim lngByteB As Long = J And &H80000000
        Dim lngBit30A As Long = l And &H40000000
        Dim lngBit30B As Long = J And &H40000000
        ' Adding only the low 30 bits keeps the partial sum below 2^31, so bits 30 and 31 can be
        ' rebuilt by hand without the Long ever leaving 32-bit range.
        resultL = (l And &H3FFFFFFF) + (J And &H3FFFFFFF)
        ' Both bit 30s set carry into bit 31; one set puts bit 30 in the result unless the low sum
        ' already reached it, in which case that carries into bit 31. The sign bits are then XORed
        ' in, which is addition modulo 2^32.
        If (lngBit30A And lngBit30B) <> 0 Then
            resultL = resultL Xor &H80000000 Xor lngByteA Xor lngByteB
        ElseIf (lngBit30A Or lngBit30B) <> 0 Then
            If (resultL And &H40000000) <> 0 Then
                resultL = resultL Xor &HC0000000 Xor lngByteA Xor lngByteB
            Else
                resultL = resultL Xor &H40000000 Xor lngByteA Xor lngByteB
            End If
        Else
            resultL = resultL Xor lngByteA Xor lngByteB
        End If
        CLng_Add_ = resultL
    End Function

    ''' <summary>
    ''' Subtracts two signed 32-bit values and wraps the difference to 32 bits, working in Double so
    ''' that intermediate values up to 2^32 stay exact; CLng_Sub_(-2147483648, 1) gives 2147483647.
    ''' </summary>
    Private Function CLng_Sub_(ByVal l As Long, ByVal J As Long) As Long
        Dim lngByteA As Long = l And &H80000000
        Dim resultL, lowA, lowB As Double
        Dim result As Long
        Dim lngByteB As Long = J And &H80000000
        ' Masking with &H7FFFFFFF keeps bits 0 to 30, which for a negative input in Int32 range is
        ' the value plus 2^31.
        lowA = l And &H7FFFFFFF
        lowB = J And &H7FFFFFFF
        If lngByteA <> 0 Then
            If lngByteB <> 0 Then
                resultL = lowA - lowB
            Else
                ' A negative minuend and non-negative subtrahend: adding 2^31 back turns the
                ' masked value into l read as an unsigned 32-bit number, so the difference lands
                ' in 0..2^32-1 and the range checks below fold it.
                lowA = lowA + 2147483648.0
                resultL = lowA - lowB
            End If
        ElseIf lngByteB <> 0 Then
            ' A non-negative minuend and negative subtrahend: subtracting the full signed J gives
            ' l - J directly, up to 2^32 - 1, and the range checks below fold it.
            lowB = J
            resultL = lowA - lowB
        Else
            resultL = lowA - lowB
        End If
        ' Folds the raw difference into signed 32-bit range: below zero it is rebuilt from its low
        ' 31 bits plus a sign-extended bit 31, and above 2147483647 it drops by 2^32. The And with
        ' &HFFFFFFFF, an Integer -1 widened to Long, leaves the value unchanged.
        If resultL < 0 Then
            result = (CLng(2147483648.0 + resultL) Or &H80000000) And &HFFFFFFFF
        ElseIf resultL > 2147483647.0 Then
            result = (CLng(resultL - 2147483648.0) Or &H80000000) And &HFFFFFFFF
        Else
            result = CLng(resultL) And &HFFFFFFFF
        End If
        CLng_Sub_ = result
    End Function

    ''' <summary>
    ''' Shifts a signed 32-bit value left by J Mod 32 bits one bit at a time, discarding bit 31 and
    ''' moving bit 30 into the sign; CLng_ShL_(&amp;H40000000, 1) gives -2147483648.
    ''' </summary>
    Private Function CLng_ShL_(ByVal l As Long, ByVal J As Integer) As Long
        Dim ii As Integer
        J = J Mod 32
        CLng_ShL_ = l
        If J = 0 Then
            Exit Function
        Else
            For ii = 1 To J
                Dim lngLoPart As Long
                ' Bit 30 is saved before the doubling because the And with &H3FFFFFFF drops it; if
                ' set it becomes the new sign bit.
                lngLoPart = CLng_ShL_ And &H40000000
                CLng_ShL_ = (CLng_ShL_ And &H3FFFFFFF) * 2
                If (lngLoPart And &H40000000) <> 0 Then
                    CLng_ShL_ = CLng_ShL_ Or &H80000000
                End If
            Next ii
        End If
    End Function

    ''' <summary>
    ''' Logical right shift of a 32-bit value by J Mod 32 bits: zeros enter from the top, so
    ''' CLng_ShR_(-1, 5) gives &amp;H07FFFFFF.
    ''' </summary>
    Private Function CLng_ShR_(ByVal l As Long, ByVal J As Integer) As Long
        Dim ii As Integer
        CLng_ShR_ = l
        J = J Mod 32
        If J = 0 Then
            Exit Function
        Else
            For ii = 1 To J
                Dim lngHiPart As Long
                ' On the first step a set sign bit is moved to bit 30 after halving the low 31
                ' bits; the value is then non-negative, so later steps are plain halving.
                lngHiPart = CLng_ShR_ And &H80000000
                CLng_ShR_ = (CLng_ShR_ And &H7FFFFFFF) \ 2
                If lngHiPart <> 0 Then
                    CLng_ShR_ = CLng_ShR_ Or &H40000000
                End If
            Next ii
        End If
    End Function

    ''' <summary>
    ''' Shifts a byte left by one, inserting bit 0 of rotateCarry at the bottom and storing the old
    ''' top bit, as 0 or 1, back in rotateCarry; &amp;H81 with carry 0 gives &amp;H02 and carry 1.
    ''' </summary>
    Private Function Byte_Move_Left(ByVal Dat As Byte) As Byte
        Dim b As Byte = Dat
        Dim bln01, bln80 As Byte
        ' Only bit 0 of the shared carry is used, so the 0-or-1 value left by the previous call
        ' feeds straight in.
        bln01 = CByte(rotateCarry And 1L)
        bln80 = CByte((b And 128) \ 128)
        Dim result As Byte = CByte((b And 127) * 2 Or bln01)
        bln01 = bln80
        rotateCarry = bln80
        Byte_Move_Left = result
    End Function

    ''' <summary>
    ''' Shifts a byte right by one, inserting bit 7 of rotateCarry at the top and storing the old
    ''' low bit, as 0 or 128, back in rotateCarry; &amp;H81 with carry 0 gives &amp;H40 and carry
    ''' 128.
    ''' </summary>
    Private Function Byte_Move_Right(ByVal Dat As Byte) As Byte
        Dim b As Byte = Dat
        Dim bln01, bln80 As Byte
        ' Only bit 7 of the carry is used, matching the 0-or-128 value that the previous call
        ' stores.
        bln80 = CByte(rotateCarry And 128L)
        bln01 = CByte((b And 1) * 128)
        Dim result As Byte = CByte(b \ 2 Or bln80)
        bln80 = bln01
        rotateCarry = bln01
        Byte_Move_Right = result
    End Function

    ''' <summary>
    ''' Rotates a 32-bit value left by n bits through its four little-endian bytes;
    ''' RotateLeftBytes(1, 8) gives 256 and RotateLeftBytes(&amp;H80000000, 1) gives 1, and the
    ''' hootea helpers use shifts of 8k to put byte k in place.
    ''' </summary>
    Public Function RotateLeftBytes(ByVal Dat As Integer, ByVal n As Integer) As Integer
        Dim i, j As Integer
        Dim pbt() As Byte
        Dim l As Integer = Dat
        pbt = New Byte(3) {}
        ' The ByRef Integer overload copies the value's in-memory bytes, so pbt(0) is the least
        ' significant byte.
        RtlMoveMemory(pbt, l, 4)
        For i = 1 To n
            ' The carry is reset on each pass so no stale bit from a previous rotation enters byte
            ' 0.
            rotateCarry = 0
            ' A discarded call with the top byte loads its high bit into rotateCarry, so bit 31
            ' wraps round into bit 0 when byte 0 is shifted next.
            Byte_Move_Left(pbt(3))
            For j = 0 To 3
                pbt(j) = Byte_Move_Left(pbt(j))
            Next j
        Next i
        ' Rebuilds the Integer from the rotated bytes with the same little-endian layout they were
        ' read in.
        RtlMoveMemory(l, pbt, 4)
        RotateLeftBytes = l
    End Function

    ''' <summary>
    ''' Rotates a 32-bit value right by n bits; hooteaAsByte calls it with 8k and masks with 255 to
    ''' pull byte k out of a word.
    ''' </summary>
    Public Function RotateRightBytes(ByVal Dat As Integer, ByVal n As Integer) As Integer
        Dim i, j As Integer
        Dim pbt() As Byte
        Dim l As Integer = Dat
        pbt = New Byte(3) {}
        RtlMoveMemory(pbt, l, 4)
        For i = 1 To n
            rotateCarry = 0
            ' Priming with byte 0 stores its low bit as 128, so the lowest bit wraps into bit 31
            ' while bytes are shifted from the top down.
            Byte_Move_Right(pbt(0))
            For j = 3 To 0 Step -1
                pbt(j) = Byte_Move_Right(pbt(j))
            Next
        Next i
        RtlMoveMemory(l, pbt, 4)
        RotateRightBytes = l
    End Function

    ''' <summary>
    ''' Encrypts the 64-bit block in v(0) and v(1) in place with the four 32-bit key words, running
    ''' 32 TEA-style rounds on wrapped 32-bit arithmetic; hooteaDecode reverses it with the same
    ''' key.
    ''' </summary>
    Private Sub hooteaEncode(ByVal v() As Long, ByVal key() As Long)
        Const Delta As Long = &H9E3779B9
        Dim T As Long
        Dim V0 As Long = v(0)
        Dim V1 As Long = v(1)
        Dim t2, t3 As Long
        Dim Sum As Long = 0
        Dim J As Integer
        Dim k0 As Long = key(0)
        Dim k1 As Long = key(1)
        Dim k2 As Long = key(2)
        Dim k3 As Long = key(3)
        For J = 1 To 32
            ' The round sum grows by the constant each round, so after 32 rounds it equals the
            ' constant shifted left 5 with 32-bit wrap, the value hooteaDecode starts from.
            Sum = CLng_Add_(Sum, Delta)
            Dim t4 As Long = CLng_Add_(CLng_ShL_(V1, 4), k0)
            t3 = CLng_Add_(V1, Sum)
            T = CLng_ShR_(V1, 5)
            T = CLng_Add_(T, k1)
            t2 = t4 Xor t3
            t2 = t2 Xor T
            ' First half-round: v0 gains ((v1 << 4) + k0) xor (v1 + sum) xor ((v1 >>> 5) + k1).
            ' XOR of sign-extended Longs stays sign-extended, so values remain in Int32 range.
            V0 = CLng_Add_(V0, t2)
            Dim t5 As Long = CLng_Add_(CLng_ShL_(V0, 4), k2)
            t3 = CLng_Add_(V0, Sum)
            T = CLng_ShR_(V0, 5)
            T = CLng_Add_(T, k3)
            t2 = t5 Xor t3 Xor T
            ' Second half-round: v1 gains the same mix of the new v0 using k2 and k3, so each
            ' round depends on the other word's latest value.
            V1 = CLng_Add_(V1, t2)
        Next J
        v(0) = V0
        v(1) = V1
    End Sub

    ''' <summary>
    ''' Decrypts a block made by hooteaEncode with the same key, undoing the half-rounds in reverse
    ''' order by wrapped subtraction.
    ''' </summary>
    Private Sub hooteaDecode(ByVal v() As Long, ByVal key() As Long)
        Const Delta As Long = &H9E3779B9
        Dim T As Long
        Dim V0 As Long = v(0)
        Dim V1 As Long = v(1)
        Dim Sum, t2, t3 As Long
        Dim J As Integer
        Dim k0 As Long = key(0)
        Dim k1 As Long = key(1)
        Dim k2 As Long = key(2)
        Dim k3 As Long = key(3)
        ' Starting from the constant shifted left 5 with 32-bit wrap reproduces the sum that 32
        ' encode rounds reach, so the first decode round lines up with the last encode round.
        Sum = CLng_ShL_(Delta, 5)
        For J = 1 To 32
            Dim t4 As Long = CLng_Add_(CLng_ShL_(V0, 4), k2)
            t3 = CLng_Add_(V0, Sum)
            T = CLng_ShR_(V0, 5)
            T = CLng_Add_(T, k3)
            t2 = t4 Xor t3 Xor T
            V1 = CLng_Sub_(V1, t2)
            Dim t5 As Long = CLng_Add_(CLng_ShL_(V1, 4), k0)
            t3 = CLng_Add_(V1, Sum)
            T = CLng_ShR_(V1, 5)
            T = CLng_Add_(T, k1)
            t2 = t5 Xor t3 Xor T
            V0 = CLng_Sub_(V0, t2)
            ' The sum steps back by the constant after both halves, mirroring the increment at the
            ' start of each encode round.
            Sum = CLng_Sub_(Sum, Delta)
        Next J
        v(0) = V0
        v(1) = V1
    End Sub

    ''' <summary>
    ''' Packs bytes 0 to 3 into v(0) and 4 to 7 into v(1), little-endian; bytes 01 02 03 04 give
    ''' v(0) = &amp;H04030201.
    ''' </summary>
    Private Sub hooteaAsLng(ByVal v() As Long, ByVal b() As Byte)
        Dim k As Integer
        v(0) = 0
        v(1) = 0
        For k = 0 To 3
            ' Each byte is rotated to bit position 8k and ORed in; because both words were zeroed
            ' first, every byte lands in empty bits.
            v(0) = RotateLeftBytes(b(k), k * 8) Or v(0)
            v(1) = RotateLeftBytes(b(k + 4), k * 8) Or v(1)
        Next k
    End Sub

    ''' <summary>
    ''' Unpacks v(0) into bytes 0 to 3 and v(1) into bytes 4 to 7, the inverse of hooteaAsLng.
    ''' </summary>
    Private Sub hooteaAsByte(ByVal v() As Long, ByVal b() As Byte)
        Dim k As Integer
        For k = 0 To 3
            ' CInt requires the word to be in Int32 range, which the 32-bit helpers keep; rotating
            ' right by 8k brings byte k to the bottom before the mask.
            b(k) = CByte(RotateRightBytes(CInt(v(0)), k * 8) And 255)
            b(k + 4) = CByte(RotateRightBytes(CInt(v(1)), k * 8) And 255)
        Next k
    End Sub

    ''' <summary>
    ''' Turns a hex-style key string into four 32-bit key words: each two-character pair becomes a
    ''' byte and each group of four bytes forms one little-endian word.
    ''' </summary>
    Private Sub hooteaStrToLng(ByVal s As String, ByVal key() As Long)
        Dim i As Integer
        Dim ss As String
        Dim tmp(16) As Long
        Dim j As Integer = Len(s)
        Dim k As Integer = 0
        Dim L As Integer = j
        ' tmp holds 17 entries, so at most 34 characters are accepted; a shorter string leaves its
        ' missing bytes at zero, and more than 34 characters run past the array.
        For i = 1 To L Step 2
            ss = Mid(s, i, 2)
            tmp(k) = Hex_To_Long(ss)
            k = k + 1
        Next
        For i = 0 To 3
            key(i) = 0
        Next
        ' Word i takes bytes 4i to 4i+3, lowest first, so a key string starting with the pairs 01
        ' 02 03 04 makes key(0) = &H04030201.
        For i = 0 To 3
            key(0) = RotateLeftBytes(CInt(tmp(i)), i * 8) Or key(0)
            key(1) = RotateLeftBytes(CInt(tmp(i + 4)), i * 8) Or key(1)
            key(2) = RotateLeftBytes(CInt(tmp(i + 4 + 4)), i * 8) Or key(2)
            key(3) = RotateLeftBytes(CInt(tmp(i + 4 + 4 + 4)), i * 8) Or key(3)
        Next
    End Sub

    ''' <summary>
    ''' Encrypts the first eight bytes of Buffer with the key parsed from CpuID and writes the
    ''' ciphertext into Key; the array named Key is the output.
    ''' </summary>
    Public Sub EncryptBuffer(ByVal Buffer() As Byte, ByVal Key() As Byte, ByVal CpuID As String)
        Dim lv1() As Long = New Long(2) {}
        Dim lv0() As Long = New Long(4) {}
        hooteaStrToLng(CpuID, lv0)
        hooteaAsLng(lv1, Buffer)
        hooteaEncode(lv1, lv0)
        ' Only the first eight bytes of Key are written; callers pass nine-byte arrays and ignore
        ' the last one.
        hooteaAsByte(lv1, Key)
    End Sub

    ''' <summary>
    ''' Decrypts the first eight bytes of Buffer into Key with the key parsed from CpuID, the
    ''' inverse of EncryptBuffer when given the same key text.
    ''' </summary>
    Public Sub DecryptBuffer(ByVal Buffer() As Byte, ByVal Key() As Byte, ByVal CpuID As String)
        Dim lv1() As Long = New Long(2) {}
        Dim lv0() As Long = New Long(4) {}
        hooteaStrToLng(CpuID, lv0)
        hooteaAsLng(lv1, Buffer)
        hooteaDecode(lv1, lv0)
        hooteaAsByte(lv1, Key)
    End Sub

    ''' <summary>
    ''' Encrypts a string in 8-byte blocks and returns the bytes formatted with a decoded format
    ''' string; the result depends only on the text and key, so CompareEncryption can compare it
    ''' with ReadStoredString's output from the device.
    ''' </summary>
    Public Function EncryptText(ByVal plaintext As String, ByVal CpuID As String) As String
        Dim size, T1, O As Integer
        Dim pText(), Key0() As Byte
        Dim L As Integer
        Dim Buf(8) As Byte
        Dim Key(8) As Byte
        ' Counts the ANSI bytes plus the terminating zero, so the terminator is part of the data
        ' that gets encrypted.
        L = lstrlenA(plaintext) + 1
        ' O is at least 8 so even a short string fills one block; a 3-byte string gives L = 4 and
        ' O = 8, with bytes 4 to 7 left zero.
        If L < 8 Then
            O = 8
        Else
            O = L
        End If
        pText = New Byte(O) {}
        Key0 = New Byte(O) {}
        RtlMoveMemory(pText, plaintext, L)
        pText.CopyTo(Key0, 0)
        ' Only whole 8-byte blocks are encrypted; with O = 11 the loop covers bytes 0 to 7 and
        ' bytes 8 to 10 come through from the plaintext copy made just above.
        For T1 = 0 To O - 8 Step 8
            For size = 0 To 7
                Buf(size) = pText(size + T1)
            Next
            EncryptBuffer(Buf, Key, CpuID)
            For size = 0 To 7
                Key0(size + T1) = Key(size)
            Next
        Next
        EncryptText = String.Empty
        ' Formats exactly O bytes; the extra element that New Byte(O) allocates is never output.
        For T1 = 0 To O - 1
            EncryptText = EncryptText & Key0(T1).ToString(StringDecoder.GetString(-2143503806))
        Next
    End Function

    ''' <summary>
    ''' Parses the text produced by EncryptText back into bytes, decrypts every whole 8-byte block
    ''' with the key text and returns the bytes as an ANSI string.
    ''' </summary>
    Public Function DecryptText(ByVal ciphertext As String, ByVal CpuID As String) As String
        Dim TT1, T2, O As Integer
        Dim pText(), Key0() As Byte
        Dim Buf(8) As Byte
        Dim Key(8) As Byte
        Dim L As Integer = ciphertext.Length
        If L < 16 Then
            O = 16
        End If
        ' O is half the input length, the byte count of the formatted text.
        O = CInt(L / 2)
        pText = New Byte(O) {}
        Key0 = New Byte(O) {}
        TT1 = 0
        Dim ss As String
        ' Each pair of characters becomes one byte through Hex_To_Long.
        For T2 = 1 To L Step 2
            ss = ciphertext.Substring(T2 - 1, 2)
            pText(TT1) = CByte(Hex_To_Long(ss))
            TT1 = TT1 + 1
        Next
        pText.CopyTo(Key0, 0)
        ' Like EncryptText, only whole blocks are processed and a trailing partial block is copied
        ' as it stands.
        For T2 = 0 To O - 8 Step 8
            For TT1 = 0 To 7
                Buf(TT1) = pText(TT1 + T2)
            Next
            DecryptBuffer(Buf, Key, CpuID)
            For TT1 = 0 To 7
                Key0(TT1 + T2) = Key(TT1)
            Next
        Next
        Dim wkres As System.Text.StringBuilder
        wkres = New System.Text.StringBuilder(String.Empty, O)
        ' The decrypted bytes are copied into the marshalled buffer, so the returned string ends
        ' at the first zero byte, which is the terminator EncryptText included.
        RtlMoveMemory(wkres, Key0, O)
        Return wkres.ToString
    End Function

    ''' <summary>
    ''' Parses pairs of characters into bytes in Dest and returns the byte count, half the input
    ''' length; Dest gets one extra element beyond that count.
    ''' </summary>
    Private Function Str_To_ByteArray(ByVal a As String, ByRef Dest() As Byte) As Long
        Dim L As Integer = Len(a)
        Dim n As Long
        If L < 16 Then
            n = 16
        End If
        n = CLng(L / 2)
        Dest = New Byte(CInt(n)) {}
        Dim k As Integer
        Dim ss As String
        Dim J As Integer = 0
        For k = 1 To L Step 2
            ss = Mid(a, k, 2)
            Dest(J) = CByte(Hex_To_Long(ss))
            J = J + 1
        Next
        Str_To_ByteArray = n
    End Function

#End Region

#Region "Device"

    ''' <summary>
    ''' Reads the device's feature report 1 and copies its first nLen bytes into pBuffer; returns
    ''' False when preparsed data, capabilities or GetFeature fail.
    ''' </summary>
    Private Function HidRead(ByVal hDevice As Integer, ByRef pBuffer() As Byte, ByVal nLen As Short) As Boolean
        Dim i As Short
        Dim ok As Boolean
        Dim report(512) As Byte
        Dim readOk As Boolean
        Dim preparsedData As Integer = 0
        Dim result As Boolean = False
        Dim caps As HidCapabilities
        ' Preparsed data is only needed to learn the feature report length; it is freed on both
        ' branches once obtained.
        If HidD_GetPreparsedData(hDevice, preparsedData) Then
            If HidP_GetCaps(preparsedData, caps) = 0 Then
                HidD_FreePreparsedData(preparsedData)
            Else
                ok = True
                ' Byte 0 is the report ID that GetFeature asks for, and the request length comes
                ' from the capabilities.
                report(0) = 1
                readOk = HidD_GetFeature(hDevice, report, caps.FeatureReportByteLength)
                If readOk Then
                    ' Copies from index 0 of the returned report, so callers see the report's
                    ' first byte as readBuffer(0), the status byte most commands check.
                    For i = 0 To CShort(nLen - 1)
                        pBuffer(i) = report(i)
                    Next
                End If
                ok = ok And readOk
                HidD_FreePreparsedData(preparsedData)
                result = ok
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Sends pBuffer(1..nLen) as feature report 2; index 0 of the caller's array is ignored because
    ''' that slot holds the report ID.
    ''' </summary>
    Private Function HidWrite(ByVal hDevice As Integer, ByRef pBuffer() As Byte, ByVal nLen As Short) As Boolean
        Dim i As Short
        Dim ok As Boolean
        Dim report(512) As Byte
        Dim preparsedData As Integer = 0
        Dim result As Boolean = False
        Dim writeOk As Boolean
        Dim caps As HidCapabilities
        If HidD_GetPreparsedData(hDevice, preparsedData) Then
            If HidP_GetCaps(preparsedData, caps) = 0 Then
                HidD_FreePreparsedData(preparsedData)
            Else
                ok = True
                ' Report ID 2 goes in byte 0; command builders leave their own byte 0 unused and
                ' put the opcode in byte 1.
                report(0) = 2
                ' nLen counts bytes after the ID, so a 13-byte command copies pBuffer(1) to
                ' pBuffer(13); report has 513 slots, which covers any nLen used here.
                For i = 0 To CShort(nLen - 1)
                    report(i + 1) = pBuffer(i + 1)
                Next
                ' Sends the full feature report length from the capabilities, so bytes beyond nLen
                ' go out as zero.
                writeOk = HidD_SetFeature(hDevice, report, caps.FeatureReportByteLength)
                ok = ok And writeOk
                HidD_FreePreparsedData(preparsedData)
                result = ok
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Finds the index-th matching HID device, counting from zero, and puts its interface path in
    ''' path; the 32- and 64-bit variants differ only in the interface data layout they pass to
    ''' SetupAPI.
    ''' </summary>
    Private Function FindDevice(ByVal index As Short, ByRef count As Short, ByRef path As System.Text.StringBuilder) As Boolean
        Dim found As Boolean
        ' IntPtr.Size reports the process bitness, which decides the structure layout the native
        ' calls expect.
        If IntPtr.Size = 4 Then
            found = FindDevice32(index, count, path)
        Else
            found = FindDevice64(index, count, path)
        End If
        Return found
    End Function

    ''' <summary>
    ''' Enumerates HID interfaces, opens each one just to read its attributes, and counts devices
    ''' matching the fixed vendor and product ids until the index-th one is reached.
    ''' </summary>
    Private Function FindDevice32(ByVal index As Short, ByRef count As Short, ByRef path As System.Text.StringBuilder) As Boolean
        Dim memberIndex As Integer = 0
        Dim found As Boolean = False
        Dim attributes As DeviceAttributes
        Dim interfaceInfo As DeviceInterfaceInfo
        Dim detail As DeviceInterfaceDetail
        Dim hidGuid As DeviceGuid
        Dim requiredSize As Integer = 0
        HidD_GetHidGuid(hidGuid)
        ' An invalid device information set comes back as -1, in which case nothing is enumerated
        ' and False is returned.
        Dim hDevInfo As Integer = SetupDiGetClassDevs(hidGuid, 0, 0, 18)
        If hDevInfo <> -1 Then
            ' cbSize must be set before enumeration or SetupDiEnumDeviceInterfaces rejects the
            ' structure.
            interfaceInfo.Size = Len(interfaceInfo)
            Do While SetupDiEnumDeviceInterfaces(hDevInfo, 0, hidGuid, memberIndex, interfaceInfo)
                ' 259 is ERROR_NO_MORE_ITEMS; the loop also ends when the enumeration call itself
                ' returns False.
                If GetLastError() = 259 Then
                    Exit Do
                End If
                ' cbSize of the ANSI detail structure on 32-bit Windows is 5; the 64-bit variant
                ' uses 8.
                detail.Size = 5
                If Not SetupDiGetDeviceInterfaceDetail(hDevInfo, interfaceInfo, detail, 300, requiredSize, 0) Then
                    SetupDiDestroyDeviceInfoList(hDevInfo)
                    Return found
                End If
                ' path is replaced for every enumerated interface, so it holds the last one seen;
                ' callers read it only when True is returned.
                path = New System.Text.StringBuilder(New String(detail.DevicePath), 260)
                ' Zero desired access with read/write sharing and OPEN_EXISTING is enough for
                ' HidD_GetAttributes, and the handle is closed before the next interface.
                Dim hDevice As Integer = CreateFile(path.ToString(), 0, 3, 0, 3, 0, 0)
                If -1 <> hDevice Then
                    ' The Short fields hold unsigned 16-bit ids, so -30878 is how product id 34658
                    ' reads when signed; the vendor id is compared as 13961.
                    If HidD_GetAttributes(hDevice, attributes) AndAlso (attributes.ProductId = -30878 And attributes.VendorId = 13961) Then
                        ' count is the number of matching devices already skipped; when it equals
                        ' index this device is the one wanted and the set and handle are released
                        ' before returning.
                        If index = count Then
                            SetupDiDestroyDeviceInfoList(hDevInfo)
                            CloseHandle(hDevice)
                            found = True
                            Return found
                        End If
                        count = CShort(count + 1)
                    End If
                    CloseHandle(hDevice)
                End If
                memberIndex = memberIndex + 1
            Loop
            SetupDiDestroyDeviceInfoList(hDevInfo)
        End If
        Return found
    End Function

    ''' <summary>
    ''' Same search as FindDevice32 but with interface data laid out for a 64-bit process.
    ''' </summary>
    Private Function FindDevice64(ByVal index As Short, ByRef count As Short, ByRef path As System.Text.StringBuilder) As Boolean
        Dim memberIndex As Integer = 0
        Dim found As Boolean = False
        Dim attributes As DeviceAttributes
        Dim interfaceInfo As PackedDeviceInterfaceInfo
        Dim detail As DeviceInterfaceDetail
        Dim hidGuid As DeviceGuid
        Dim requiredSize As Integer = 0
        HidD_GetHidGuid(hidGuid)
        Dim hDevInfo As Integer = SetupDiGetClassDevs(hidGuid, 0, 0, 18)
        If hDevInfo <> -1 Then
            interfaceInfo.Size = Len(interfaceInfo)
            Do While SetupDiEnumDeviceInterfaces(hDevInfo, 0, hidGuid, memberIndex, interfaceInfo)
                If GetLastError() = 259 Then
                    Exit Do
                End If
                ' cbSize of the ANSI detail structure on 64-bit Windows is 8.
                detail.Size = 8
                If Not SetupDiGetDeviceInterfaceDetail(hDevInfo, interfaceInfo, detail, 300, requiredSize, 0) Then
                    SetupDiDestroyDeviceInfoList(hDevInfo)
                    Return found
                End If
                path = New System.Text.StringBuilder(New String(detail.DevicePath), 260)
                Dim hDevice As Integer = CreateFile(path.ToString(), 0, 3, 0, 3, 0, 0)
                If -1 <> hDevice Then
                    If HidD_GetAttributes(hDevice, attributes) AndAlso (attributes.ProductId = -30878 And attributes.VendorId = 13961) Then
                        If index = count Then
                            SetupDiDestroyDeviceInfoList(hDevInfo)
                            CloseHandle(hDevice)
                            found = True
                            Return found
                        End If
                        count = CShort(count + 1)
                    End If
                    CloseHandle(hDevice)
                End If
                memberIndex = memberIndex + 1
            Loop
            SetupDiDestroyDeviceInfoList(hDevInfo)
        End If
        Return found
    End Function

    ''' <summary>
    ''' Returns 0 and the path of the index-th matching device, or -92 when there are fewer matching
    ''' devices; outPath is left unchanged on failure.
    ''' </summary>
    Private Function FindDevicePath(ByVal index As Short, ByRef outPath As String) As Integer
        Dim ret As Integer
        Dim count As Short = 0
        Dim path As New System.Text.StringBuilder(String.Empty, 260)
        If Not FindDevice(index, count, path) Then
            ret = -92
        Else
            outPath = path.ToString()
            ret = 0
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Walks device indices from start up to 256, sending challenge to each and returning 0 when
    ''' the response equals expected; -92 means devices ran out or none matched, and any other
    ''' nonzero code is a command failure.
    ''' </summary>
    Private Function FindDevicePathById(ByVal start As Short, ByVal challenge As Integer, ByVal expected As Integer, ByRef outPath As String) As Integer
        Dim response As Integer = 0
        Dim count As Short = 0
        Dim ret As Short
        Dim index As Short
        Dim path As New System.Text.StringBuilder(String.Empty, 260)
        For index = start To 256
            If Not FindDevice(index, count, path) Then
                Return -92
            End If
            ' Challenge and response go to outPath as passed in; outPath is overwritten only when
            ' a response matches.
            ret = CShort(SendChallengeInt(challenge, outPath))
            If ret <> 0 Then
                Return ret
            End If
            ret = CShort(ReadResponseInt(response, outPath))
            If ret <> 0 Then
                Return ret
            End If
            ' The comparison is on the full 32-bit value assembled by ReadResponseInt.
            If response = expected Then
                outPath = path.ToString()
                Return 0
            End If
        Next
        Return -92
    End Function

    ''' <summary>
    ''' Opens a device for read and write and returns 0, or -92 if none is found or CreateFile
    ''' fails; the caller must close hDevice, and every caller here does so on each branch.
    ''' </summary>
    Private Function OpenDevice(ByRef hDevice As Integer, ByVal path As String) As Integer
        Dim count As Short = 0
        ' An empty path selects the first matching device, so the single-device calls work without
        ' a path.
        If Len(path) < 1 Then
            Dim found As New System.Text.StringBuilder(String.Empty, 260)
            If Not FindDevice(0, count, found) Then
                Return -92
            End If
            ' &HC0000000 is GENERIC_READ or GENERIC_WRITE, 3 shares read and write, 3 is
            ' OPEN_EXISTING and 128 is FILE_ATTRIBUTE_NORMAL.
            hDevice = CreateFile(found.ToString(), &HC0000000, 3, 0, 3, 128, 0)
            If hDevice = -1 Then
                Return -92
            End If
        Else
            hDevice = CreateFile(path, &HC0000000, 3, 0, 3, 128, 0)
            If hDevice = -1 Then
                Return -92
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Reads four bytes from the device without sending a command first; -92 means open failed and
    ''' -93 means the read failed.
    ''' </summary>
    Private Function ReadResponse(ByRef b0 As Byte, ByRef b1 As Byte, ByRef b2 As Byte, ByRef b3 As Byte, ByVal path As String) As Integer
        Dim ret As Integer
        Dim readBuffer(25) As Byte
        Dim hDevice As Integer = 0
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        ElseIf Not HidRead(hDevice, readBuffer, 5) Then
            CloseHandle(hDevice)
            ret = -93
        Else
            CloseHandle(hDevice)
            b0 = readBuffer(0)
            b1 = readBuffer(1)
            b2 = readBuffer(2)
            b3 = readBuffer(3)
            ret = 0
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sends opcode 3 with four payload bytes; the device reply is fetched separately with
    ''' ReadResponse.
    ''' </summary>
    Private Function SendChallenge(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal path As String) As Integer
        Dim ret As Integer
        Dim command(25) As Byte
        Dim hDevice As Integer = 0
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            ' Byte 1 holds the opcode and bytes 2 to 5 hold the payload, matching HidWrite, which
            ' skips byte 0.
            command(1) = 3
            command(2) = b0
            command(3) = b1
            command(4) = b2
            command(5) = b3
            If Not HidWrite(hDevice, command, 5) Then
                CloseHandle(hDevice)
                ret = -93
            Else
                CloseHandle(hDevice)
                ret = 0
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Same as SendChallenge but with opcode 4; ReadStoredIntFallback and ProbeDeviceRaw use it.
    ''' </summary>
    Private Function SendChallengeAlt(ByVal b0 As Byte, ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal path As String) As Integer
        Dim ret As Integer
        Dim command(25) As Byte
        Dim hDevice As Integer = 0
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            command(1) = 4
            command(2) = b0
            command(3) = b1
            command(4) = b2
            command(5) = b3
            If Not HidWrite(hDevice, command, 5) Then
                CloseHandle(hDevice)
                ret = -93
            Else
                CloseHandle(hDevice)
                ret = 0
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sends opcode 1 and returns the first byte of the reply as version.
    ''' </summary>
    Private Function GetVersion(ByRef version As Short, ByVal path As String) As Integer
        Dim ret As Integer
        Dim command(25) As Byte
        Dim readBuffer(25) As Byte
        Dim hDevice As Integer = 0
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            command(1) = 1
            If Not HidWrite(hDevice, command, 1) Then
                CloseHandle(hDevice)
                ret = -93
            ElseIf Not HidRead(hDevice, readBuffer, 1) Then
                CloseHandle(hDevice)
                ret = -93
            Else
                CloseHandle(hDevice)
                version = readBuffer(0)
                ret = 0
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sends opcode 2, reads eight bytes and assembles them into two 32-bit ids.
    ''' </summary>
    Private Function GetDeviceIds(ByRef id1 As Integer, ByRef id2 As Integer, ByVal path As String) As Integer
        Dim ids(8) As Integer
        Dim readBuffer() As Byte
        Dim ret As Integer
        Dim hDevice As Integer = 0
        Dim command(25) As Byte
        readBuffer = New Byte(25) {}
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            command(1) = 2
            If Not HidWrite(hDevice, command, 1) Then
                CloseHandle(hDevice)
                ret = -93
            ElseIf Not HidRead(hDevice, readBuffer, 8) Then
                CloseHandle(hDevice)
                ret = -93
            Else
                CloseHandle(hDevice)
                ids(0) = readBuffer(0)
                ids(1) = readBuffer(1)
                ids(2) = readBuffer(2)
                ids(3) = readBuffer(3)
                ids(4) = readBuffer(4)
                ids(5) = readBuffer(5)
                ids(6) = readBuffer(6)
                ids(7) = readBuffer(7)
                ' Big-endian: byte 0 is most significant, so bytes 12 34 56 78 give &H12345678; a
                ' first byte of 128 or more makes the Integer negative.
                id1 = ids(3) Or ids(2) << 8 Or ids(1) << 16 Or ids(0) << 24
                id2 = ids(7) Or ids(6) << 8 Or ids(5) << 16 Or ids(4) << 24
                ret = 0
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Reads up to 16 bytes of device memory at address, authorised by the 8-byte password, into
    ''' outBuffer starting at offset.
    ''' </summary>
    Private Function ReadBlock(ByRef outBuffer() As Byte, ByVal address As Short, ByVal length As Short, ByRef password() As Byte, ByVal path As String, ByVal offset As Short) As Integer
        Dim i As Short
        Dim ret As Integer
        Dim command(25) As Byte
        Dim hDevice As Integer = 0
        Dim readBuffer(25) As Byte
        ' -81 for an address outside 0..495, -87 for more than 16 bytes and -88 when address plus
        ' length exceeds 495.
        If address > 495 Or address < 0 Then
            ret = -81
        ElseIf length > 16 Then
            ret = -87
        ElseIf CShort(length + address) > 495 Then
            ret = -88
        Else
            Dim lowAddress As Short
            ' The address goes out as a page byte and an offset byte; address 300 gives page 2 and
            ' offset 44.
            Dim highAddress As Short = CShort((address >> 8) * 2)
            lowAddress = CShort(address And 255)
            If OpenDevice(hDevice, path) <> 0 Then
                ret = -92
            Else
                command(1) = 18
                command(2) = CByte(highAddress)
                command(3) = CByte(lowAddress)
                command(4) = CByte(length)
                For i = 0 To 7
                    command(5 + i) = password(i)
                Next
                ' 13 command bytes: opcode 18, page, offset, length and the eight password bytes.
                If Not HidWrite(hDevice, command, 13) Then
                    CloseHandle(hDevice)
                    ret = -93
                ElseIf Not HidRead(hDevice, readBuffer, CShort(length + 1)) Then
                    CloseHandle(hDevice)
                    ret = -94
                Else
                    CloseHandle(hDevice)
                    ' A nonzero status gives -83 and outBuffer is left untouched.
                    If readBuffer(0) <> 0 Then
                        ret = -83
                    Else
                        For i = 0 To CShort(length - 1)
                            outBuffer(i + offset) = readBuffer(i + 1)
                        Next
                        ret = 0
                    End If
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Writes up to 8 bytes from inBuffer(offset..) to device memory at address, authorised by the
    ''' 8-byte password.
    ''' </summary>
    Private Function WriteBlock(ByRef inBuffer() As Byte, ByVal address As Short, ByVal length As Short, ByRef password() As Byte, ByVal path As String, ByVal offset As Short) As Integer
        Dim i As Short
        Dim ret As Integer
        Dim command(25) As Byte
        Dim hDevice As Integer = 0
        Dim lowAddress, highAddress As Short
        Dim readBuffer(25) As Byte
        ' -87 for more than 8 bytes; -81 when the last byte written would pass 512 or the address
        ' is negative, so addresses 496 to 511 are reachable here but not through
        ' TransferEncryptedBlock.
        If length > 8 Then
            ret = -87
        ElseIf CShort(address + length) - 1 > 512 Or address < 0 Then
            ret = -81
        Else
            highAddress = CShort((address >> 8) * 2)
            lowAddress = CShort(address And 255)
            If OpenDevice(hDevice, path) <> 0 Then
                ret = -92
            Else
                ' Layout matches ReadBlock with opcode 19, and the data follows the password from
                ' byte 13.
                command(1) = 19
                command(2) = CByte(highAddress)
                command(3) = CByte(lowAddress)
                command(4) = CByte(length)
                For i = 0 To 7
                    command(5 + i) = password(i)
                Next
                ' The data bytes come from the caller's buffer at offset, so chunked writers can
                ' pass one array and step through it.
                For i = 0 To CShort(length - 1)
                    command(13 + i) = inBuffer(i + offset)
                Next
                If Not HidWrite(hDevice, command, CShort(13 + length)) Then
                    CloseHandle(hDevice)
                    ret = -93
                ElseIf Not HidRead(hDevice, readBuffer, 2) Then
                    CloseHandle(hDevice)
                    ret = -94
                Else
                    CloseHandle(hDevice)
                    If readBuffer(0) <> 0 Then
                        ret = -82
                    Else
                        ret = 0
                    End If
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sends eight bytes from inBuffer(offset..) with opcode 8 and stores the eight returned bytes
    ''' at the same offset in outBuffer; the block transform runs on the device.
    ''' </summary>
    Private Function EncryptBlock8(ByRef inBuffer() As Byte, ByRef outBuffer() As Byte, ByVal path As String, ByVal offset As Short) As Integer
        Dim i As Short
        Dim ret As Integer
        Dim hDevice As Integer = 0
        Dim command(25) As Byte
        Dim readBuffer(25) As Byte
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            ' Payload occupies bytes 2 to 9, so HidWrite is told 9 bytes.
            command(1) = 8
            For i = 2 To 9
                command(i) = inBuffer(i - 2 + offset)
            Next
            If Not HidWrite(hDevice, command, 9) Then
                CloseHandle(hDevice)
                ret = -93
            ElseIf Not HidRead(hDevice, readBuffer, 9) Then
                CloseHandle(hDevice)
                ret = -93
            Else
                CloseHandle(hDevice)
                For i = 0 To 7
                    outBuffer(i + offset) = readBuffer(i)
                Next
                ' The output bytes are stored before the check; a ninth byte other than 85 returns
                ' -20 with outBuffer already overwritten.
                If readBuffer(8) <> 85 Then
                    ret = -20
                Else
                    ret = 0
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sends one 8-byte half of a key, selected by part, with opcode 9; ReadStoredValue sends both
    ''' halves.
    ''' </summary>
    Private Function SetEncryptKeyPart(ByRef key() As Byte, ByVal part As Byte, ByVal path As String, ByVal offset As Short) As Integer
        Dim ret As Integer
        Dim i As Short
        Dim hDevice As Integer = 0
        Dim command(30) As Byte
        Dim readBuffer(25) As Byte
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            command(1) = 9
            command(2) = part
            For i = 0 To 7
                command(3 + i) = key(i + offset)
            Next
            If Not HidWrite(hDevice, command, 11) Then
                CloseHandle(hDevice)
                ret = -93
            ElseIf Not HidRead(hDevice, readBuffer, 2) Then
                CloseHandle(hDevice)
                ret = -94
            Else
                CloseHandle(hDevice)
                If readBuffer(0) <> 0 Then
                    ret = -82
                Else
                    ret = 0
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Reads four reply bytes and assembles them little-endian into value; on failure value is
    ''' built from zeros.
    ''' </summary>
    Private Function ReadResponseInt(ByRef value As Integer, ByVal path As String) As Integer
        Dim v0, v1, v2, v3 As Integer
        Dim b0 As Byte = 0
        Dim b1 As Byte = 0
        Dim b2 As Byte = 0
        Dim b3 As Byte = 0
        Dim ret As Integer = ReadResponse(b0, b1, b2, b3, path)
        v0 = b0
        v1 = b1
        v2 = b2
        v3 = b3
        ' b0 is least significant, so bytes 78 56 34 12 give &H12345678, the inverse of the split
        ' in SendChallengeInt.
        value = v0 Or v1 << 8 Or v2 << 16 Or v3 << 24
        Return ret
    End Function

    ''' <summary>
    ''' Splits value little-endian into four bytes for opcode 3; &amp;H12345678 becomes 78 56 34 12,
    ''' and the masks drop the sign extension of the arithmetic shift.
    ''' </summary>
    Private Function SendChallengeInt(ByVal value As Integer, ByVal path As String) As Integer
        Dim b0 As Byte = CByte(value And 255)
        Dim b1 As Byte = CByte((value >> 8) And 255)
        Dim b2 As Byte = CByte((value >> 16) And 255)
        Dim b3 As Byte = CByte((value >> 24) And 255)
        Return SendChallenge(b0, b1, b2, b3, path)
    End Function

    Private Function SendChallengeAltInt(ByVal value As Integer, ByVal path As String) As Integer
        Dim b0 As Byte = CByte(value And 255)
        Dim b1 As Byte = CByte((value >> 8) And 255)
        Dim b2 As Byte = CByte((value >> 16) And 255)
        Dim b3 As Byte = CByte((value >> 24) And 255)
        Return SendChallengeAlt(b0, b1, b2, b3, path)
    End Function

    ''' <summary>
    ''' Serialised wrapper around GetVersion.
    ''' </summary>
    Public Function ProbeDeviceShort(ByRef version As Short, ByVal path As String) As Integer
        ' Every wrapper creates or opens the semaphore under the same decoded name, so their
        ' device commands never overlap across threads or processes that use it.
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = GetVersion(version, path)
        Dim previousCount As Integer = 0
        ' Released and closed on the only exit path, so a failing GetVersion still frees the
        ' semaphore for the next caller.
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Serialised wrapper around GetDeviceIds.
    ''' </summary>
    Public Function ProbeDevicePair(ByRef id1 As Integer, ByRef id2 As Integer, ByVal path As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = GetDeviceIds(id1, id2, path)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Serialised wrapper around ReadResponseInt.
    ''' </summary>
    Public Function ProbeDeviceInt(ByRef value As Integer, ByVal path As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = ReadResponseInt(value, path)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Serialised wrapper around SendChallengeInt.
    ''' </summary>
    Public Function ProbeDeviceValue(ByVal value As Integer, ByVal path As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = SendChallengeInt(value, path)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Writes length bytes of data to device memory at address with WriteBlock in chunks of at most
    ''' 8; the first segment ends at the next 16-byte boundary and the rest is written from there.
    ''' </summary>
    Public Function TransferEncryptedBlock(ByRef data() As Byte, ByVal address As Short, ByVal length As Short, ByVal pwdHigh As String, ByVal pwdLow As String, ByVal path As String) As Integer
        Dim ret As Integer = 0
        Dim i As Short
        Dim hSemaphore As Integer
        Dim firstLength As Short
        Dim result, previousCount As Integer
        Dim startOffset, firstBlocks, restBlocks As Short
        Dim password(8) As Byte
        ' The last byte written must fall within 0..495; otherwise -81 is returned without opening
        ' the device.
        If CShort(address + length) - 1 > 495 Or address < 0 Then
            result = -81
        Else
            BuildPassword(pwdHigh, pwdLow, password)
            hSemaphore = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
            WaitForSingleObject(hSemaphore, -1)
            ' For address 20 and length 30, startOffset is 4 and the first segment is 12 bytes,
            ' written as 8 bytes at 20 and 4 bytes at 28.
            startOffset = CShort(address Mod 16)
            firstLength = CShort(16 - startOffset)
            If firstLength > length Then
                firstLength = length
            End If
            If firstLength > 0 Then
                ' A segment under 8 bytes gives -1 here, so the loop does not run, i stays 0 and
                ' the remainder write below covers the whole segment.
                firstBlocks = CShort(firstLength \ 8 - 1)
                For i = 0 To firstBlocks
                    ret = WriteBlock(data, CShort(address + i * 8), 8, password, path, CShort(8 * i))
                    If ret <> 0 Then
                        previousCount = 0
                        ReleaseSemaphore(hSemaphore, 1, previousCount)
                        CloseHandle(hSemaphore)
                        Return ret
                    End If
                Next
                ' After the loop i is one past the last full chunk, so this writes the leftover
                ' firstLength - 8i bytes, taken from data at offset 8i.
                If firstLength - 8 * i > 0 Then
                    ret = WriteBlock(data, CShort(address + i * 8), CShort(firstLength - i * 8), password, path, CShort(8 * i))
                    If ret <> 0 Then
                        previousCount = 0
                        ReleaseSemaphore(hSemaphore, 1, previousCount)
                        CloseHandle(hSemaphore)
                        Return ret
                    End If
                End If
            End If
            ' The remainder starts at the 16-byte boundary; in the example, 18 bytes from address
            ' 32.
            length = CShort(length - firstLength)
            address = CShort(address + firstLength)
            If length > 0 Then
                ' The example's 18 bytes go out as 8 at 32, 8 at 40 and 2 at 48, taken from data
                ' offsets 12, 20 and 28.
                restBlocks = CShort(length \ 8 - 1)
                For i = 0 To restBlocks
                    ret = WriteBlock(data, CShort(address + i * 8), 8, password, path, CShort(firstLength + 8 * i))
                    If ret <> 0 Then
                        previousCount = 0
                        ReleaseSemaphore(hSemaphore, 1, previousCount)
                        CloseHandle(hSemaphore)
                        Return ret
                    End If
                Next
                If length - 8 * i > 0 Then
                    ret = WriteBlock(data, CShort(address + i * 8), CShort(length - i * 8), password, path, CShort(firstLength + 8 * i))
                    If ret <> 0 Then
                        previousCount = 0
                        ReleaseSemaphore(hSemaphore, 1, previousCount)
                        CloseHandle(hSemaphore)
                        Return ret
                    End If
                End If
            End If
            previousCount = 0
            ReleaseSemaphore(hSemaphore, 1, previousCount)
            CloseHandle(hSemaphore)
            result = ret
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads length bytes from device memory at address into data with ReadBlock in 16-byte chunks
    ''' plus a shorter last chunk, stopping at the first error.
    ''' </summary>
    Public Function TransferDecryptedBlock(ByRef data() As Byte, ByVal address As Short, ByVal length As Short, ByVal pwdHigh As String, ByVal pwdLow As String, ByVal path As String) As Integer
        Dim ret As Integer = 0
        Dim i As Short
        Dim hSemaphore, result, previousCount As Integer
        Dim blocks As Short
        Dim password(8) As Byte
        If CShort(address + length) - 1 > 495 Or address < 0 Then
            result = -81
        Else
            BuildPassword(pwdHigh, pwdLow, password)
            hSemaphore = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
            WaitForSingleObject(hSemaphore, -1)
            ' For length 40 this is 1, giving reads at offsets 0 and 16; for length 1 it is -1 and
            ' only the remainder read runs.
            blocks = CShort(length \ 16 - 1)
            For i = 0 To blocks
                ret = ReadBlock(data, CShort(address + i * 16), 16, password, path, CShort(i * 16))
                If ret <> 0 Then
                    previousCount = 0
                    ReleaseSemaphore(hSemaphore, 1, previousCount)
                    CloseHandle(hSemaphore)
                    Return ret
                End If
            Next
            ' i is one past the last full chunk, so length 40 leaves 8 bytes read from address +
            ' 32 into data(32).
            If length - 16 * i > 0 Then
                ret = ReadBlock(data, CShort(address + i * 16), CShort(length - 16 * i), password, path, CShort(16 * i))
                If ret <> 0 Then
                    previousCount = 0
                    ReleaseSemaphore(hSemaphore, 1, previousCount)
                    CloseHandle(hSemaphore)
                    Return ret
                End If
            End If
            previousCount = 0
            ReleaseSemaphore(hSemaphore, 1, previousCount)
            CloseHandle(hSemaphore)
            result = ret
        End If
        Return result
    End Function

    ''' <summary>
    ''' Serialised wrapper around FindDevicePathById.
    ''' </summary>
    Public Function ReadDeviceStringAt(ByVal start As Short, ByVal challenge As Integer, ByVal expected As Integer, ByRef outPath As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = FindDevicePathById(start, challenge, expected, outPath)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Serialised wrapper around FindDevicePath.
    ''' </summary>
    Public Function ReadDeviceString(ByVal index As Short, ByRef outPath As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = FindDevicePath(index, outPath)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Serialised wrapper around SendChallengeAltInt.
    ''' </summary>
    Public Function ProbeDeviceRaw(ByVal value As Integer, ByVal path As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = SendChallengeAltInt(value, path)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Prepends one copy of a decoded pad string for each character the input is short of eight; an
    ''' input of eight or more characters comes back unchanged.
    ''' </summary>
    Private Function PadKey(ByVal a As String) As String
        Dim i As Short
        For i = CShort(Len(a)) To 7
            a = StringDecoder.GetString(-2143503788) & a
        Next
        PadKey = a
    End Function

    ''' <summary>
    ''' Builds the 8-byte password from two halves: characters 1 to 8 of the padded high text become
    ''' bytes 0 to 3 and those of the low text bytes 4 to 7, two characters per byte.
    ''' </summary>
    Private Sub BuildPassword(ByVal pwdHigh As String, ByVal pwdLow As String, ByRef password() As Byte)
        Dim i As Short
        pwdHigh = PadKey(pwdHigh)
        pwdLow = PadKey(pwdLow)
        For i = 0 To 3
            ' Characters beyond the eighth are never read, so longer halves are cut down to their
            ' first eight characters.
            password(i) = CByte(Hex_To_Long(Mid(pwdHigh, 1 + i * 2, 2)))
        Next
        For i = 0 To 3
            password(i + 4) = CByte(Hex_To_Long(Mid(pwdLow, 1 + i * 2, 2)))
        Next
    End Sub

    ''' <summary>
    ''' Reads one byte of device memory through ReadEepromByte under the semaphore; the address must
    ''' be 0..495 or -81 is returned.
    ''' </summary>
    Public Function RunDeviceCommand(ByRef value As Byte, ByVal address As Integer, ByVal pwdHigh As String, ByVal pwdLow As String, ByVal path As String) As Integer
        Dim result, ret As Integer
        Dim password(8) As Byte
        If address > 495 Or address < 0 Then
            result = -81
        Else
            BuildPassword(pwdHigh, pwdLow, password)
            Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
            WaitForSingleObject(hSemaphore, -1)
            ret = ReadEepromByte(value, CShort(address), password, path)
            Dim previousCount As Integer = 0
            ReleaseSemaphore(hSemaphore, 1, previousCount)
            CloseHandle(hSemaphore)
            result = ret
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads one byte with opcode 16, splitting the address into a page byte and an offset within
    ''' it; the status reply must be 83 for the value to be taken.
    ''' </summary>
    Private Function ReadEepromByte(ByRef value As Byte, ByVal address As Short, ByRef password() As Byte, ByVal path As String) As Integer
        Dim ret As Integer
        Dim i As Short
        Dim command(25) As Byte
        Dim hDevice As Integer = 0
        Dim readBuffer(25) As Byte
        If address > 495 Or address < 0 Then
            ret = -81
        Else
            ' Addresses 0..255 use page byte 128 and 256..495 use 160 with the address reduced by
            ' 256, so 300 becomes page 160, offset 44.
            Dim page As Byte = 128
            If address > 255 Then
                page = 160
                address = CShort(address - 256)
            End If
            If OpenDevice(hDevice, path) <> 0 Then
                ret = -92
            Else
                command(1) = 16
                command(2) = page
                command(3) = CByte(address)
                command(4) = CByte(address)
                For i = 0 To 7
                    command(5 + i) = password(i)
                Next
                If Not HidWrite(hDevice, command, 13) Then
                    CloseHandle(hDevice)
                    ret = -93
                ElseIf Not HidRead(hDevice, readBuffer, 2) Then
                    CloseHandle(hDevice)
                    ret = -94
                Else
                    CloseHandle(hDevice)
                    If readBuffer(0) <> 83 Then
                        ret = -83
                    Else
                        value = readBuffer(1)
                        ret = 0
                    End If
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Writes one byte of device memory through WriteEepromByte under the semaphore; this wrapper
    ''' limits the address to 0..495.
    ''' </summary>
    Public Function RunDeviceCommandByte(ByVal value As Byte, ByVal address As Integer, ByVal pwdHigh As String, ByVal pwdLow As String, ByVal path As String) As Integer
        Dim result, ret As Integer
        Dim password(8) As Byte
        If address > 495 Or address < 0 Then
            result = -81
        Else
            BuildPassword(pwdHigh, pwdLow, password)
            Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
            WaitForSingleObject(hSemaphore, -1)
            ret = WriteEepromByte(value, CShort(address), password, path)
            Dim previousCount As Integer = 0
            ReleaseSemaphore(hSemaphore, 1, previousCount)
            CloseHandle(hSemaphore)
            result = ret
        End If
        Return result
    End Function

    ''' <summary>
    ''' Writes one byte with opcode 17 at a page and offset, authorised by the password; success is
    ''' a second reply byte of 1.
    ''' </summary>
    Private Function WriteEepromByte(ByVal value As Byte, ByVal address As Short, ByRef password() As Byte, ByVal path As String) As Integer
        Dim ret As Integer
        Dim i As Short
        Dim command(25) As Byte
        Dim hDevice As Integer = 0
        Dim page As Byte
        Dim readBuffer(25) As Byte
        If address > 511 Or address < 0 Then
            ret = -81
        Else
            ' Page byte 64 covers 0..255 and 96 covers 256..511, with the address reduced by 256
            ' for the upper page.
            page = 64
            If address > 255 Then
                page = 96
                address = CShort(address - 256)
            End If
            If OpenDevice(hDevice, path) <> 0 Then
                ret = -92
            Else
                command(1) = 17
                command(2) = page
                command(3) = CByte(address)
                command(4) = value
                For i = 0 To 7
                    command(5 + i) = password(i)
                Next
                If Not HidWrite(hDevice, command, 13) Then
                    CloseHandle(hDevice)
                    ret = -93
                ElseIf Not HidRead(hDevice, readBuffer, 2) Then
                    CloseHandle(hDevice)
                    ret = -94
                Else
                    CloseHandle(hDevice)
                    ' Success is judged on the second reply byte here, while the block commands
                    ' check the first.
                    If readBuffer(1) <> 1 Then
                        ret = -82
                    Else
                        ret = 0
                    End If
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Writes the eight bytes built from oldHigh and oldLow to addresses 496..503, authorising the
    ''' write with the bytes built from newHigh and newLow.
    ''' </summary>
    Public Function RunEncryptedCommand(ByVal newHigh As String, ByVal newLow As String, ByVal oldHigh As String, ByVal oldLow As String, ByVal path As String) As Integer
        Dim ret As Integer
        Dim newPassword(8) As Byte
        Dim oldPassword(8) As Byte
        BuildPassword(newHigh, newLow, newPassword)
        BuildPassword(oldHigh, oldLow, oldPassword)
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        ' Address 496 is above the 495 limit of the chunked writers but inside WriteBlock's own
        ' 512 limit, so only this call reaches it.
        ret = WriteBlock(oldPassword, 496, 8, newPassword, path, 0)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Same as RunEncryptedCommand but targets addresses 504..511.
    ''' </summary>
    Public Function RunDecryptedCommand(ByVal newHigh As String, ByVal newLow As String, ByVal oldHigh As String, ByVal oldLow As String, ByVal path As String) As Integer
        Dim ret As Integer
        Dim newPassword(8) As Byte
        Dim oldPassword(8) As Byte
        BuildPassword(newHigh, newLow, newPassword)
        BuildPassword(oldHigh, oldLow, oldPassword)
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        ' 504 + 8 - 1 = 511, still within WriteBlock's limit.
        ret = WriteBlock(oldPassword, 504, 8, newPassword, path, 0)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Writes the ANSI bytes of text, without its terminator, to device memory at address using the
    ''' same boundary-aligned chunking as TransferEncryptedBlock.
    ''' </summary>
    Public Function RunSizedCommand(ByVal text As String, ByVal address As Short, ByVal pwdHigh As String, ByVal pwdLow As String, ByVal path As String) As Integer
        Dim ret As Integer = 0
        Dim i As Short
        Dim hSemaphore As Integer
        Dim length, firstLength As Short
        Dim result, previousCount As Integer
        Dim startOffset As Short
        Dim data() As Byte
        Dim firstBlocks, restBlocks As Short
        Dim password(8) As Byte
        If address < 0 Then
            result = -81
        Else
            BuildPassword(pwdHigh, pwdLow, password)
            ' length is the ANSI byte count; the copy below moves exactly that many bytes, so the
            ' array's extra element stays zero and is never written.
            length = CShort(lstrlenA(text))
            data = New Byte(length) {}
            RtlMoveMemory(data, text, CInt(length))
            ' Text ending past address 495 gives -47 before the semaphore is taken.
            If CShort(address + length) > 495 Then
                result = -47
            Else
                hSemaphore = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
                WaitForSingleObject(hSemaphore, -1)
                startOffset = CShort(address Mod 16)
                firstLength = CShort(16 - startOffset)
                If firstLength > length Then
                    firstLength = length
                End If
                If firstLength > 0 Then
                    firstBlocks = CShort(firstLength \ 8 - 1)
                    For i = 0 To firstBlocks
                        ret = WriteBlock(data, CShort(address + i * 8), 8, password, path, CShort(i * 8))
                        If ret <> 0 Then
                            previousCount = 0
                            ReleaseSemaphore(hSemaphore, 1, previousCount)
                            CloseHandle(hSemaphore)
                            Return ret
                        End If
                    Next
                    If firstLength - 8 * i > 0 Then
                        ret = WriteBlock(data, CShort(address + i * 8), CShort(firstLength - i * 8), password, path, CShort(8 * i))
                        If ret <> 0 Then
                            previousCount = 0
                            ReleaseSemaphore(hSemaphore, 1, previousCount)
                            CloseHandle(hSemaphore)
                            Return ret
                        End If
                    End If
                End If
                length = CShort(length - firstLength)
                address = CShort(address + firstLength)
                If length > 0 Then
                    restBlocks = CShort(length \ 8 - 1)
                    For i = 0 To restBlocks
                        ret = WriteBlock(data, CShort(address + i * 8), 8, password, path, CShort(firstLength + i * 8))
                        If ret <> 0 Then
                            previousCount = 0
                            ReleaseSemaphore(hSemaphore, 1, previousCount)
                            CloseHandle(hSemaphore)
                            Return ret
                        End If
                    Next
                    If length - 8 * i > 0 Then
                        ret = WriteBlock(data, CShort(address + i * 8), CShort(length - i * 8), password, path, CShort(firstLength + 8 * i))
                        If ret <> 0 Then
                            previousCount = 0
                            ReleaseSemaphore(hSemaphore, 1, previousCount)
                            CloseHandle(hSemaphore)
                            Return ret
                        End If
                    End If
                End If
                previousCount = 0
                ReleaseSemaphore(hSemaphore, 1, previousCount)
                CloseHandle(hSemaphore)
                result = ret
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads length bytes from device memory at address and returns them as an ANSI string in text;
    ''' the result is 0, -81, -47 or a ReadBlock error, as a Short.
    ''' </summary>
    Public Function ReadSizedString(ByRef text As String, ByVal address As Short, ByVal length As Integer, ByVal pwdHigh As String, ByVal pwdLow As String, ByVal path As String) As Short
        Dim ret As Integer = 0
        Dim i As Short
        Dim hSemaphore As Integer
        Dim result As Short
        Dim builder As System.Text.StringBuilder
        Dim previousCount As Integer
        Dim data() As Byte
        Dim blocks, count As Short
        Dim password(8) As Byte
        ' The buffer and password are prepared before the range checks, so a bad address still
        ' parses the password.
        data = New Byte(length) {}
        BuildPassword(pwdHigh, pwdLow, password)
        If address < 0 Then
            result = -81
        ElseIf CShort(address + length) > 495 Then
            result = -47
        Else
            hSemaphore = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
            WaitForSingleObject(hSemaphore, -1)
            ' The chunking matches TransferDecryptedBlock: 16-byte reads, then a remainder read.
            blocks = CShort(length \ 16 - 1)
            For i = 0 To blocks
                ret = ReadBlock(data, CShort(address + i * 16), 16, password, path, CShort(i * 16))
                If ret <> 0 Then
                    previousCount = 0
                    ReleaseSemaphore(hSemaphore, 1, previousCount)
                    CloseHandle(hSemaphore)
                    Return CShort(ret)
                End If
            Next
            If length - 16 * i > 0 Then
                ret = ReadBlock(data, CShort(address + i * 16), CShort(length - 16 * i), password, path, CShort(16 * i))
                If ret <> 0 Then
                    previousCount = 0
                    ReleaseSemaphore(hSemaphore, 1, previousCount)
                    CloseHandle(hSemaphore)
                    Return CShort(ret)
                End If
            End If
            previousCount = 0
            ReleaseSemaphore(hSemaphore, 1, previousCount)
            CloseHandle(hSemaphore)
            ' The builder is filled with length characters so its marshalled native buffer is
            ' large enough before the raw bytes are copied over it.
            builder = New System.Text.StringBuilder(String.Empty, length)
            count = CShort(length)
            For i = 1 To count
                builder.Append(0)
            Next
            ' The text reads back as characters up to the first zero byte in data, if there is
            ' one.
            RtlMoveMemory(builder, data, length)
            text = builder.ToString()
            result = CShort(ret)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Parses keyText into bytes and sends two key halves with opcode 9: bytes 8..15 as part 0
    ''' first, then bytes 0..7 as part 1, so keyText must describe at least 16 bytes.
    ''' </summary>
    Public Function ReadStoredValue(ByVal keyText As String, ByVal path As String) As Integer
        Dim ret As Integer
        Dim key() As Byte = Nothing
        Str_To_ByteArray(keyText, key)
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        ' Part 1 is sent only if part 0 was accepted.
        ret = SetEncryptKeyPart(key, 0, path, 8)
        If ret = 0 Then
            ret = SetEncryptKeyPart(key, 1, path, 0)
        End If
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Serialised wrapper that runs one 8-byte block through EncryptBlock8 at offset 0.
    ''' </summary>
    Public Function ReadStoredBlock(ByRef inBuffer() As Byte, ByRef outBuffer() As Byte, ByVal path As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = EncryptBlock8(inBuffer, outBuffer, path, 0)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Encrypts text on the device with opcode 8 using the same block layout as EncryptText and
    ''' returns the result formatted the same way, so the two outputs can be compared directly.
    ''' </summary>
    Public Function ReadStoredString(ByVal text As String, ByRef outText As String, ByVal path As String) As Integer
        Dim index As Integer
        ' Includes the terminator, as EncryptText does; size becomes at least 8 below.
        Dim size As Integer = lstrlenA(text) + 1
        Dim hSemaphore As Integer
        Dim inBuffer(), outBuffer() As Byte
        Dim ret As Integer = 0
        Dim previousCount As Integer
        Dim length As Integer = size
        If size < 8 Then
            size = 8
        Else
            size = size
        End If
        inBuffer = New Byte(size) {}
        outBuffer = New Byte(size) {}
        RtlMoveMemory(inBuffer, text, length)
        inBuffer.CopyTo(outBuffer, 0)
        hSemaphore = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        ' Whole 8-byte blocks only; the first failing block stops the loop, and later blocks keep
        ' their plaintext copy.
        For index = 0 To size - 8 Step 8
            ret = EncryptBlock8(inBuffer, outBuffer, path, CShort(index))
            If ret <> 0 Then
                Exit For
            End If
        Next
        previousCount = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        ' outText is built even after a failure, so callers must check the return code before
        ' trusting it.
        outText = String.Empty
        previousCount = size - 1
        For index = 0 To previousCount
            outText = outText & outBuffer(index).ToString(StringDecoder.GetString(-2143503806))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Sends a challenge with opcode 3 and reads the 32-bit reply while holding the semaphore, so
    ''' no other command runs between the two steps.
    ''' </summary>
    Public Function ReadStoredInt(ByVal challenge As Integer, ByRef response As Integer, ByVal path As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = SendChallengeInt(challenge, path)
        If ret = 0 Then
            ret = ReadResponseInt(response, path)
        End If
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Same as ReadStoredInt but sends the challenge with opcode 4.
    ''' </summary>
    Public Function ReadStoredIntFallback(ByVal challenge As Integer, ByRef response As Integer, ByVal path As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = SendChallengeAltInt(challenge, path)
        If ret = 0 Then
            ret = ReadResponseInt(response, path)
        End If
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Serialised wrapper around SendCheckCommand.
    ''' </summary>
    Public Function CheckStoredValue(ByVal path As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = SendCheckCommand(path)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Sends opcode 32 and returns 0 when the first reply byte is zero, -82 when it is not.
    ''' </summary>
    Private Function SendCheckCommand(ByVal path As String) As Integer
        Dim ret As Integer
        Dim command(25) As Byte
        Dim readBuffer(25) As Byte
        Dim hDevice As Integer = 0
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            ' HidWrite is asked for 2 bytes, so byte 2 goes out as zero.
            command(1) = 32
            If Not HidWrite(hDevice, command, 2) Then
                CloseHandle(hDevice)
                ret = -93
            ElseIf Not HidRead(hDevice, readBuffer, 2) Then
                CloseHandle(hDevice)
                ret = -93
            Else
                CloseHandle(hDevice)
                If readBuffer(0) <> 0 Then
                    ret = -82
                Else
                    ret = 0
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Same as ReadStoredValue but sends the halves with opcode 13 through SetDecryptKeyPart.
    ''' </summary>
    Public Function ReadStoredValueAlt(ByVal keyText As String, ByVal path As String) As Integer
        Dim ret As Integer
        Dim key() As Byte = Nothing
        Str_To_ByteArray(keyText, key)
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        ret = SetDecryptKeyPart(key, 0, path, 8)
        If ret = 0 Then
            ret = SetDecryptKeyPart(key, 1, path, 0)
        End If
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Serialised wrapper that runs one 8-byte block through DecryptBlock8 at offset 0.
    ''' </summary>
    Public Function ReadStoredBlockAlt(ByRef inBuffer() As Byte, ByRef outBuffer() As Byte, ByVal path As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = DecryptBlock8(inBuffer, outBuffer, path, 0)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Same as ReadStoredString but each block goes through DecryptBlock8 with opcode 12.
    ''' </summary>
    Public Function ReadStoredStringAlt(ByVal text As String, ByRef outText As String, ByVal path As String) As Integer
        Dim index As Integer
        Dim size As Integer = lstrlenA(text) + 1
        Dim hSemaphore As Integer
        Dim inBuffer(), outBuffer() As Byte
        Dim ret As Integer = 0
        Dim previousCount As Integer
        Dim length As Integer = size
        If size < 8 Then
            size = 8
        Else
            size = size
        End If
        inBuffer = New Byte(size) {}
        outBuffer = New Byte(size) {}
        RtlMoveMemory(inBuffer, text, length)
        inBuffer.CopyTo(outBuffer, 0)
        hSemaphore = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        For index = 0 To size - 8 Step 8
            ret = DecryptBlock8(inBuffer, outBuffer, path, CShort(index))
            If ret <> 0 Then
                Exit For
            End If
        Next
        previousCount = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        outText = String.Empty
        previousCount = size - 1
        For index = 0 To previousCount
            outText = outText & outBuffer(index).ToString(StringDecoder.GetString(-2143503806))
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Serialised wrapper around GetSubVersion.
    ''' </summary>
    Public Function ReadStoredShort(ByRef version As Short, ByVal path As String) As Integer
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        Dim ret As Integer = GetSubVersion(version, path)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Same exchange as EncryptBlock8 with opcode 12: eight bytes in, eight out, and a ninth reply
    ''' byte that must be 85.
    ''' </summary>
    Private Function DecryptBlock8(ByRef inBuffer() As Byte, ByRef outBuffer() As Byte, ByVal path As String, ByVal offset As Short) As Integer
        Dim i As Short
        Dim ret As Integer
        Dim hDevice As Integer = 0
        Dim command(25) As Byte
        Dim readBuffer(25) As Byte
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            command(1) = 12
            For i = 2 To 9
                command(i) = inBuffer(i - 2 + offset)
            Next
            If Not HidWrite(hDevice, command, 9) Then
                CloseHandle(hDevice)
                ret = -93
            ElseIf Not HidRead(hDevice, readBuffer, 9) Then
                CloseHandle(hDevice)
                ret = -93
            Else
                CloseHandle(hDevice)
                For i = 0 To 7
                    outBuffer(i + offset) = readBuffer(i)
                Next
                If readBuffer(8) <> 85 Then
                    ret = -20
                Else
                    ret = 0
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Same as SetEncryptKeyPart but with opcode 13.
    ''' </summary>
    Private Function SetDecryptKeyPart(ByRef key() As Byte, ByVal part As Byte, ByVal path As String, ByVal offset As Short) As Integer
        Dim ret As Integer
        Dim i As Short
        Dim hDevice As Integer = 0
        Dim command(30) As Byte
        Dim readBuffer(25) As Byte
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            command(1) = 13
            command(2) = part
            For i = 0 To 7
                command(3 + i) = key(i + offset)
            Next
            If Not HidWrite(hDevice, command, 11) Then
                CloseHandle(hDevice)
                ret = -93
            ElseIf Not HidRead(hDevice, readBuffer, 2) Then
                CloseHandle(hDevice)
                ret = -94
            Else
                CloseHandle(hDevice)
                If readBuffer(0) <> 0 Then
                    ret = -82
                Else
                    ret = 0
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Same exchange as GetVersion with opcode 5.
    ''' </summary>
    Private Function GetSubVersion(ByRef version As Short, ByVal path As String) As Integer
        Dim ret As Integer
        Dim command(25) As Byte
        Dim readBuffer(25) As Byte
        Dim hDevice As Integer = 0
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            command(1) = 5
            If Not HidWrite(hDevice, command, 1) Then
                CloseHandle(hDevice)
                ret = -93
            ElseIf Not HidRead(hDevice, readBuffer, 1) Then
                CloseHandle(hDevice)
                ret = -93
            Else
                CloseHandle(hDevice)
                version = readBuffer(0)
                ret = 0
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sends up to 8 data bytes with opcode 6, authorised by the password; the address bytes go out
    ''' as zero.
    ''' </summary>
    Private Function WriteUserKey(ByRef data() As Byte, ByVal address As Short, ByVal length As Short, ByRef password() As Byte, ByVal path As String) As Integer
        Dim i As Short
        Dim ret As Integer
        Dim command(25) As Byte
        Dim hDevice As Integer = 0
        Dim readBuffer(25) As Byte
        If length > 8 Then
            ret = -87
        ElseIf OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            ' The command layout matches WriteBlock, with the data from byte 13 and the length in
            ' byte 4.
            command(1) = 6
            command(2) = 0
            command(3) = 0
            command(4) = CByte(length)
            For i = 0 To 7
                command(5 + i) = password(i)
            Next
            For i = 0 To CShort(length - 1)
                command(13 + i) = data(i)
            Next
            If Not HidWrite(hDevice, command, CShort(13 + length)) Then
                CloseHandle(hDevice)
                ret = -93
            ElseIf Not HidRead(hDevice, readBuffer, 2) Then
                CloseHandle(hDevice)
                ret = -93
            Else
                CloseHandle(hDevice)
                If readBuffer(0) <> 0 Then
                    ret = -82
                Else
                    ret = 0
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Sends the eight bytes built from oldHigh and oldLow with opcode 6, authorised by the bytes
    ''' built from newHigh and newLow.
    ''' </summary>
    Public Function RunKeyedCommand(ByVal newHigh As String, ByVal newLow As String, ByVal oldHigh As String, ByVal oldLow As String, ByVal path As String) As Integer
        Dim ret As Integer
        Dim newPassword(8) As Byte
        Dim oldPassword(8) As Byte
        BuildPassword(newHigh, newLow, newPassword)
        BuildPassword(oldHigh, oldLow, oldPassword)
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        ret = WriteUserKey(oldPassword, 0, 8, newPassword, path)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

    ''' <summary>
    ''' Sends eight key bytes with opcode 7 and reads nine reply bytes, of which only the first is
    ''' checked and must be zero.
    ''' </summary>
    Private Function WriteIdKey(ByRef key() As Byte, ByVal path As String) As Integer
        Dim ret As Integer
        Dim i As Short
        Dim hDevice As Integer = 0
        Dim command(25) As Byte
        Dim readBuffer(25) As Byte
        If OpenDevice(hDevice, path) <> 0 Then
            ret = -92
        Else
            command(1) = 7
            For i = 2 To 9
                command(i) = key(i - 2)
            Next
            If Not HidWrite(hDevice, command, 9) Then
                CloseHandle(hDevice)
                ret = -93
            ElseIf Not HidRead(hDevice, readBuffer, 9) Then
                CloseHandle(hDevice)
                ret = -93
            Else
                CloseHandle(hDevice)
                If readBuffer(0) <> 0 Then
                    ret = -82
                Else
                    ret = 0
                End If
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Parses keyText and sends its first eight bytes through WriteIdKey under the semaphore.
    ''' </summary>
    Public Function ReadKeyValue(ByVal keyText As String, ByVal path As String) As Integer
        Dim ret As Integer
        Dim key() As Byte = Nothing
        Str_To_ByteArray(keyText, key)
        Dim hSemaphore As Integer = CreateSemaphore(0, 1, 1, StringDecoder.GetString(-2143503797))
        WaitForSingleObject(hSemaphore, -1)
        ret = WriteIdKey(key, path)
        Dim previousCount As Integer = 0
        ReleaseSemaphore(hSemaphore, 1, previousCount)
        CloseHandle(hSemaphore)
        Return ret
    End Function

#End Region

#Region "License"

    ''' <summary>
    ''' Sends challenge 1 and succeeds only if some device answers with the fixed 32-bit value.
    ''' </summary>
    Private Function CheckDeviceId() As Integer
        Dim path As String = String.Empty
        Return ReadDeviceStringAt(0, 1, -2077972163, path)
    End Function

    ''' <summary>
    ''' Reads a length byte at address and then that many bytes starting at address + 1, the same
    ''' layout WriteLicenseText uses at LicenseAddress.
    ''' </summary>
    Private Function ReadLengthPrefixedString(ByVal address As Integer, ByRef text As String, ByVal path As String) As Integer
        Dim result As Integer = 0
        Dim ret, length As Integer
        Dim lengthBuffer(1) As Byte
        ret = TransferDecryptedBlock(lengthBuffer, CShort(address), 1, ReadPasswordHigh, ReadPasswordLow, path)
        length = lengthBuffer(0)
        If ret <> 0 Then
            result = ret
        Else
            ret = ReadSizedString(text, CShort(address + 1), length, ReadPasswordHigh, ReadPasswordLow, path)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Looks through device indices 0 to 255 for one whose memory at address 0 holds MarkerText;
    ''' returns 0 on the first match, the enumeration error when devices run out, or -92.
    ''' </summary>
    Private Function FindMarkedDevice() As Integer
        Dim ret As Integer
        Dim index As Integer
        Dim path As String = String.Empty
        Dim text As String = String.Empty
        index = 0
        Do
            ret = ReadDeviceString(CShort(index), path)
            If ret <> 0 Then
                Return ret
            End If
            ' Reads exactly as many bytes as the marker's ANSI length, so a match means the stored
            ' bytes equal the marker.
            ret = ReadSizedString(text, 0, lstrlenA(MarkerText), ReadPasswordHigh, ReadPasswordLow, path)
            If ret = 0 And text = MarkerText Then
                Return 0
            End If
            index = index + 1
        Loop While index <= 255
        Return -92
    End Function

    ''' <summary>
    ''' Checks that some device's hardware encryption of a random string matches the software cipher
    ''' keyed with TextCipherKey; returns 0 for the first device that agrees.
    ''' </summary>
    Private Function VerifyEncryption() As Integer
        Dim ret As Integer
        Dim index As Integer
        Dim path As String = String.Empty
        ' Randomize seeds the VB Rnd generator that WriteLicenseText later uses for filler; the
        ' challenge itself comes from RandomNumberGenerator.
        Randomize()
        Dim randomBytes(3) As Byte
        Using generator As RandomNumberGenerator = RandomNumberGenerator.Create()
            generator.GetBytes(randomBytes)
        End Using
        ' Two 16-bit random halves, each reduced to 0..32767, are formatted with a decoded format
        ' and joined, so the challenge differs from call to call.
        Dim challenge As String = (BitConverter.ToUInt16(randomBytes, 0) Mod 32768).ToString(StringDecoder.GetString(-2143501941)) & (BitConverter.ToUInt16(randomBytes, 2) Mod 32768).ToString(StringDecoder.GetString(-2143501941))
        index = 0
        Do
            ret = ReadDeviceString(CShort(index), path)
            If ret <> 0 Then
                Return ret
            End If
            If CompareEncryption(challenge, path) = 0 Then
                Return 0
            End If
            index = index + 1
        Loop While index <= 255
        Return -92
    End Function

    ''' <summary>
    ''' Encrypts plain on the device and in software and returns 0 when the two formatted strings
    ''' are equal, -92 when they differ, or the device error.
    ''' </summary>
    Private Function CompareEncryption(ByVal plain As String, ByVal path As String) As Integer
        Dim result, ret As Integer
        Dim encrypted As String = String.Empty
        ret = ReadStoredString(plain, encrypted, path)
        If ret <> 0 Then
            result = ret
        Else
            ' Both sides use the same block layout and formatting, so any difference in the bytes
            ' shows up as a string mismatch.
            If EncryptText(plain, TextCipherKey).CompareTo(encrypted) = 0 Then
                ret = 0
            Else
                ret = -92
            End If
            result = ret
        End If
        Return result
    End Function

    Private Function ModuleVersion() As Integer
        Return 2
    End Function

    Public Sub ClearLongState(ByVal value As Long)
    End Sub

    ''' <summary>
    ''' Accepts the device only if a device path is found, the challenge check passes, a device
    ''' reproduces the software encryption and a device carries the marker; every step must pass in
    ''' that order.
    ''' </summary>
    Public Function IsDeviceAuthentic() As Boolean
        currentDevicePath = String.Empty
        Dim result As Boolean
        ' Stores the path of the first matching device, which the license read and write calls use
        ' afterwards.
        If ReadDeviceString(0, currentDevicePath) <> 0 Then
            result = False
        ElseIf CheckDeviceId() <> 0 Then
            result = False
        Else
            Dim ret As Integer = VerifyEncryption()
            ' A result of 1 is accepted as well as 0, both here and for the marker search below.
            If ret <> 0 AndAlso ret <> 1 Then
                result = False
            Else
                ret = FindMarkedDevice()
                If ret <> 0 AndAlso ret <> 1 Then
                    result = False
                Else
                    result = True
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Encrypts text with TextCipherKey and writes the layout marker, random filler, encrypted text
    ''' and then its length byte; returns True only if the text and length writes succeed.
    ''' </summary>
    Private Function WriteLicenseText(ByVal text As String) As Boolean
        Dim i As Integer
        Dim result As Boolean
        Dim filler() As Byte
        Dim encrypted As String = EncryptText(text, TextCipherKey)
        Dim length As Integer = lstrlenA(encrypted)
        ' The marker is written without its terminator, starting at address 0.
        RunSizedCommand(MarkerText, 0, WritePasswordHigh, WritePasswordLow, currentDevicePath)
        ' Sized to cover the addresses from the end of the marker through LicenseAddress; the
        ' length byte written later overwrites the last of them.
        filler = New Byte(LicenseAddress - MarkerText.Length) {}
        Dim lengthBuffer() As Byte
        For i = 0 To filler.Length - 1
            ' CByte rounds Rnd's result in [0, 1), so each filler byte is 0 or 1.
            filler(i) = CByte(Rnd())
        Next
        ' The filler is written through the chunked writer starting right after the marker.
        TransferEncryptedBlock(filler, CShort(MarkerText.Length), CShort(filler.Length), WritePasswordHigh, WritePasswordLow, currentDevicePath)
        lengthBuffer = New Byte(1) {}
        lengthBuffer(0) = CByte(length)
        ' The text is written before its length so the length byte changes only after the text
        ' write succeeded; CByte above throws if the encrypted text exceeds 255 characters.
        If RunSizedCommand(encrypted, CShort(LicenseAddress + 1), WritePasswordHigh, WritePasswordLow, currentDevicePath) <> 0 Then
            result = False
        ElseIf TransferEncryptedBlock(lengthBuffer, LicenseAddress, 1, WritePasswordHigh, WritePasswordLow, currentDevicePath) <> 0 Then
            result = False
        Else
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' Reads the length byte at LicenseAddress and then that many characters after it; any read
    ''' failure yields an empty string.
    ''' </summary>
    Private Function ReadLicenseText() As String
        Dim result, text As String
        Dim length As Integer
        Dim lengthBuffer(1) As Byte
        Dim ret As Integer = TransferDecryptedBlock(lengthBuffer, LicenseAddress, 1, ReadPasswordHigh, ReadPasswordLow, currentDevicePath)
        length = lengthBuffer(0)
        If ret <> 0 Then
            result = String.Empty
        Else
            text = String.Empty
            If ReadSizedString(text, CShort(LicenseAddress + 1), length, ReadPasswordHigh, ReadPasswordLow, currentDevicePath) <> 0 Then
                result = String.Empty
            Else
                result = text
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Stores the license number as the decoded prefix followed by the number zero-padded to six
    ''' digits; 42 is stored as the prefix followed by 000042, and negatives are stored as zero.
    ''' </summary>
    Public Function StoreLicenseNumber(ByVal number As Long) As Boolean
        ' PadLeft never shortens the text, so a number with more than six digits is stored in
        ' full.
        Return WriteLicenseText(LicensePrefix & CStr(Math.Max(0L, number)).PadLeft(6, "0"c))
    End Function

    ''' <summary>
    ''' Reads, decrypts and parses the stored license number; any failure surfaces as an exception
    ''' rather than a zero.
    ''' </summary>
    Public Function LoadLicenseNumber() As Long
        Dim number As Long = 0L
        Try
            Dim text As String = DecryptText(ReadLicenseText(), TextCipherKey)
            If Not text.StartsWith(LicensePrefix) Then
                Throw New Exception()
            End If
            ' Exactly six characters after the prefix are parsed, so a stored 1234567 loads as
            ' 123456.
            number = CLng(text.Substring(LicensePrefix.Length, 6))
        Catch ex As Exception
            Throw ex
        End Try
        Return number
    End Function

#End Region

#Region "Structures"

    ''' <summary>
    ''' 16-byte GUID laid out as byte arrays; only passed between HidD_GetHidGuid and the SetupAPI
    ''' calls, never read field by field.
    ''' </summary>
    Private Structure DeviceGuid
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public Data1() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public Data2() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public Data3() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public Data4() As Byte
    End Structure

    ''' <summary>
    ''' Receives the HID attributes; only VendorId and ProductId are read, in the device finders.
    ''' </summary>
    Private Structure DeviceAttributes
        Public Size As Integer
        Public VendorId As Short
        Public ProductId As Short
        Public VersionNumber As Short
    End Structure

    ''' <summary>
    ''' Receives the HID capabilities; FeatureReportByteLength is the only field read, to size
    ''' feature report transfers.
    ''' </summary>
    Private Structure HidCapabilities
        Public Usage As Short
        Public UsagePage As Short
        Public InputReportByteLength As Short
        Public OutputReportByteLength As Short
        Public FeatureReportByteLength As Short
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=16)> Public Reserved() As Short
        Public NumberLinkCollectionNodes As Short
        Public NumberInputButtonCaps As Short
        Public NumberInputValueCaps As Short
        Public NumberInputDataIndices As Short
        Public NumberOutputButtonCaps As Short
        Public NumberOutputValueCaps As Short
        Public NumberOutputDataIndices As Short
        Public NumberFeatureButtonCaps As Short
        Public NumberFeatureValueCaps As Short
        Public NumberFeatureDataIndices As Short
    End Structure

    Private Structure DeviceInterfaceData
        Public Size As Integer
        Public InterfaceClassGuid As DeviceGuid
        Public Flags As Integer
        Public Reserved As Integer
    End Structure

    ''' <summary>
    ''' Receives the interface path from SetupDiGetDeviceInterfaceDetailA; Size is the cbSize set
    ''' before each call and DevicePath is turned into a string.
    ''' </summary>
    Private Structure DeviceInterfaceDetail
        Public Size As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=255)> Public DevicePath() As Char
    End Structure

    ''' <summary>
    ''' Interface data used by FindDevice32 with a 4-byte Size.
    ''' </summary>
    Private Structure DeviceInterfaceInfo
        Public Size As Integer
        Public InterfaceClassGuid As DeviceGuid
        Public Flags As Integer
        Public Reserved As Integer
    End Structure

    ''' <summary>
    ''' Interface data used by FindDevice64; it differs from DeviceInterfaceInfo only in Size being
    ''' a Long.
    ''' </summary>
    Private Structure PackedDeviceInterfaceInfo
        Public Size As Long
        Public InterfaceClassGuid As DeviceGuid
        Public Flags As Integer
        Public Reserved As Integer
    End Structure

#End Region

End Module
