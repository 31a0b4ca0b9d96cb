Imports System.IO
Imports HtmlAgilityPack
Imports System.Xml
Imports System.Text.RegularExpressions
Imports System.Net

Partial Public NotInheritable Class ActivationPanel
    ''' <summary>
    ''' Base address of the activation site. GetPage appends relative paths straight onto it, so it
    ''' must end with a slash. The mouse handler opens it unchanged.
    ''' </summary>
    Private Shared ReadOnly ServerUrl As String = "http://www.activation.example/"
    ''' <summary>
    ''' Resolved under the common application data folder in the constructor; the serial is saved to
    ''' and read from that file.
    ''' </summary>
    Private Shared ReadOnly SnFileRelativePath As String = "UserCenter\sn.xml"
    Private sn_file_path As String
    Private HardwareCode As String = String.Empty    '设备编号
    Private license As String = String.Empty

    Public Sub New()
        ' 此调用是设计器所必需的。
        InitializeComponent()
        ' 在 InitializeComponent() 调用之后添加任何初始化。


        sn_file_path = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), SnFileRelativePath)
        ' The primary ID is shown to the user and sent to the server. IsKeyValid tries it before
        ' the alternative mode IDs.
        HardwareCode = MachineIdProvider.GetPrimaryId()
        license = MachineIdProvider.GetSecondaryId()
    End Sub

    ''' <summary>
    ''' 加载窗口，更新机器码
    ''' </summary>
    Private Sub Dialog_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Shows the hardware code so the user can quote it when asking for a key.
        Me.ProductCodeBox.Text = HardwareCode
    End Sub

    Private Sub oldsn_MouseLeftButtonDown(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        Try
            ' Opens the site with the system's default handler; any launch failure is swallowed so
            ' the click cannot crash the panel.
            Process.Start(ServerUrl)
        Catch
        End Try
    End Sub



    Friend Function IsStoredKeyValid() As Boolean

        ' Rechecks the serial saved by an earlier activation against this machine's IDs.
        Return IsKeyValid(LicenseChecker.ReadSavedSn(sn_file_path))
    End Function

    ''' <summary>
    ''' Returns True only when ValidateKey gives back an empty message; any other text is an error
    ''' and is shown in the status label.
    ''' </summary>
    Friend Function ApplyEnteredKey() As Boolean
        Dim sn = Me.ActivationKeyBox.Text.Trim()
        Dim msg = ValidateKey(sn)

        Me.StatusLabel.Content = msg

        Return String.IsNullOrEmpty(msg)
    End Function

    Private Function ValidateKey(ByVal sn As String) As String
        Dim res As String

        ' A 32-character key is checked and saved locally. Any other length, empty included, goes
        ' to the server together with the hardware code.
        If sn.Length = 32 Then
            If Not IsKeyValid(sn) Then
                res = UiHelpers.GetResourceString("SnInvalid")
            Else
                '序列号校验通过后保存到本地
                LicenseChecker.SaveSn(sn_file_path, sn)

                res = String.Empty
            End If
        Else
            res = CheckOnline(sn, HardwareCode)
        End If

        Return res
    End Function

    Private Function IsKeyValid(ByVal sn As String) As Boolean

        ' Any other length fails at once. The primary code is tried first, then modes 1, 2 and 3,
        ' returning on the first match. The fallback ID is tried only when all of these failed and
        ' the primary code starts with the fixed prefix.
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
        ' Delegates to the checker with a fixed third argument of 1000.
        If LicenseChecker.MatchesKey(za, sn, 1000) Then
            result = True
        End If
        Return result
    End Function

    Private Function CheckOnline(ByVal sn As String, ByVal za As String) As String
        Dim bangdinstring As String = UiHelpers.GetResourceString("SnBindFailed")

        Dim page As String = String.Empty

        Try
            ' Both values are escaped so their characters cannot break the query. A network or
            ' HTTP error thrown here ends in the bind-failed message.
            page = GetPage("admin/user.php?a=check_sn&sn=" & Uri.EscapeDataString(sn) & "&hard=" & Uri.EscapeDataString(za))

            Dim htmlDoc As New HtmlAgilityPack.HtmlDocument()
            htmlDoc.LoadHtml(page)

            ' If the page lacks an element with id bd, this throws and the outer handler falls
            ' through to the bind-failed message.
            htmlDoc.GetElementbyId("bd").GetAttributeValue("value", False)

            Try
                ' A missing license or hd element throws here, and the inner handler returns the
                ' bind-failed message.
                Dim checkle = htmlDoc.GetElementbyId("license").GetAttributeValue("value", String.Empty)
                Dim checkhd = htmlDoc.GetElementbyId("hd").GetAttributeValue("value", String.Empty)

                ' A license sent by the server is accepted only if it also validates against this
                ' machine locally; it is then saved.
                If IsKeyValid(checkle) Then
                    '序列号校验通过后保存到本地
                    LicenseChecker.SaveSn(sn_file_path, checkle)

                    Return String.Empty
                End If

                Try
                    Dim m_piahao = htmlDoc.GetElementbyId("piahao")

                    If m_piahao IsNot Nothing Then
                        Dim sh As String = m_piahao.GetAttributeValue("value", String.Empty)

                        ' For "x{K}y" with K 32 characters long, the match is "{K}"; trimming the
                        ' braces leaves K, which passes IsKeyValid's length check. The first token
                        ' that validates is saved and wins.
                        Dim rg As New Regex("\{(?<key>([A-Za-z0-9]{32}))\}")
                        Dim result As MatchCollection = rg.Matches(sh)
                        If result IsNot Nothing Then

                            For i = 0 To result.Count - 1
                                Dim match As Match = result(i)

                                Dim key As String = match.Value.TrimStart("{"c).TrimEnd("}"c)
                                Dim check = IsKeyValid(key)
                                If check Then
                                    '序列号校验通过后保存到本地
                                    LicenseChecker.SaveSn(sn_file_path, key)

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

                ' Dashes are ignored on both sides, so a server value of "AB-CD" equals a local
                ' "ABCD". A mismatch means the serial is bound to other hardware.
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

        ' The whole body is read as UTF-8. GetResponse throws WebException on error statuses, and
        ' CheckOnline catches it.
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
