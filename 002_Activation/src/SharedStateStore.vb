Imports System.IO
Imports Evdenex.Ex

''' <summary>
''' Keeps a shared ResultCode, and can also return a 32-bit value, by opening a named shared-memory
''' block, running a helper executable from the application folder, and reading four bytes back. The
''' block is opened before the helper starts and read only after the helper exits or its wait times
''' out.
''' </summary>
Public NotInheritable Class SharedStateStore

    Private Shared _state As ResultCode

    ''' <summary>
    ''' Runs before first use, so GetState returns None until a sync stores something else.
    ''' </summary>
    Shared Sub New()
        SetState(ResultCode.None)
    End Sub

    Public Shared Function GetState() As ResultCode
        Return _state
    End Function

    Public Shared Sub SetState(value As ResultCode)
        _state = value
    End Sub

    Public Shared Sub LaunchDefault()
        LaunchProcess(StringDecoder.GetString(-2143495937), 5000)
    End Sub

    ''' <summary>
    ''' 获取共享内存变量，只支持32位，所以此函数只能返回32位
    ''' </summary>
    Public Shared Function ReadSharedValue() As Integer
        Dim value As Integer = 0
        Dim arrValue As Byte() = BitConverter.GetBytes(0)
        Dim arrLen As Long = arrValue.Length

        Dim share As New ShareMem()
        Dim success As Integer = share.Init(StringDecoder.GetString(-2143496053), arrLen)
        ' An Init failure returns 0 without running the helper, and a failed Read also leaves 0,
        ' so a stored 0 cannot be told apart from a failure.
        If success <> 0 Then
            Return value
        End If
        ' Waits at most 5000 ms. A helper still running at that point is not stopped, and the read
        ' goes ahead regardless.
        LaunchProcess(StringDecoder.GetString(-2143496010), 5000)
        success = share.Read(arrValue, 0, CInt(arrLen))
        If success = 0 Then
            Try
                value = BitConverter.ToInt32(arrValue, 0)
            Catch
            End Try
        End If
        share = Nothing
        Return value
    End Function

    ''' <summary>
    ''' 模式设置返回
    ''' </summary>
    Public Shared Sub SyncSharedState()
        Dim ccard As ResultCode = ResultCode.None
        Dim arrValue As Byte() = BitConverter.GetBytes(0)
        Dim arrLen As Long = arrValue.Length

        Dim share As New ShareMem()
        Dim success As Integer = share.Init(StringDecoder.GetString(-2143496126), arrLen)
        If success <> 0 Then
            SetState(ccard)
            Return
        End If
        LaunchProcess(StringDecoder.GetString(-2143496087), 5000)
        success = share.Read(arrValue, 0, CInt(arrLen))
        If success = 0 Then
            Try
                ' CType does not check the number against the enum, so any Int32 from the block is
                ' stored as a ResultCode. An Init or Read failure stores None.
                ccard = CType(BitConverter.ToInt32(arrValue, 0), ResultCode)
            Catch
            End Try
        End If
        share = Nothing
        SetState(ccard)
    End Sub

    Public Shared Sub LaunchProcess(args As String, timeout As Integer)
        Dim str As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143496075))
        ' If the helper is missing, nothing happens. Start failures are swallowed, and a timeout
        ' of zero or less starts the helper without waiting.
        If File.Exists(str) Then
            Try
                Dim sinfo As New ProcessStartInfo(str, args)
                Dim process As New Process()
                process.StartInfo = sinfo

                process.Start()
                If timeout > 0 Then
                    process.WaitForExit(timeout)
                End If
            Catch
            End Try
        End If
    End Sub
End Class
