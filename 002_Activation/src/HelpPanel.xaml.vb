' Shows a help panel with an address box and a clickable link, both filled from resource strings
' each time the control loads. Clicking the link asks the shell to open whatever text the link
' currently holds.
Imports System.Windows
Imports System.Windows.Input

Partial Public NotInheritable Class HelpPanel

    Public Sub New()

        ' 此调用是设计器所必需的。
        InitializeComponent()

        ' 在 InitializeComponent() 调用之后添加任何初始化。

    End Sub

    ''' <summary>
    ''' Returns the box text with surrounding whitespace removed; the Sub overload of the same name
    ''' stores text unchanged.
    ''' </summary>
    Friend Function Address() As String
        Return AddressBox.Text.Trim()
    End Function

    Friend Sub Address(ByVal value As String)
        AddressBox.Text = value
    End Sub

    Private Sub HelpPanel_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' This runs on every Loaded event, so it overwrites any address set earlier through
        ' Address.
        AddressBox.Text = UiHelpers.GetResourceString("帮助文档")
        LinkTextRun.Text = UiHelpers.GetResourceString("http://www.vendor-site.example/ShowInfo_4.asp?id=3")
    End Sub

    Private Sub HelpLink_PreviewMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Any failure to start the process is swallowed, so a bad link has no visible effect.
        Try
            Process.Start(LinkTextRun.Text)
        Catch
        End Try
    End Sub

    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CancelButton.Click

    End Sub
End Class
