Imports System.IO
Imports HtmlAgilityPack
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Net

Partial Public NotInheritable Class ActivationPanel
    Private Shared ReadOnly ServerUrl As String = "http://www.activation.example/"
    Private Shared ReadOnly SnFileRelativePath As String = "UserCenter\sn.xml"
    Private sn_file_path As String
    Private HardwareCode As String = String.Empty    '设备编号
    Private license As String = String.Empty

    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。


        sn_file_path = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), SnFileRelativePath)
        HardwareCode = MachineIdProvider.GetPrimaryId()
        license = MachineIdProvider.GetSecondaryId()
    End Sub

    ''' <summary>
    ''' 加载窗口，更新机器码
    ''' </summary>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.ProductCodeBox.Text = HardwareCode
    End Sub

    Private Sub oldsn_MouseLeftButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Try
            Process.Start(ServerUrl)
        Catch
        End Try
    End Sub



    ''' <summary>
    ''' 获取上次保存的SN
    ''' </summary>
    Private Function ReadSavedSn() As String
        Dim sn As String = String.Empty

        If File.Exists(sn_file_path) Then
            Dim fStream As FileStream = New FileStream(sn_file_path, FileMode.Open)

            Try
                Dim xmlReader As XmlTextReader = New XmlTextReader(fStream)
                xmlReader.ReadToFollowing("SN")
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
    Private Sub SaveSn(ByVal sn_str As String)

        Dim sn_dir As String = System.IO.Path.GetDirectoryName(sn_file_path)

        If Not Directory.Exists(sn_dir) Then Directory.CreateDirectory(sn_dir)

        Dim doc As XmlDocument = New XmlDocument()

        Try
            doc.Load(sn_file_path)
        Catch
            doc.AppendChild(doc.CreateElement("UserCenter"))
        End Try

        Dim nd As XmlNode = doc.SelectSingleNode("//UserCenter")
        If nd Is Nothing Then nd = doc.DocumentElement.AppendChild(doc.CreateElement("SN"))

        nd.InnerText = sn_str
        doc.Save(sn_file_path)
    End Sub

    Friend Function IsStoredKeyValid() As Boolean

        Return IsKeyValid(ReadSavedSn())
    End Function

    Friend Function ApplyEnteredKey() As Boolean
        Dim sn = Me.ActivationKeyBox.Text.Trim()
        Dim msg = ValidateKey(sn)

        Me.StatusLabel.Content = msg

        Return String.IsNullOrEmpty(msg)
    End Function

    Private Function ValidateKey(ByVal sn As String) As String
        Dim res As String

        If sn.Length = 32 Then
            If Not IsKeyValid(sn) Then
                res = UiHelpers.GetResourceString("SnInvalid")
            Else
                '序列号校验通过后保存到本地
                SaveSn(sn)

                res = String.Empty
            End If
        Else
            res = CheckOnline(sn, HardwareCode)
        End If

        Return res
    End Function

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

    Private Function IsKeyValid(ByVal sn As String) As Boolean

        If sn.Length = 32 Then
            Dim checksn As Boolean
            checksn = MatchesKey(Me.HardwareCode, sn)
            If Not checksn Then
                checksn = MatchesKey(MachineIdProvider.GetIdWithMode(1), sn)
                If checksn Then
                    Return True
                End If
                checksn = MatchesKey(MachineIdProvider.GetIdWithMode(2), sn)
                If checksn Then
                    Return True
                End If
                checksn = MatchesKey(MachineIdProvider.GetIdWithMode(3), sn)
                If checksn Then
                    Return True
                End If
            End If

            If Not checksn AndAlso Me.HardwareCode.StartsWith("GPUDIYAX") Then
                checksn = MatchesKey(MachineIdProvider.GetFallbackId(), sn)
            End If
            Return checksn
        Else
            Return False
        End If
    End Function

    Private Function MatchesKey(ByVal za As String, ByVal sn As String) As Boolean
        Dim result As Boolean = False
        If ComputeKey(za, 1000) = sn Then
            result = True
        End If
        Return result
    End Function

    Private Function CheckOnline(ByVal sn As String, ByVal za As String) As String
        Dim bangdinstring As String = UiHelpers.GetResourceString("SnBindFailed")

        Dim page As String = String.Empty

        Try
            page = GetPage("admin/user.php?a=check_sn&sn=" & Uri.EscapeDataString(sn) & "&hard=" & Uri.EscapeDataString(za))

            Dim htmlDoc As New HtmlAgilityPack.HtmlDocument()
            htmlDoc.LoadHtml(page)

            htmlDoc.GetElementbyId("bd").GetAttributeValue("value", False)

            Try
                Dim checkle = htmlDoc.GetElementbyId("license").GetAttributeValue("value", String.Empty)
                Dim checkhd = htmlDoc.GetElementbyId("hd").GetAttributeValue("value", String.Empty)

                If IsKeyValid(checkle) Then
                    '序列号校验通过后保存到本地
                    SaveSn(checkle)

                    Return String.Empty
                End If

                Try
                    Dim m_piahao = htmlDoc.GetElementbyId("piahao")

                    If m_piahao IsNot Nothing Then
                        Dim sh As String = m_piahao.GetAttributeValue("value", String.Empty)

                        Dim rg As New Regex("\{(?<key>([A-Za-z0-9]{32}))\}")
                        Dim result As MatchCollection = rg.Matches(sh)
                        If result IsNot Nothing Then

                            For i = 0 To result.Count - 1
                                Dim match As Match = result(i)

                                Dim key As String = match.Value.TrimStart("{"c).TrimEnd("}"c)
                                Dim check = IsKeyValid(key)
                                If check Then
                                    '序列号校验通过后保存到本地
                                    SaveSn(key)

                                    Return String.Empty
                                Else
                                    Continue For
                                End If
                            Next
                        End If
                    End If
                Catch
                    '不用处理异常
                End Try

                If Not checkhd.Replace("-", String.Empty).Equals(za.Replace("-", String.Empty)) Then
                    Return UiHelpers.GetResourceString("SnHardwareMismatch")
                ElseIf sn.Length = 0 Then
                    Return UiHelpers.GetResourceString("SnEmpty")
                Else
                    Return UiHelpers.GetResourceString("SnInvalid")
                End If
            Catch

                Return bangdinstring
            End Try
        Catch
        End Try

        Return bangdinstring
    End Function

    ''' <summary>
    ''' 请求HTTP页面
    ''' </summary>
    Private Shared Function GetPage(ByVal s_url As String) As String
        Dim brows As String = String.Empty

        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(ServerUrl & s_url), HttpWebRequest)
        request.Method = "GET"
        Using stream As Stream = DirectCast(request.GetResponse(), HttpWebResponse).GetResponseStream()
            Using sr As New StreamReader(stream, System.Text.Encoding.GetEncoding("utf-8"))
                brows = sr.ReadToEnd()
            End Using
        End Using

        Return brows
    End Function
End Class
