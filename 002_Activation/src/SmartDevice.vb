' Talks to a native smart-key library through P/Invoke so the application can find the key, set it
' up, and run calculations on it that store a value, read a usage range and read or set a clock.
' Every device call after discovery takes the DeviceId path string, so InitializeDevice or
' LoadDeviceId must fill it first. Each public operation fills fixed integer, float and string
' slots and hands them to a private Calc helper. That helper runs a byte block through CalEx, and
' the operation then reads its results back from the same slots. A nonzero status becomes text
' through GetErrorMessage and is shown in a message box, while callers get only True, False or a
' date.
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Carries state in DeviceId, so the instance that located the device is the one whose calculation
''' and read methods reach it. The decoded key and password fields are fixed per instance.
''' </summary>
Friend NotInheritable Class SmartDevice
    ''' <summary>
    ''' Path of the key as reported by FindPort or FindPort_2. It is passed as inPath to every
    ''' per-device native call and stays unset until InitializeDevice or LoadDeviceId assigns it.
    ''' </summary>
    Public DeviceId As String

    ''' <summary>
    ''' The four EncKey strings are decoded once per instance and handed together, in this order, to
    ''' WriteEncKey during InitializeDevice.
    ''' </summary>
    Private ReadOnly EncKey1 As String = StringDecoder.GetString(-2143505253)

    Private ReadOnly EncKey2 As String = StringDecoder.GetString(-2143505238)

    Private ReadOnly EncKey3 As String = StringDecoder.GetString(-2143505227)

    Private ReadOnly EncKey4 As String = StringDecoder.GetString(-2143505340)

    ''' <summary>
    ''' InitializeDevice installs this pair as the new write password. The SetReadPassword call
    ''' right after it uses the same pair to authorize itself, so the two uses must stay in step.
    ''' </summary>
    Private ReadOnly WritePasswordHigh As String = StringDecoder.GetString(-2143505321)

    Private ReadOnly WritePasswordLow As String = StringDecoder.GetString(-2143505306)

    ''' <summary>
    ''' This read password pair is written to the device as the last setup step.
    ''' </summary>
    Private ReadOnly ReadPasswordHigh As String = StringDecoder.GetString(-2143505295)

    Private ReadOnly ReadPasswordLow As String = StringDecoder.GetString(-2143505408)

    ''' <summary>
    ''' Searches for a key starting at the given index and writes its path into outPath, and
    ''' throughout this class a return of 0 is treated as success. The StringBuilder needs capacity
    ''' before the call because the native side fills it in place.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="FindPort", CharSet:=CharSet.Ansi)>
    Public Shared Function FindPort(ByVal start As Integer, ByVal outPath As StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' Like FindPort, but it also passes a byte buffer and a length to the native side along with
    ''' the search.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="FindPort_2", CharSet:=CharSet.Ansi)>
    Public Shared Function FindPort2(ByVal start As Integer, ByVal inData As Byte(), ByVal verifyData As Integer, ByVal outPath As StringBuilder) As Integer
    End Function

    ''' <summary>
    ''' Replaces the write password, and the old pair passed in has to be accepted by the device for
    ''' the change to go through.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="SetWritePassword", CharSet:=CharSet.Ansi)>
    Public Shared Function SetWritePassword(ByVal oldHigh As String, ByVal oldLow As String, ByVal newHigh As String, ByVal newLow As String, ByVal inPath As String) As Integer
    End Function

    ''' <summary>
    ''' Replaces the read password, authorized by the current write password pair rather than by an
    ''' old read pair.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="SetReadPassword", CharSet:=CharSet.Ansi)>
    Public Shared Function SetReadPassword(ByVal writeHigh As String, ByVal writeLow As String, ByVal newHigh As String, ByVal newLow As String, ByVal inPath As String) As Integer
    End Function

    ''' <summary>
    ''' Runs a block of algorithm bytes on the device at inPath with the given timeout. Eight
    ''' integers and eight floats pass ByRef in both directions, and eight StringBuilders act as
    ''' writable text buffers. Each Calc helper below is a thin adapter around this call.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="CalEx", CharSet:=CharSet.Ansi)>
    Public Shared Function CalEx(ByVal code As Byte(), ByVal codeLength As Integer, ByRef intArg0 As Integer, ByRef intArg1 As Integer, ByRef intArg2 As Integer, ByRef intArg3 As Integer, ByRef intArg4 As Integer, ByRef intArg5 As Integer, ByRef intArg6 As Integer, ByRef intArg7 As Integer, ByRef floatArg0 As Single, ByRef floatArg1 As Single, ByRef floatArg2 As Single, ByRef floatArg3 As Single, ByRef floatArg4 As Single, ByRef floatArg5 As Single, ByRef floatArg6 As Single, ByRef floatArg7 As Single, ByVal textArg0 As StringBuilder, ByVal textArg1 As StringBuilder, ByVal textArg2 As StringBuilder, ByVal textArg3 As StringBuilder, ByVal textArg4 As StringBuilder, ByVal textArg5 As StringBuilder, ByVal textArg6 As StringBuilder, ByVal textArg7 As StringBuilder, ByVal inPath As String, ByVal timeout As Integer) As Integer
    End Function

    ''' <summary>
    ''' Same argument layout as CalEx, except the algorithm is named by a file instead of being
    ''' passed as an in-memory byte buffer with its length.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="CalExByFile", CharSet:=CharSet.Ansi)>
    Public Shared Function CalExByFile(ByVal fileName As String, ByRef intArg0 As Integer, ByRef intArg1 As Integer, ByRef intArg2 As Integer, ByRef intArg3 As Integer, ByRef intArg4 As Integer, ByRef intArg5 As Integer, ByRef intArg6 As Integer, ByRef intArg7 As Integer, ByRef floatArg0 As Single, ByRef floatArg1 As Single, ByRef floatArg2 As Single, ByRef floatArg3 As Single, ByRef floatArg4 As Single, ByRef floatArg5 As Single, ByRef floatArg6 As Single, ByRef floatArg7 As Single, ByVal textArg0 As StringBuilder, ByVal textArg1 As StringBuilder, ByVal textArg2 As StringBuilder, ByVal textArg3 As StringBuilder, ByVal textArg4 As StringBuilder, ByVal textArg5 As StringBuilder, ByVal textArg6 As StringBuilder, ByVal textArg7 As StringBuilder, ByVal inPath As String, ByVal timeout As Integer) As Integer
    End Function

    ''' <summary>
    ''' The Yt read and write calls address device storage by a Short address and take a high and
    ''' low key pair plus the device path.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="YtWriteFloat", CharSet:=CharSet.Ansi)>
    Public Shared Function YtWriteFloat(ByVal value As Single, ByVal address As Short, ByVal highKey As String, ByVal lowKey As String, ByVal inPath As String) As Integer
    End Function

    <DllImport("YtSmart.dll", EntryPoint:="YtWriteLong", CharSet:=CharSet.Ansi)>
    Public Shared Function YtWriteLong(ByVal value As Integer, ByVal address As Short, ByVal highKey As String, ByVal lowKey As String, ByVal inPath As String) As Integer
    End Function

    <DllImport("YtSmart.dll", EntryPoint:="YtWriteEx", CharSet:=CharSet.Ansi)>
    Public Shared Function YtWriteEx(ByVal data As Byte(), ByVal address As Short, ByVal length As Short, ByVal highKey As String, ByVal lowKey As String, ByVal inPath As String) As Integer
    End Function

    <DllImport("YtSmart.dll", EntryPoint:="YtReadFloat", CharSet:=CharSet.Ansi)>
    Public Shared Function YtReadFloat(ByRef value As Single, ByVal address As Short, ByVal highKey As String, ByVal lowKey As String, ByVal inPath As String) As Integer
    End Function

    <DllImport("YtSmart.dll", EntryPoint:="YtReadLong", CharSet:=CharSet.Ansi)>
    Public Shared Function YtReadLong(ByRef value As Integer, ByVal address As Short, ByVal highKey As String, ByVal lowKey As String, ByVal inPath As String) As Integer
    End Function

    ''' <summary>
    ''' Unlike the StringBuilder-based string read, this one writes raw bytes into memory the caller
    ''' provides through an IntPtr. The caller must allocate at least length bytes there and release
    ''' them afterwards.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="YtReadEx", CharSet:=CharSet.Ansi)>
    Public Shared Function YtReadEx(ByVal address As Short, ByVal length As Short, ByVal highKey As String, ByVal lowKey As String, ByVal buffer As IntPtr, ByVal inPath As String) As Integer
    End Function

    <DllImport("YtSmart.dll", EntryPoint:="YtReadSting", CharSet:=CharSet.Ansi)>
    Public Shared Function YtReadSting(ByVal outString As StringBuilder, ByVal address As Short, ByVal length As Short, ByVal highKey As String, ByVal lowKey As String, ByVal inPath As String) As Integer
    End Function

    <DllImport("YtSmart.dll", EntryPoint:="YtWriteString", CharSet:=CharSet.Ansi)>
    Public Shared Function YtWriteString(ByVal value As String, ByVal address As Short, ByVal highKey As String, ByVal lowKey As String, ByVal inPath As String) As Integer
    End Function

    ''' <summary>
    ''' Reports the key's id and version through ByRef integers for the device at inPath.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="GetIDVersion", CharSet:=CharSet.Ansi)>
    Public Shared Function GetIDVersion(ByRef id As Integer, ByRef version As Integer, ByVal inPath As String) As Integer
    End Function

    <DllImport("YtSmart.dll", EntryPoint:="GetStringLenByByte", CharSet:=CharSet.Ansi)>
    Public Shared Function GetStringLenByByte(ByVal value As String) As Integer
    End Function

    ''' <summary>
    ''' Resets the device at inPath, and InitializeDevice calls it before writing any keys or
    ''' passwords.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="ReSet", CharSet:=CharSet.Ansi)>
    Public Shared Function ReSet(ByVal inPath As String) As Integer
    End Function

    ''' <summary>
    ''' Writes the four key parts to the device, authorized by four password strings passed ahead of
    ''' them.
    ''' </summary>
    <DllImport("YtSmart.dll", EntryPoint:="WriteEncKey", CharSet:=CharSet.Ansi)>
    Public Shared Function WriteEncKey(ByVal password1 As String, ByVal password2 As String, ByVal password3 As String, ByVal password4 As String, ByVal keyPart1 As String, ByVal keyPart2 As String, ByVal keyPart3 As String, ByVal keyPart4 As String, ByVal inPath As String) As Integer
    End Function

    ''' <summary>
    ''' Because the method is Shared, it cannot see DeviceId. It only reports whether FindPort from
    ''' index 0 returns 0 and throws away the path written into the buffer. The 256 spaces in the
    ''' initial content give the native side room to write that path.
    ''' </summary>
    Public Shared Function IsDeviceFound() As Boolean
        Dim yt As StringBuilder = New StringBuilder(Space(256))
        Dim result As Integer

        result = FindPort(0, yt)
        If result = 0 Then
            IsDeviceFound = True
        Else
            IsDeviceFound = False
        End If
    End Function
    ''' <summary>
    ''' Returns only the id that GetIDVersion writes for the current DeviceId. The version and the
    ''' call's status are not passed on, and id starts at 0 as a local Integer.
    ''' </summary>
    Public Function ReadIdVersion() As Integer
        Dim id As Integer, version As Integer
        GetIDVersion(id, version, DeviceId)
        ReadIdVersion = id
    End Function

    ''' <summary>
    ''' Sets up a key in a fixed order: locate it, reset it, write the encryption key parts, set the
    ''' write password, then set the read password. Each step ends the sequence with its own message
    ''' on the first nonzero status. If it stops part way, the device keeps whatever the earlier
    ''' steps already wrote, and nothing is returned to the caller.
    ''' </summary>
    Public Sub InitializeDevice()
        Dim yt As StringBuilder = New StringBuilder(Space(256))
        Dim result As Integer

        ' DeviceId is assigned only when FindPort returns 0, so after a failure here it keeps any
        ' earlier value.
        result = FindPort(0, yt)
        If result <> 0 Then
            System.Windows.MessageBox.Show(StringDecoder.GetString(-2143505389))
            Exit Sub
        Else
            DeviceId = yt.ToString
        End If

        ' This is the first call that depends on the DeviceId just assigned.
        result = ReSet(DeviceId)
        If result <> 0 Then
            System.Windows.MessageBox.Show(StringDecoder.GetString(-2143505370))
            Exit Sub
        End If

        ' The same decoded string is passed for all four password arguments, and the four key
        ' parts come from the EncKey fields.
        result = WriteEncKey(StringDecoder.GetString(-2143505353), StringDecoder.GetString(-2143505353), StringDecoder.GetString(-2143505353), StringDecoder.GetString(-2143505353), EncKey1, EncKey2, EncKey3, EncKey4, DeviceId)
        If result <> 0 Then
            System.Windows.MessageBox.Show(StringDecoder.GetString(-2143504954))
            Exit Sub
        End If

        ' The old pair given here is that same decoded string, so this step succeeds only if the
        ' device accepts that pair after the previous steps.
        result = SetWritePassword(StringDecoder.GetString(-2143505353), StringDecoder.GetString(-2143505353), WritePasswordHigh, WritePasswordLow, DeviceId)
        If result <> 0 Then
            System.Windows.MessageBox.Show(StringDecoder.GetString(-2143504925))
            Exit Sub
        End If

        ' This has to follow SetWritePassword because it authenticates with WritePasswordHigh and
        ' WritePasswordLow, the pair the previous step installed.
        result = SetReadPassword(WritePasswordHigh, WritePasswordLow, ReadPasswordHigh, ReadPasswordLow, DeviceId)
        If result <> 0 Then
            System.Windows.MessageBox.Show(StringDecoder.GetString(-2143504902))
            Exit Sub
        End If

        ' This line is reached only when all five steps returned 0.
        System.Windows.MessageBox.Show(StringDecoder.GetString(-2143505011))

    End Sub

    ''' <summary>
    ''' Runs the clock-writing algorithm with Value in integer slot 0 and the given time split into
    ''' year, day of year, hour, minute and second in slots 1 through 5. Status 0 returns True. Any
    ''' other status shows the mapped error text and returns False.
    ''' </summary>
    Public Function WriteClock(ByVal Value As Integer, ByVal Time As DateTime) As Boolean
        ' Each array declared with upper bound 8 has nine elements, but only indices 0 through 7
        ' are passed, matching the eight slots of each kind that CalEx takes.
        Dim ytAdr(8) As Integer
        Dim ytValue(8) As Single
        Dim ytString(8) As String
        Dim ytRes As Int16

        ytAdr(0) = Value
        ytAdr(1) = Time.Year
        ' Day of year is sent instead of month and day, which is the same form ReadDateTime
        ' rebuilds a date from.
        ytAdr(2) = Time.DayOfYear
        ytAdr(3) = Time.Hour
        ytAdr(4) = Time.Minute
        ytAdr(5) = Time.Second
        ' Array elements are passed one by one to ByRef parameters so the helper's writes land
        ' back in the arrays. The Integer status is narrowed to Int16 with CShort.
        ytRes = CShort(CalcWriteClock(ytAdr(0), ytAdr(1), ytAdr(2), ytAdr(3), ytAdr(4), ytAdr(5), ytAdr(6), ytAdr(7), ytValue(0), ytValue(1), ytValue(2), ytValue(3), ytValue(4), ytValue(5), ytValue(6), ytValue(7), ytString(0), ytString(1), ytString(2), ytString(3), ytString(4), ytString(5), ytString(6), ytString(7)))
        If ytRes = 0 Then
            WriteClock = True
        Else
            ' GetErrorMessage takes ErrorCode ByRef as Integer, so the Int16 status is widened
            ' into an Int32 local first. Copying it back leaves ytRes unchanged, since
            ' GetErrorMessage only reads the value, and the other methods repeat this pattern.
            Dim ytInt As Int32 = ytRes
            Dim ytStr As String = GetErrorMessage(ytInt, StringDecoder.GetString(-2143504992))
            ytRes = CShort(ytInt)
            System.Windows.MessageBox.Show(ytStr)
            WriteClock = False
        End If
    End Function

    ''' <summary>
    ''' Sends one integer in slot 0 to the value-writing algorithm, with every other slot zero or
    ''' Nothing. Status 0 returns True, and anything else shows the error text and returns False.
    ''' </summary>
    Public Function WriteDeviceValue(ByVal Value As Integer) As Boolean
        Dim ytAdr(8) As Integer
        Dim ytValue(8) As Single
        Dim ytString(8) As String
        Dim ytRes As Int16

        ytAdr(0) = Value
        ytRes = CShort(CalcWriteValue(ytAdr(0), ytAdr(1), ytAdr(2), ytAdr(3), ytAdr(4), ytAdr(5), ytAdr(6), ytAdr(7), ytValue(0), ytValue(1), ytValue(2), ytValue(3), ytValue(4), ytValue(5), ytValue(6), ytValue(7), ytString(0), ytString(1), ytString(2), ytString(3), ytString(4), ytString(5), ytString(6), ytString(7)))
        If ytRes = 0 Then
            WriteDeviceValue = True
        Else
            Dim ytInt As Int32 = ytRes
            Dim ytStr As String = GetErrorMessage(ytInt, StringDecoder.GetString(-2143504992))
            ytRes = CShort(ytInt)
            System.Windows.MessageBox.Show(ytStr)
            WriteDeviceValue = False
        End If
    End Function

    ''' <summary>
    ''' Reads two counts from the range algorithm: integer slot 1 becomes MaxCount and slot 3
    ''' becomes UsedCount. The ByRef outputs are written only when the status is 0 and the pair
    ''' passes the range check, so otherwise they keep the caller's values.
    ''' </summary>
    Public Function ReadRange(ByRef MaxCount As Integer, ByRef UsedCount As Integer) As Boolean
        Dim ytAdr(8) As Integer
        Dim ytValue(8) As Single
        Dim ytString(8) As String
        Dim ytRes As Int16

        ' All inputs to this call are zero or Nothing, and only slots 1 and 3 of the results are
        ' used afterwards.
        ytRes = CShort(CalcReadRange(ytAdr(0), ytAdr(1), ytAdr(2), ytAdr(3), ytAdr(4), ytAdr(5), ytAdr(6), ytAdr(7), ytValue(0), ytValue(1), ytValue(2), ytValue(3), ytValue(4), ytValue(5), ytValue(6), ytValue(7), ytString(0), ytString(1), ytString(2), ytString(3), ytString(4), ytString(5), ytString(6), ytString(7)))
        If ytRes = 0 Then
            ' Accepts a used count from -1 up to the maximum, with the maximum 0 or more. For
            ' example, max 10 with used 3 passes, max 0 with used -1 passes, and max 10 with used
            ' 11 fails. A rejection here returns False without a message, unlike a nonzero status.
            If ytAdr(3) < -1 OrElse ytAdr(1) < 0 OrElse ytAdr(3) > ytAdr(1) Then
                ReadRange = False
            Else
                MaxCount = ytAdr(1)
                UsedCount = ytAdr(3)
                ReadRange = True
            End If
        Else
            Dim ytInt As Int32 = ytRes
            Dim ytStr As String = GetErrorMessage(ytInt, StringDecoder.GetString(-2143504992))
            ytRes = CShort(ytInt)
            System.Windows.MessageBox.Show(ytStr)
            ReadRange = False
        End If
    End Function

    ''' <summary>
    ''' Rebuilds a DateTime from the device clock. Integer slot 0 holds the year, slot 1 the day of
    ''' year, and slots 2 to 4 the hour, minute and second. A nonzero status or values that DateTime
    ''' rejects make the method return the default DateTime.
    ''' </summary>
    Public Function ReadDateTime() As DateTime
        Dim ytAdr(8) As Integer
        Dim ytValue(8) As Single
        Dim ytString(8) As String
        Dim ytRes As Int16

        ' This call sends only zero and Nothing slots, and the clock fields come back through the
        ' ByRef integer slots.
        ytRes = CShort(CalcReadDateTime(ytAdr(0), ytAdr(1), ytAdr(2), ytAdr(3), ytAdr(4), ytAdr(5), ytAdr(6), ytAdr(7), ytValue(0), ytValue(1), ytValue(2), ytValue(3), ytValue(4), ytValue(5), ytValue(6), ytValue(7), ytString(0), ytString(1), ytString(2), ytString(3), ytString(4), ytString(5), ytString(6), ytString(7)))
        Dim clock As DateTime
        ' Assigning Nothing to a DateTime gives its default value, midnight of year 1, which every
        ' failure path returns.
        clock = Nothing
        If ytRes = 0 Then
            Try
                ' Building January 1 of the year and then adding days turns the day of year into a
                ' date. An out-of-range year, hour, minute or second throws here, and the empty
                ' Catch keeps the default value without showing a message.
                clock = New DateTime(ytAdr(0), 1, 1, ytAdr(2), ytAdr(3), ytAdr(4))
                ' Day of year 32 adds 31 days to January 1 and lands on February 1. In a leap
                ' year, day 60 adds 59 days and lands on February 29.
                clock = clock.AddDays(ytAdr(1) - 1)
            Catch ex As Exception
            End Try
        Else
            Dim ytInt As Int32 = ytRes
            Dim ytStr As String = GetErrorMessage(ytInt, StringDecoder.GetString(-2143504992))
            ytRes = CShort(ytInt)
            System.Windows.MessageBox.Show(ytStr)
        End If
        Return clock
    End Function

    ''' <summary>
    ''' Sends the PC's current local time in slots 1 through 5, in the same layout WriteClock uses,
    ''' but leaves slot 0 at 0. The value the device returns in slot 0 then decides the outcome.
    ''' </summary>
    Public Function SyncClock() As Boolean
        Dim ytAdr(8) As Integer
        Dim ytValue(8) As Single
        Dim ytString(8) As String
        Dim ytRes As Int16

        ytAdr(1) = Now.Year
        ytAdr(2) = Now.DayOfYear
        ytAdr(3) = Now.Hour
        ytAdr(4) = Now.Minute
        ytAdr(5) = Now.Second
        ytRes = CShort(CalcSyncClock(ytAdr(0), ytAdr(1), ytAdr(2), ytAdr(3), ytAdr(4), ytAdr(5), ytAdr(6), ytAdr(7), ytValue(0), ytValue(1), ytValue(2), ytValue(3), ytValue(4), ytValue(5), ytValue(6), ytValue(7), ytString(0), ytString(1), ytString(2), ytString(3), ytString(4), ytString(5), ytString(6), ytString(7)))
        ' Status -43 is handled like 0, so the slot 0 result is still checked. GetErrorMessage
        ' also has its own text for -43.
        If ytRes = 0 OrElse ytRes = -43 Then
            ' Zero or a positive value in slot 0 counts as success, and -2 or -3 shows a specific
            ' message. Any other negative value returns False without a message.
            If ytAdr(0) >= 0 Then
                SyncClock = True
            ElseIf ytAdr(0) = -2 OrElse ytAdr(0) = -3 Then
                System.Windows.MessageBox.Show(StringDecoder.GetString(-2143504961))
                SyncClock = False
            Else
                SyncClock = False
            End If
        Else
            Dim ytInt As Int32 = ytRes
            Dim ytStr As String = GetErrorMessage(ytInt, StringDecoder.GetString(-2143504992))
            ytRes = CShort(ytInt)
            System.Windows.MessageBox.Show(ytStr)
            SyncClock = False
        End If
    End Function

    ''' <summary>
    ''' Converts a byte buffer with Encoding.Default and strips trailing NUL characters, so a
    ''' fixed-size buffer that was only partly filled yields just its text. NULs that come before
    ''' the last non-NUL character are kept.
    ''' </summary>
    Public Function DecodeString(ByVal Value As Byte()) As String
        Dim ytStr As String
        Dim charsToTrim() As Char = {ChrW(0), ChrW(0)}

        ytStr = System.Text.Encoding.Default.GetString(Value).TrimEnd(charsToTrim)

        Return ytStr

    End Function
    ''' <summary>
    ''' Copies the Encoding.Default bytes of KeySrc into the start of Value and leaves the later
    ''' bytes of Value unchanged. A string longer than 50 bytes returns False and copies nothing.
    ''' Value must already be at least as long as the encoded bytes.
    ''' </summary>
    Public Function EncodeString(ByVal Value() As Byte, ByVal KeySrc As String) As Boolean
        Dim index As Integer
        Try
            Dim ytStr As Byte() = System.Text.Encoding.Default.GetBytes(KeySrc)
            If ytStr.Length > 50 Then
                EncodeString = False
                Exit Function
            Else
                ' The loop runs from 1 and indexes with index - 1 on both sides, so it covers
                ' positions 0 through Length - 1 of both arrays.
                For index = 1 To ytStr.Length
                    Value(index - 1) = ytStr(index - 1)
                Next
            End If
        Catch
            EncodeString = True
            Exit Function
        End Try
        EncodeString = True
    End Function
    ''' <summary>
    ''' Locates a key through FindPort_2 and stores whatever path came back in DeviceId. The raw
    ''' status is returned without any message, so the caller decides what a nonzero result means.
    ''' DeviceId is assigned even when the status is nonzero.
    ''' </summary>
    Public Function LoadDeviceId() As Integer
        Dim ytSNo As StringBuilder
        ' Placeholder for the 26-byte device key.
        Dim byKey As Byte() = New Byte(25) {}
        Dim result As Integer


        ' The empty builder with capacity 260 gives the native side room to write the path.
        ytSNo = New StringBuilder(String.Empty, 260)

        ' The 26 passed as the length matches byKey, whose upper bound of 25 gives 26 bytes.
        result = FindPort2(0, byKey, 26, ytSNo)
        DeviceId = ytSNo.ToString()
        LoadDeviceId = result
    End Function

    ''' <summary>
    ''' Each Calc helper follows one pattern. It copies the string slots into StringBuilders of
    ''' capacity 50 so native code can write text back, and it runs CalEx with its own code buffer
    ''' and that buffer's exact length. It then copies the builders back into the ByRef strings.
    ''' This one uses a 1002-byte buffer and is called by SyncClock.
    ''' </summary>
    Private Function CalcSyncClock(ByRef intArg0 As Integer, ByRef intArg1 As Integer, ByRef intArg2 As Integer, ByRef intArg3 As Integer, ByRef intArg4 As Integer, ByRef intArg5 As Integer, ByRef intArg6 As Integer, ByRef intArg7 As Integer, ByRef floatArg0 As Single, ByRef floatArg1 As Single, ByRef floatArg2 As Single, ByRef floatArg3 As Single, ByRef floatArg4 As Single, ByRef floatArg5 As Single, ByRef floatArg6 As Single, ByRef floatArg7 As Single, ByRef textArg0 As String, ByRef textArg1 As String, ByRef textArg2 As String, ByRef textArg3 As String, ByRef textArg4 As String, ByRef textArg5 As String, ByRef textArg6 As String, ByRef textArg7 As String) As Integer
        ' Placeholder for the device's encrypted algorithm data.
        Dim code As Byte() = New Byte(1001) {}
        ' Callers pass string slots that are still Nothing. The StringBuilder constructor treats a
        ' null initial value as empty, so these lines still produce empty builders of capacity 50.
        Dim builder0 As StringBuilder = New StringBuilder(textArg0, 50)
        Dim builder1 As StringBuilder = New StringBuilder(textArg1, 50)
        Dim builder2 As StringBuilder = New StringBuilder(textArg2, 50)
        Dim builder3 As StringBuilder = New StringBuilder(textArg3, 50)
        Dim builder4 As StringBuilder = New StringBuilder(textArg4, 50)
        Dim builder5 As StringBuilder = New StringBuilder(textArg5, 50)
        Dim builder6 As StringBuilder = New StringBuilder(textArg6, 50)
        Dim builder7 As StringBuilder = New StringBuilder(textArg7, 50)
        ' The length argument has to equal the code buffer's size, 1002 here. DeviceId must
        ' already hold the device path, and 20000 is the timeout handed to the native call.
        Dim result As Integer = CalEx(code, 1002, intArg0, intArg1, intArg2, intArg3, intArg4, intArg5, intArg6, intArg7, floatArg0, floatArg1, floatArg2, floatArg3, floatArg4, floatArg5, floatArg6, floatArg7, builder0, builder1, builder2, builder3, builder4, builder5, builder6, builder7, DeviceId, 20000)
        ' The builders are read back after the call so any text the device wrote reaches the
        ' caller's string slots, although the public methods here read only the integer slots.
        textArg0 = builder0.ToString()
        textArg1 = builder1.ToString()
        textArg2 = builder2.ToString()
        textArg3 = builder3.ToString()
        textArg4 = builder4.ToString()
        textArg5 = builder5.ToString()
        textArg6 = builder6.ToString()
        textArg7 = builder7.ToString()
        Return result
    End Function

    ''' <summary>
    ''' Follows the same pattern as CalcSyncClock with a 66-byte code buffer and is called by
    ''' ReadRange.
    ''' </summary>
    Private Function CalcReadRange(ByRef intArg0 As Integer, ByRef intArg1 As Integer, ByRef intArg2 As Integer, ByRef intArg3 As Integer, ByRef intArg4 As Integer, ByRef intArg5 As Integer, ByRef intArg6 As Integer, ByRef intArg7 As Integer, ByRef floatArg0 As Single, ByRef floatArg1 As Single, ByRef floatArg2 As Single, ByRef floatArg3 As Single, ByRef floatArg4 As Single, ByRef floatArg5 As Single, ByRef floatArg6 As Single, ByRef floatArg7 As Single, ByRef textArg0 As String, ByRef textArg1 As String, ByRef textArg2 As String, ByRef textArg3 As String, ByRef textArg4 As String, ByRef textArg5 As String, ByRef textArg6 As String, ByRef textArg7 As String) As Integer
        ' Placeholder for the device's encrypted algorithm data.
        Dim code As Byte() = New Byte(65) {}
        Dim builder0 As StringBuilder = New StringBuilder(textArg0, 50)
        Dim builder1 As StringBuilder = New StringBuilder(textArg1, 50)
        Dim builder2 As StringBuilder = New StringBuilder(textArg2, 50)
        Dim builder3 As StringBuilder = New StringBuilder(textArg3, 50)
        Dim builder4 As StringBuilder = New StringBuilder(textArg4, 50)
        Dim builder5 As StringBuilder = New StringBuilder(textArg5, 50)
        Dim builder6 As StringBuilder = New StringBuilder(textArg6, 50)
        Dim builder7 As StringBuilder = New StringBuilder(textArg7, 50)
        Dim result As Integer = CalEx(code, 66, intArg0, intArg1, intArg2, intArg3, intArg4, intArg5, intArg6, intArg7, floatArg0, floatArg1, floatArg2, floatArg3, floatArg4, floatArg5, floatArg6, floatArg7, builder0, builder1, builder2, builder3, builder4, builder5, builder6, builder7, DeviceId, 20000)
        textArg0 = builder0.ToString()
        textArg1 = builder1.ToString()
        textArg2 = builder2.ToString()
        textArg3 = builder3.ToString()
        textArg4 = builder4.ToString()
        textArg5 = builder5.ToString()
        textArg6 = builder6.ToString()
        textArg7 = builder7.ToString()
        Return result
    End Function

    ''' <summary>
    ''' Follows the same pattern with its own 66-byte code buffer and is called by WriteDeviceValue.
    ''' </summary>
    Private Function CalcWriteValue(ByRef intArg0 As Integer, ByRef intArg1 As Integer, ByRef intArg2 As Integer, ByRef intArg3 As Integer, ByRef intArg4 As Integer, ByRef intArg5 As Integer, ByRef intArg6 As Integer, ByRef intArg7 As Integer, ByRef floatArg0 As Single, ByRef floatArg1 As Single, ByRef floatArg2 As Single, ByRef floatArg3 As Single, ByRef floatArg4 As Single, ByRef floatArg5 As Single, ByRef floatArg6 As Single, ByRef floatArg7 As Single, ByRef textArg0 As String, ByRef textArg1 As String, ByRef textArg2 As String, ByRef textArg3 As String, ByRef textArg4 As String, ByRef textArg5 As String, ByRef textArg6 As String, ByRef textArg7 As String) As Integer
        ' Placeholder for the device's encrypted algorithm data.
        Dim code As Byte() = New Byte(65) {}
        Dim builder0 As StringBuilder = New StringBuilder(textArg0, 50)
        Dim builder1 As StringBuilder = New StringBuilder(textArg1, 50)
        Dim builder2 As StringBuilder = New StringBuilder(textArg2, 50)
        Dim builder3 As StringBuilder = New StringBuilder(textArg3, 50)
        Dim builder4 As StringBuilder = New StringBuilder(textArg4, 50)
        Dim builder5 As StringBuilder = New StringBuilder(textArg5, 50)
        Dim builder6 As StringBuilder = New StringBuilder(textArg6, 50)
        Dim builder7 As StringBuilder = New StringBuilder(textArg7, 50)
        Dim result As Integer = CalEx(code, 66, intArg0, intArg1, intArg2, intArg3, intArg4, intArg5, intArg6, intArg7, floatArg0, floatArg1, floatArg2, floatArg3, floatArg4, floatArg5, floatArg6, floatArg7, builder0, builder1, builder2, builder3, builder4, builder5, builder6, builder7, DeviceId, 20000)
        textArg0 = builder0.ToString()
        textArg1 = builder1.ToString()
        textArg2 = builder2.ToString()
        textArg3 = builder3.ToString()
        textArg4 = builder4.ToString()
        textArg5 = builder5.ToString()
        textArg6 = builder6.ToString()
        textArg7 = builder7.ToString()
        Return result
    End Function

    ''' <summary>
    ''' Follows the same pattern with a 178-byte code buffer and is called by WriteClock.
    ''' </summary>
    Private Function CalcWriteClock(ByRef intArg0 As Integer, ByRef intArg1 As Integer, ByRef intArg2 As Integer, ByRef intArg3 As Integer, ByRef intArg4 As Integer, ByRef intArg5 As Integer, ByRef intArg6 As Integer, ByRef intArg7 As Integer, ByRef floatArg0 As Single, ByRef floatArg1 As Single, ByRef floatArg2 As Single, ByRef floatArg3 As Single, ByRef floatArg4 As Single, ByRef floatArg5 As Single, ByRef floatArg6 As Single, ByRef floatArg7 As Single, ByRef textArg0 As String, ByRef textArg1 As String, ByRef textArg2 As String, ByRef textArg3 As String, ByRef textArg4 As String, ByRef textArg5 As String, ByRef textArg6 As String, ByRef textArg7 As String) As Integer
        ' Placeholder for the device's encrypted algorithm data.
        Dim code As Byte() = New Byte(177) {}
        Dim builder0 As StringBuilder = New StringBuilder(textArg0, 50)
        Dim builder1 As StringBuilder = New StringBuilder(textArg1, 50)
        Dim builder2 As StringBuilder = New StringBuilder(textArg2, 50)
        Dim builder3 As StringBuilder = New StringBuilder(textArg3, 50)
        Dim builder4 As StringBuilder = New StringBuilder(textArg4, 50)
        Dim builder5 As StringBuilder = New StringBuilder(textArg5, 50)
        Dim builder6 As StringBuilder = New StringBuilder(textArg6, 50)
        Dim builder7 As StringBuilder = New StringBuilder(textArg7, 50)
        Dim result As Integer = CalEx(code, 178, intArg0, intArg1, intArg2, intArg3, intArg4, intArg5, intArg6, intArg7, floatArg0, floatArg1, floatArg2, floatArg3, floatArg4, floatArg5, floatArg6, floatArg7, builder0, builder1, builder2, builder3, builder4, builder5, builder6, builder7, DeviceId, 20000)
        textArg0 = builder0.ToString()
        textArg1 = builder1.ToString()
        textArg2 = builder2.ToString()
        textArg3 = builder3.ToString()
        textArg4 = builder4.ToString()
        textArg5 = builder5.ToString()
        textArg6 = builder6.ToString()
        textArg7 = builder7.ToString()
        Return result
    End Function

    ''' <summary>
    ''' Follows the same pattern with a 162-byte code buffer and is called by ReadDateTime.
    ''' </summary>
    Private Function CalcReadDateTime(ByRef intArg0 As Integer, ByRef intArg1 As Integer, ByRef intArg2 As Integer, ByRef intArg3 As Integer, ByRef intArg4 As Integer, ByRef intArg5 As Integer, ByRef intArg6 As Integer, ByRef intArg7 As Integer, ByRef floatArg0 As Single, ByRef floatArg1 As Single, ByRef floatArg2 As Single, ByRef floatArg3 As Single, ByRef floatArg4 As Single, ByRef floatArg5 As Single, ByRef floatArg6 As Single, ByRef floatArg7 As Single, ByRef textArg0 As String, ByRef textArg1 As String, ByRef textArg2 As String, ByRef textArg3 As String, ByRef textArg4 As String, ByRef textArg5 As String, ByRef textArg6 As String, ByRef textArg7 As String) As Integer
        ' Placeholder for the device's encrypted algorithm data.
        Dim code As Byte() = New Byte(161) {}
        Dim builder0 As StringBuilder = New StringBuilder(textArg0, 50)
        Dim builder1 As StringBuilder = New StringBuilder(textArg1, 50)
        Dim builder2 As StringBuilder = New StringBuilder(textArg2, 50)
        Dim builder3 As StringBuilder = New StringBuilder(textArg3, 50)
        Dim builder4 As StringBuilder = New StringBuilder(textArg4, 50)
        Dim builder5 As StringBuilder = New StringBuilder(textArg5, 50)
        Dim builder6 As StringBuilder = New StringBuilder(textArg6, 50)
        Dim builder7 As StringBuilder = New StringBuilder(textArg7, 50)
        Dim result As Integer = CalEx(code, 162, intArg0, intArg1, intArg2, intArg3, intArg4, intArg5, intArg6, intArg7, floatArg0, floatArg1, floatArg2, floatArg3, floatArg4, floatArg5, floatArg6, floatArg7, builder0, builder1, builder2, builder3, builder4, builder5, builder6, builder7, DeviceId, 20000)
        textArg0 = builder0.ToString()
        textArg1 = builder1.ToString()
        textArg2 = builder2.ToString()
        textArg3 = builder3.ToString()
        textArg4 = builder4.ToString()
        textArg5 = builder5.ToString()
        textArg6 = builder6.ToString()
        textArg7 = builder7.ToString()
        Return result
    End Function

    ''' <summary>
    ''' Builds the text shown to the user: Prefix followed by a fixed message for each status code
    ''' that has its own case. Codes without a case, such as -4 or -58 through -62, fall to Case
    ''' Else. ErrorCode is declared ByRef but is only read.
    ''' </summary>
    Public Function GetErrorMessage(ByRef ErrorCode As Integer, ByVal Prefix As String) As String
        Dim message As String = Prefix
        Select Case ErrorCode
            Case -1
                message &= StringDecoder.GetString(-2143505072)
            Case -2
                message &= StringDecoder.GetString(-2143505047)
            Case -3
                message &= StringDecoder.GetString(-2143505152)
            Case -5
                message &= StringDecoder.GetString(-2143505121)
            Case -6
                message &= StringDecoder.GetString(-2143504704)
            Case -7
                message &= StringDecoder.GetString(-2143504667)
            Case -8
                message &= StringDecoder.GetString(-2143504760)
            Case -9
                message &= StringDecoder.GetString(-2143504723)
            Case -10
                message &= StringDecoder.GetString(-2143504820)
            Case -11
                message &= StringDecoder.GetString(-2143504795)
            Case -12
                message &= StringDecoder.GetString(-2143504894)
            Case -13
                message &= StringDecoder.GetString(-2143504879)
            Case -14
                message &= StringDecoder.GetString(-2143504848)
            Case -15
                message &= StringDecoder.GetString(-2143504431)
            Case -16
                message &= StringDecoder.GetString(-2143504400)
            Case -17
                message &= StringDecoder.GetString(-2143504503)
            Case -18
                message &= StringDecoder.GetString(-2143504480)
            Case -19
                message &= StringDecoder.GetString(-2143504457)
            Case -20
                message &= StringDecoder.GetString(-2143504562)
            Case -21
                message &= StringDecoder.GetString(-2143504543)
            Case -22
                message &= StringDecoder.GetString(-2143504640)
            Case -23
                message &= StringDecoder.GetString(-2143506197)
            Case -24
                message &= StringDecoder.GetString(-2143506346)
            Case -25
                message &= StringDecoder.GetString(-2143506317)
            Case -26
                message &= StringDecoder.GetString(-2143506430)
            Case -27
                message &= StringDecoder.GetString(-2143506403)
            Case -28
                message &= StringDecoder.GetString(-2143506372)
            Case -29
                message &= StringDecoder.GetString(-2143505967)
            Case -30
                message &= StringDecoder.GetString(-2143505942)
            Case -31
                message &= StringDecoder.GetString(-2143506033)
            Case -32
                message &= StringDecoder.GetString(-2143506012)
            Case -33
                message &= StringDecoder.GetString(-2143505985)
            Case -34
                message &= StringDecoder.GetString(-2143506066)
            Case -35
                message &= StringDecoder.GetString(-2143506161)
            Case -36
                message &= StringDecoder.GetString(-2143506132)
            Case -37
                message &= StringDecoder.GetString(-2143505723)
            Case -38
                message &= StringDecoder.GetString(-2143505686)
            Case -39
                message &= StringDecoder.GetString(-2143505675)
            Case -40
                message &= StringDecoder.GetString(-2143505784)
            Case -41
                message &= StringDecoder.GetString(-2143505765)
            Case -42
                message &= StringDecoder.GetString(-2143505826)
            Case -43
                message &= StringDecoder.GetString(-2143505893)
            Case -44
                message &= StringDecoder.GetString(-2143505858)
            Case -45
                message &= StringDecoder.GetString(-2143505451)
            Case -46
                message &= StringDecoder.GetString(-2143505432)
            Case -47
                message &= StringDecoder.GetString(-2143505523)
            Case -48
                message &= StringDecoder.GetString(-2143505504)
            Case -49
                message &= StringDecoder.GetString(-2143505481)
            Case -50
                message &= StringDecoder.GetString(-2143505574)
            Case -51
                message &= StringDecoder.GetString(-2143505659)
            Case -52
                message &= StringDecoder.GetString(-2143505626)
            Case -53
                message &= StringDecoder.GetString(-2143503137)
            Case -54
                message &= StringDecoder.GetString(-2143503204)
            Case -55
                message &= StringDecoder.GetString(-2143503295)
            Case -56
                message &= StringDecoder.GetString(-2143503258)
            Case -57
                message &= StringDecoder.GetString(-2143503233)
            Case -63
                message &= StringDecoder.GetString(-2143503338)
            Case -64
                message &= StringDecoder.GetString(-2143503315)
            Case -65
                message &= StringDecoder.GetString(-2143502904)
            Case -66
                message &= StringDecoder.GetString(-2143502969)
            Case -67
                message &= StringDecoder.GetString(-2143503022)
            Case -68
                message &= StringDecoder.GetString(-2143503097)
            Case -69
                message &= StringDecoder.GetString(-2143502654)
            Case -70
                message &= StringDecoder.GetString(-2143502631)
            Case -71
                message &= StringDecoder.GetString(-2143502604)
            Case -72
                message &= StringDecoder.GetString(-2143502687)
            Case -73
                message &= StringDecoder.GetString(-2143502664)
            Case -74
                message &= StringDecoder.GetString(-2143502753)
            Case -75
                message &= StringDecoder.GetString(-2143502722)
            Case -76
                message &= StringDecoder.GetString(-2143502819)
            Case -77
                message &= StringDecoder.GetString(-2143502394)
            Case -78
                message &= StringDecoder.GetString(-2143502349)
            Case -79
                message &= StringDecoder.GetString(-2143502434)
            Case -80
                message &= StringDecoder.GetString(-2143502523)
            Case -81
                message &= StringDecoder.GetString(-2143502486)
            Case -82
                message &= StringDecoder.GetString(-2143502581)
            Case -252
                message &= StringDecoder.GetString(-2143502550)
            Case -1088
                message &= StringDecoder.GetString(-2143502533)
            Case -1089
                message &= StringDecoder.GetString(-2143504178)
            Case -1092
                message &= StringDecoder.GetString(-2143504163)
            Case -1093
                message &= StringDecoder.GetString(-2143504132)
            Case -1095
                message &= StringDecoder.GetString(-2143504235)
            Case -1097
                message &= StringDecoder.GetString(-2143504212)
            Case -1098
                message &= StringDecoder.GetString(-2143504319)
            Case -1099
                message &= StringDecoder.GetString(-2143504290)
            Case -2002
                message &= StringDecoder.GetString(-2143504377)
            Case -2003
                message &= StringDecoder.GetString(-2143504356)
            Case -2005
                message &= StringDecoder.GetString(-2143503921)
            Case -2006
                message &= StringDecoder.GetString(-2143503892)
            Case -2009
                message &= StringDecoder.GetString(-2143503983)
            Case -1052
                message &= StringDecoder.GetString(-2143503960)
            Case -1053
                message &= StringDecoder.GetString(-2143504055)
            Case Else
                ' Str puts a leading space before a non-negative number but only a minus sign
                ' before a negative one. An unlisted code of -4 is therefore appended as "-4"
                ' right after the generic text.
                message = message & StringDecoder.GetString(-2143504022) & Str(ErrorCode)
        End Select
        Return message
    End Function

End Class
