Imports System.IO
Imports System.Management
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Derives machine identifiers from hardware values read through WMI: the serial of the physical
''' disk behind the system drive, then, if that is empty, two fallback sources. The raw value may be
''' reordered or re-encoded, then hashed with MD5 after a fixed prefix. A leading digit records the
''' source: 1 for disk, 2 and 3 for the fallbacks. The result is grouped in fives by a separator,
''' and the primary and secondary IDs are cached after their first non-empty computation.
''' </summary>
Friend NotInheritable Class MachineIdProvider

    ''' <summary>
    ''' Empty means not yet computed. When every source fails the builder returns an empty string,
    ''' so the next call retries instead of caching the failure.
    ''' </summary>
    Private Shared PlatformSN As String = String.Empty

    Private Shared ComputerKey As String = String.Empty

    Public Shared Function GetPrimaryId() As String
        If String.IsNullOrEmpty(PlatformSN) Then
            PlatformSN = BuildId(True)
        End If
        Return PlatformSN
    End Function

    Public Shared Function GetSecondaryId() As String
        If String.IsNullOrEmpty(ComputerKey) Then
            ComputerKey = BuildId(False)
        End If
        Return ComputerKey
    End Function

    ''' <summary>
    ''' 改进后获取序列号的方法
    ''' </summary>
    Public Shared Function GetIdWithMode(NumberZero As Integer) As String
        Dim sk As Integer = 1
        ' The system directory's root, such as C:\ for C:\Windows\system32, is cut to its first
        ' two characters, C:, to name the logical drive.
        Dim mb = GetDiskSerial(Directory.GetDirectoryRoot(Environment.SystemDirectory).Substring(0, 2))
        If Not String.IsNullOrEmpty(mb) Then
            ' Mode 0 hashes the raw serial, 1 swaps adjacent characters, 2 re-encodes, and 3 swaps
            ' then re-encodes; any other value behaves like 0. With prefix 1, mode 0 matches
            ' GetPrimaryId and mode 2 matches GetSecondaryId, but neither is cached.
            Select Case NumberZero
                Case 0
                    Exit Select
                Case 1
                    mb = SwapChars(mb)
                    Exit Select
                Case 2
                    mb = SwapToHex(mb)
                    Exit Select
                Case 3
                    mb = SwapChars(mb)
                    mb = SwapToHex(mb)
                    Exit Select
                Case Else

                    Exit Select
            End Select
        End If
        If Not String.IsNullOrEmpty(mb) Then
            Return FormatWithDashes(sk & HashMd5(mb))
        Else
            Return GetFallbackId()
        End If
    End Function

    Private Shared Function BuildId(NumberZero As Boolean) As String
        Dim mb As String = Nothing
        Dim x As Integer = 0
        ' mb is always Nothing at this point, so the disk serial is always read and the prefix
        ' digit is always 1.
        If String.IsNullOrEmpty(mb) Then
            mb = GetDiskSerial(Directory.GetDirectoryRoot(Environment.SystemDirectory).Substring(0, 2))
            x = 1
        End If
        ' Only the secondary ID re-encodes the serial; the primary hashes it raw.
        If Not NumberZero AndAlso Not String.IsNullOrEmpty(mb) Then
            mb = SwapToHex(mb)
        End If
        If Not String.IsNullOrEmpty(mb) Then
            Return FormatWithDashes(x & HashMd5(mb))
        Else
            Return GetFallbackId()
        End If
    End Function

    Public Shared Function GetFallbackId() As String
        Dim str As String = Nothing
        Dim nic As Integer = 0
        ' The adapter value is always tried first, with prefix 2. The baseboard serial, with
        ' prefix 3, is read only when that value is empty. If both are empty, the empty value is
        ' returned unformatted.
        If String.IsNullOrEmpty(str) Then
            str = GetMacAddress()
            nic = 2
        End If
        If String.IsNullOrEmpty(str) Then
            str = GetBaseBoardSerial()
            nic = 3
        End If
        If Not String.IsNullOrEmpty(str) Then
            Return FormatWithDashes(nic & HashMd5(str))
        Else
            Return str
        End If
    End Function

    Private Shared Function GetMacAddress() As String
        Dim text As String = String.Empty
        Try
            ' Returns the named property of whichever instance is enumerated first. No instances
            ' gives an empty string, and a null property makes ToString throw, which the Catch
            ' also turns into empty.
            For Each o As Object In (New ManagementClass(StringDecoder.GetString(-2143495377))).GetInstances()
                Dim adapter As ManagementObject = DirectCast(o, ManagementObject)
                Return adapter(StringDecoder.GetString(-2143501119)).ToString()
            Next
            Return text
        Catch
        End Try
        Return text
    End Function

    ''' <summary>
    ''' 判断是否为WIN7
    ''' </summary>
    Private Shared Function IsWin7OrVista() As Boolean
        Dim osInfo As System.Version = Environment.OSVersion.Version
        Return osInfo.Major = 6 AndAlso (osInfo.Minor = 0 OrElse osInfo.Minor = 1)
    End Function

    Private Shared Function GetLogicalDiskSerial(pdsn As String) As String
        Dim text As String = String.Empty
        Try
            Using mandisk As New ManagementObject(String.Format(StringDecoder.GetString(-2143501100), pdsn))
                ' Keeps the value of the last innermost object found; any WMI failure yields the
                ' empty string.
                For Each diskcpu As ManagementObject In mandisk.GetRelated(StringDecoder.GetString(-2143501066))
                    For Each dm As ManagementObject In diskcpu.GetRelated(StringDecoder.GetString(-2143501172))
                        For Each disky In dm.GetRelated(StringDecoder.GetString(-2143501146))
                            text = disky(StringDecoder.GetString(-2143501119)).ToString().Trim()
                        Next
                    Next
                Next
                Return text
            End Using
        Catch
        End Try
        Return text
    End Function

    Private Shared Function GetDiskSerial(pdsn As String) As String
        Dim text As String = String.Empty
        Try
            Using mandisk As New ManagementObject(String.Format(StringDecoder.GetString(-2143501100), pdsn))
                ' Walks from the logical disk through two levels of related objects and, for each
                ' middle object, takes the property of the last innermost related object. The
                ' first non-empty value wins.
                For Each diskcpu As ManagementObject In mandisk.GetRelated(StringDecoder.GetString(-2143501066))
                    For Each dm As ManagementObject In diskcpu.GetRelated(StringDecoder.GetString(-2143501172))
                        text = String.Empty
                        Try
                            For Each disky In dm.GetRelated(StringDecoder.GetString(-2143501146))
                                text = disky(StringDecoder.GetString(-2143501119)).ToString().Trim()
                            Next
                            If Not String.IsNullOrEmpty(text) Then
                                ' A 40-character value is taken as the encoded form and decoded to
                                ' 20 characters.
                                If text.Length = 40 Then
                                    text = DecodeHexSerial(text)
                                End If
                                Return text
                            End If
                        Catch
                        End Try
                        ' If the inner lookup threw or found nothing, on Windows 6.0 or 6.1 the
                        ' same property is read directly from the middle object before moving on.
                        If IsWin7OrVista() Then
                            text = dm(StringDecoder.GetString(-2143501119)).ToString().Trim()
                        End If
                        If Not String.IsNullOrEmpty(text) Then
                            If text.Length = 40 Then
                                text = DecodeHexSerial(text)
                            End If
                            Return text
                        End If
                    Next
                Next
            End Using
        Catch
        End Try
        Return String.Empty
    End Function

    Private Shared Function DecodeHexSerial(pdsn As String) As String
        Dim sb As New StringBuilder()
        ' Each group of four hex digits yields two characters, taking the second pair first, so
        ' 31323334 becomes 2143. The length must be a multiple of four or Substring throws; Trim
        ' drops padding spaces.
        For i As Integer = 0 To pdsn.Length - 1 Step 4
            sb.Append(Convert.ToChar(Convert.ToUInt32(pdsn.Substring(i + 2, 2), 16)))
            sb.Append(Convert.ToChar(Convert.ToUInt32(pdsn.Substring(i, 2), 16)))
        Next
        Return sb.ToString().Trim()
    End Function

    Private Shared Function SwapToHex(pdsn As String) As String
        Dim result As String
        ' Shorter input is left-padded with spaces to 20 characters, then each pair is emitted
        ' second character first, formatting each character code with the shared format string.
        ' After padding the length must be even, or the final i + 1 index is out of range and the
        ' exception reaches the caller.
        Dim paddedString As String = pdsn.PadLeft(20, " "C)
        Dim sb As New StringBuilder()
        For i As Integer = 0 To paddedString.Length - 1 Step 2
            sb.Append(Asc(paddedString(i + 1)).ToString(StringDecoder.GetString(-2143486151)))
            sb.Append(Asc(paddedString(i)).ToString(StringDecoder.GetString(-2143486151)))
        Next
        result = sb.ToString()
        Return result
    End Function

    Private Shared Function SwapChars(pdsn As String) As String
        Dim result As String = Nothing
        Dim chars As Char() = CType(pdsn, Char())
        ' Swaps each adjacent pair; with an odd length the last character stays put, so ABCDE
        ' becomes BADCE.
        For i As Integer = 0 To chars.Length - 2 Step 2
            Array.Reverse(chars, i, 2)
        Next
        result = New String(chars)
        Return result
    End Function

    Private Shared Function GetBaseBoardSerial() As String
        Dim sqn As String = String.Empty
        Try
            Dim mboard As ManagementObjectSearcher = New ManagementObjectSearcher(StringDecoder.GetString(-2143501124))
            For Each mos As ManagementObject In mboard.[Get]()
                sqn = mos.Item(StringDecoder.GetString(-2143501301)).ToString().Trim()
                Exit For
            Next
            Return sqn
        Catch
        End Try
        Return sqn
    End Function

    Private Shared Function HashMd5(input As String) As String
        Dim md5Hasher As New MD5CryptoServiceProvider()
        ' ASCII encoding turns every non-ASCII character into a question mark, so inputs that
        ' differ only in such characters produce the same hash.
        Dim data As Byte() = Encoding.ASCII.GetBytes(StringDecoder.GetString(-2143501288) & input)
        Dim hashData As Byte() = md5Hasher.ComputeHash(data)
        Dim result As New StringBuilder()
        For i As Integer = 0 To hashData.Length - 1
            ' Each of the 16 digest bytes is formatted, left-padded to at least two characters and
            ' upper-cased.
            result.Append(hashData(i).ToString(StringDecoder.GetString(-2143486151)).PadLeft(2, "0"C).ToUpper())
        Next
        Return result.ToString()
    End Function

    Private Shared Function HashSha1(input As String) As String
        Dim sha1Hasher As New SHA1CryptoServiceProvider()
        ' Uses the same formatting as HashMd5, over 20 digest bytes and without the fixed prefix.
        Dim data As Byte() = Encoding.ASCII.GetBytes(input)
        Dim hashData As Byte() = sha1Hasher.ComputeHash(data)
        Dim result As New StringBuilder()
        For i As Integer = 0 To hashData.Length - 1
            result.Append(hashData(i).ToString(StringDecoder.GetString(-2143486151)).PadLeft(2, "0"C).ToUpper())
        Next
        Return result.ToString()
    End Function

    Private Shared Function FormatWithDashes(input As String) As String
        Dim result As String = String.Empty
        For i As Integer = 0 To input.Length - 1
            ' A separator follows every fifth character, including the last one when the length is
            ' a multiple of five: ABCDEFGHIJ gives ABCDE, separator, FGHIJ, separator.
            Dim tmp As String = If(i Mod 5 = 4, StringDecoder.GetString(-2143501270), String.Empty)
            result += input(i) & tmp
        Next
        Return result
    End Function

End Class
