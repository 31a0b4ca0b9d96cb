''' <summary>
''' 产品版本检查
''' </summary>
Friend Class LicenseGuard

#Region "Members"

    ''' <summary>
    ''' Both the writer and the reader open the shared region by this name, so it must stay
    ''' identical on both sides.
    ''' </summary>
    Private Shared ReadOnly SHARE_MEMORY_NAME As String = "66A9FAC2EDFB44c79194BDB2B601D6A0"
    ''' <summary>
    ''' The 16-byte length selects a 128-bit key for RijndaelManaged; the same array is used to
    ''' encrypt and to decrypt.
    ''' </summary>
    Private Shared ReadOnly SHARE_MEMORY_KEY As Byte() = {&H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0, &H0}

#End Region 'Members

#Region "Methods"

    ''' <summary>
    ''' 设置VIP授权信息
    ''' </summary>
    Friend Shared Sub WriteLicenseFlag(isVip As Boolean)
        ' The text is the flag word, a pipe, then the current date; CheckLicense only tests the
        ' leading "VIPAPP", so the date part is never read back.
        Dim info As String = String.Format("{0}|{1}", IIf(isVip, "VIPAPP", "NormalAPP"), DateTime.Now.ToString("yyyy:MM:dd"))
        Try
            ' Zero padding rounds up to 16-byte blocks: "VIPAPP|" plus the 10-character date is 17
            ' bytes and becomes 32; "NormalAPP|" plus the date is 20 bytes and also becomes 32.
            ' Any failure is swallowed, and then no flag is written.
            Dim buffer As Byte() = AESEncryption(System.Text.Encoding.ASCII.GetBytes(info), SHARE_MEMORY_KEY)
            WriteShareMemory(buffer)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 检查是否为VIP版 
    ''' 授权是通过共享内存实现的
    ''' 非Vip版，第一步会删掉共享内存，第二次则授权检查失败
    ''' Vip版，第一步会创建共享内存并写入授权信息，第二次访问读取内容，并检查VIPAPP的头子是否存在
    ''' </summary>
    Friend Shared Function CheckLicense() As Boolean
        ' Nothing when the region cannot be opened or its length byte is 0 or over 100.
        Dim memory As Byte() = ReadShareMemery()

        If memory IsNot Nothing Then
            ' Decryption is not wrapped in Try, so an exception from it reaches the caller of
            ' CheckLicense.
            Dim memoryBuffer As Byte() = AESDecrypt(memory, SHARE_MEMORY_KEY)
            ' Strips the trailing zero padding so the ASCII text ends at the last real character.
            memoryBuffer = AESDecrypt(memoryBuffer)
            If System.Text.Encoding.ASCII.GetString(memoryBuffer).StartsWith("VIPAPP") Then
                Return True
            End If
        End If

        Return False
    End Function

    '对解密后的字节数组（末尾可能含有Padding数据）进行裁剪
    Private Shared Function AESDecrypt(data As Byte()) As Byte()
        ' Scans backward for the last non-zero byte: 32 bytes holding 17 text bytes give a length
        ' of 17. If every byte is zero, length stays data.Length and the array comes back whole.
        Dim length As Integer = data.Length
        For i As Integer = data.Length - 1 To 0 Step -1
            If (data(i) <> &H0) Then
                length = i + 1
                Exit For
            End If
        Next
        Dim plainData As Byte() = New Byte(length - 1) {}
        Array.Copy(data, &H0, plainData, &H0, plainData.Length)
        Return plainData
    End Function

    'AES加密
    Private Shared Function AESEncryption(data As Byte(), key As Byte()) As Byte()
        Dim mykey As Byte() = key
        Dim ret = (New Security.Cryptography.RijndaelManaged With {
            .Key = mykey, .Mode = Security.Cryptography.CipherMode.ECB,
            .Padding = Security.Cryptography.PaddingMode.Zeros}).CreateEncryptor().TransformFinalBlock(data, 0, data.Length)
        Return ret
    End Function

    'AES解密
    Private Shared Function AESDecrypt(data As Byte(), key As Byte()) As Byte()
        Dim mykey As Byte() = key
        Return (New Security.Cryptography.RijndaelManaged With {.Key = mykey, .Mode = Security.Cryptography.CipherMode.ECB, .Padding = Security.Cryptography.PaddingMode.Zeros}).CreateDecryptor().TransformFinalBlock(data, 0, data.Length)
    End Function

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits, so 10 gives "0A" and 255 gives "FF".
    ''' </summary>
    Private Shared Function ByteArrayToHexStr(data As Byte()) As String
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To data.Length - 1
            sb.Append(data(i).ToString("X").PadLeft(2, "0"c))
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Region layout is one length byte followed by the payload, inside a 100-byte region; a
    ''' 32-byte payload is written as 33 bytes. Returns -1 if Init fails or anything throws.
    ''' </summary>
    Private Shared Function WriteShareMemory(ByRef data As Byte()) As Integer
        Dim nRet As Integer = -1
        Dim sm As Evdenex.Ex.ShareMem = Nothing
        Try
            sm = New Evdenex.Ex.ShareMem
            ' An Init result of 0 is treated as success, the same test ReadShareMemery uses.
            If sm.Init(SHARE_MEMORY_NAME, 100L) = 0 Then
                Dim length As Integer = data.Length
                Dim dTemp As Byte() = New Byte(length) {}
                ' CByte throws for payloads over 255 bytes; the Catch swallows it and the method
                ' returns -1.
                dTemp(0) = CByte(length)
                Array.Copy(data, 0, dTemp, 1, length)
                nRet = sm.Write(dTemp, 0, dTemp.Length)
            End If
        Catch
        Finally
            sm = Nothing
        End Try
        Return nRet
    End Function

    Private Shared Function ReadShareMemery() As Byte()
        Dim data As Byte() = Nothing
        Dim sm As Evdenex.Ex.ShareMem = Nothing
        Try
            sm = New Evdenex.Ex.ShareMem
            If sm.Init(SHARE_MEMORY_NAME, 100L) = 0 Then
                ' Reads the whole 100-byte region, then uses its first byte as the payload length.
                data = New Byte(99) {}
                ' When Read does not return 0, the 100-byte buffer is returned as read, without
                ' length handling.
                If sm.Read(data, 0, data.Length) = 0 Then
                    Dim length As Integer = data(0)
                    ' A length byte of 0, such as in an empty region, makes the method return
                    ' Nothing.
                    If length > 0 AndAlso length <= 100 Then
                        Dim dTemp As Byte() = New Byte(length - 1) {}
                        Array.Copy(data, 1, dTemp, 0, length)
                        data = dTemp
                    Else
                        data = Nothing
                    End If
                End If
            End If
        Catch
        Finally
            sm = Nothing
        End Try
        Return data
    End Function
#End Region 'Methods

End Class 'LicenseGuard
