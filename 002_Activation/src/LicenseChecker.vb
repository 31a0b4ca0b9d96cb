Imports System.IO
Imports System.Xml

''' <summary>
''' 授权检查: the licence scheme of ActivationPanel. The machine codes come from MachineIdProvider, a
''' key is the 32-character code derived from one of them with the table of the loaded section, and
''' the key that passed is stored in UserCenter\sn.xml. buv is True only while the stored key is one
''' of this machine's keys.
''' </summary>
Friend NotInheritable Class LicenseChecker
    Private Shared ReadOnly SnFileRelativePath As String = "UserCenter\sn.xml"
    ' The gate's key has an element of its own; <SN> holds ActivationPanel's key.
    Friend Const TokenElement As String = "Token"
    Friend SnFilePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), SnFileRelativePath)
    Private _section As Integer
    Private _token As String = String.Empty

    ''' <summary>
    ''' 机器码, shown for offline activation and sent to the server first
    ''' </summary>
    Public ReadOnly Property Flag As String
        Get
            Return MachineIdProvider.GetPrimaryId()
        End Get
    End Property

    ''' <summary>
    ''' 备份机器码, sent when it differs from Flag
    ''' </summary>
    Public ReadOnly Property BackupFlag As String
        Get
            Return MachineIdProvider.GetSecondaryId()
        End Get
    End Property

    ''' <summary>
    ''' 默认机器码 (network card or board), sent last
    ''' </summary>
    Public ReadOnly Property SeriesID As String
        Get
            Return MachineIdProvider.GetFallbackId()
        End Get
    End Property

    ''' <summary>
    ''' The key stored in sn.xml under TokenElement, read by LoadSection
    ''' </summary>
    Public ReadOnly Property Token As String
        Get
            Return _token
        End Get
    End Property

    Public Sub aip(ByVal section As Integer)
        LoadSection(section)
    End Sub

    ''' <summary>
    ''' Selects the section, whose number picks the key table, and reads the stored key.
    ''' </summary>
    Public Sub LoadSection(ByVal section As Integer)
        _section = section
        _token = ReadSavedSn(SnFilePath, TokenElement)
    End Sub

    ''' <summary>
    ''' A section number given as text loads that section; other text, such as a serial, keeps the
    ''' section loaded by mode, whose table the serial's key uses.
    ''' </summary>
    Public Sub LoadSection(ByVal section As String)
        Dim id As Integer
        LoadSection(If(Integer.TryParse(section, id), id, _section))
    End Sub

    ''' <summary>
    ''' 是否已授权: the stored key is one of this machine's keys.
    ''' </summary>
    Public Function buv() As Boolean
        Return CheckFlag(Token)
    End Function

    ''' <summary>
    ''' The key is derived from this machine's code, or from one of its other forms, as
    ''' ActivationPanel.IsKeyValid checks it.
    ''' </summary>
    Public Function CheckFlag(ByVal key As String) As Boolean
        If Len(key) <> 32 Then Return False
        For Each code As String In {Flag, MachineIdProvider.GetIdWithMode(1), MachineIdProvider.GetIdWithMode(2), MachineIdProvider.GetIdWithMode(3)}
            If MatchesKey(code, key, _section) Then Return True
        Next
        Return Flag.StartsWith("GPUDIYAX") AndAlso MatchesKey(SeriesID, key, _section)
    End Function

    ''' <summary>
    ''' 序列号校验通过后保存到本地: a key that passes CheckFlag is stored and becomes the Token.
    ''' </summary>
    Public Function CheckToken(ByVal key As String) As Boolean
        If Not CheckFlag(key) Then Return False
        SaveSn(SnFilePath, key, TokenElement)
        _token = key
        Return True
    End Function

    Friend Shared Function MatchesKey(ByVal code As String, ByVal key As String, ByVal section As Integer) As Boolean
        Return ComputeKey(code, section) = key
    End Function

    ''' <summary>
    ''' 获取上次保存的SN
    ''' </summary>
    Friend Shared Function ReadSavedSn(ByVal sn_file_path As String, Optional ByVal element As String = "SN") As String
        Dim sn As String = String.Empty

        If File.Exists(sn_file_path) Then
            Dim fStream As FileStream = New FileStream(sn_file_path, FileMode.Open)

            Try
                Dim xmlReader As XmlTextReader = New XmlTextReader(fStream)
                xmlReader.ReadToFollowing(element)
                sn = xmlReader.ReadElementContentAsString()
            Catch
            Finally
                fStream.Dispose()
            End Try
        End If

        Return sn
    End Function

    ''' <summary>
    ''' 保存SN到本地
    ''' </summary>
    Friend Shared Sub SaveSn(ByVal sn_file_path As String, ByVal sn_str As String, Optional ByVal element As String = "SN")

        Dim sn_dir As String = System.IO.Path.GetDirectoryName(sn_file_path)

        If Not Directory.Exists(sn_dir) Then Directory.CreateDirectory(sn_dir)

        Dim doc As XmlDocument = New XmlDocument()

        Try
            doc.Load(sn_file_path)
        Catch
            doc.AppendChild(doc.CreateElement("UserCenter"))
        End Try

        Dim nd As XmlNode = doc.SelectSingleNode("//" & element)
        If nd Is Nothing Then nd = doc.DocumentElement.AppendChild(doc.CreateElement(element))

        nd.InnerText = sn_str
        doc.Save(sn_file_path)
    End Sub

    Private Shared Function ComputeKey(ByVal sn As String, ByVal za As Integer) As String
        Dim f_add As Integer()
        Select Case za
            Case 1000
                f_add = New Integer() {7, 4, 9, 4, 7, 7, 5, 9, 4, 6, 5, 4, 9, 5, 3, 4, 3, 5, 7, 7}
            Case Else
                f_add = New Integer() {7, 4, 8, 4, 7, 7, 5, 9, 4, 5, 5, 4, 9, 5, 3, 4, 3, 5, 7, 7}
        End Select

        Return ComputeKeyWithTable(sn, f_add)
    End Function

    Private Shared Function ComputeKeyWithTable(ByVal sn As String, ByVal tt As Integer()) As String
        Dim tmp_sn As String = String.Empty    '临时序列号
        Dim s1 As String = String.Empty    '序列号前面部分
        Dim s2 As String = String.Empty    '序列号后面部分
        Dim i As Integer    '循环变量

        If sn.Trim().Length = 20 Then
            If tt.Length = 20 Then
                For i = 0 To 19
                    Dim tmp_add As Integer = (CInt(Mid(sn, i + 1, 1)) + tt(i)) Mod 10
                    tmp_sn = tmp_sn & tmp_add.ToString()
                Next i

                s1 = Left(tmp_sn, 10)
                For i = 0 To 9
                    Dim tmp_add As Integer = i + 2
                    If tmp_add > 10 Then
                        tmp_add = tmp_add Mod 10
                    End If
                    s2 = s2 & Mid(s1, tmp_add, 1)
                Next i

                s1 = Mid(tmp_sn, 11, 10)
                For i = 0 To 9
                    s2 = s2 & Mid(s1, 10 - i, 1)
                Next i
            End If
        Else
            sn = sn.Replace("-", String.Empty)

            If sn.Length = 33 AndAlso tt.Length = 20 Then
                '一类校验码
                For i = 0 To sn.Length - 1
                    Dim sn_ascii As Integer = Asc(Mid(sn, i + 1, 1))
                    Dim tmp_i As Integer = i
                    If tmp_i >= tt.Length Then
                        tmp_i = tmp_i Mod (tt.Length - 1)
                    End If
                    Dim tmp_add As Integer = sn_ascii + tt(tmp_i)
                    tmp_sn = tmp_sn & tmp_add.ToString()
                Next i

                s1 = Left(tmp_sn, 10)
                For i = 0 To 9
                    Dim tmp_add As Integer = i + 2
                    If tmp_add > 10 Then
                        tmp_add = tmp_add Mod 10
                    End If
                    s2 = s2 & Mid(s1, tmp_add, 1)
                Next i
                s1 = Mid(tmp_sn, 11, 10)

                For i = 0 To 9
                    s2 = s2 & Mid(s1, 10 - i, 1)
                Next i
                s2 = s2 & tmp_sn.Substring(20)

                Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
                Dim hashArray As Byte() = md5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(s2))

                Dim result As String = String.Empty
                For i = 0 To hashArray.Length - 1
                    result = result & hashArray(i).ToString("X").PadLeft(2, "0"c).ToUpper()
                Next i
                s2 = result
            End If

        End If

        Return s2
    End Function
End Class
