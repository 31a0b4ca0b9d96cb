' Shows an about panel whose body is a FlowDocument parsed from an embedded XAML resource stream.
' The stream comes from the executing assembly when AppState.IsBusy is set, and otherwise from an
' assembly loaded by a decoded name. On Loaded, tagged inlines in the document's first paragraph
' are patched: one Run receives share text and Hyperlinks receive a click handler. The result then
' goes into ContentBox. Clicking a patched link opens the text of its first Run through the shell
' and hides the panel.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports Evdenex.Ex

Public NotInheritable Class AboutPanel

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The target is the text of the hyperlink's first Run, not a NavigateUri. If that inline is
    ''' missing or is not a Run, the cast throws and url stays empty, so nothing is launched. The
    ''' click is still marked handled and the panel still hides.
    ''' </summary>
    Private Sub Hyperlink_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim url As String = String.Empty
        Try
            url = CType(CType(sender, Hyperlink).Inlines.ElementAtOrDefault(0), Run).Text
        Catch ex As Exception
        End Try
        If url.Length > 0 Then
            Process.Start(New ProcessStartInfo(url))
        End If
        e.Handled = True
        Me.Visibility = Visibility.Hidden
    End Sub

    Private Sub AboutPanel_Loaded(sender As Object, e As RoutedEventArgs)
        LoadDocument()
        LinkPanel.Visibility = Visibility.Collapsed
        VersionBox.Visibility = Visibility.Collapsed
    End Sub

    Private Sub LoadDocument()
        Try
            Dim i As Integer
            Dim resourceAssembly As Assembly = If(AppState.IsBusy, Assembly.GetExecutingAssembly(), Assembly.Load(StringDecoder.GetString(-2143489702)))
            If resourceAssembly Is Nothing Then
                Return
            End If
            Dim currentInline As Inline
            Dim document As FlowDocument
            Using stream As Stream = ResourceManagerHelper.GetResourceStream(resourceAssembly, StringDecoder.GetString(-2143503861))
                document = CType(XamlReader.Load(stream), FlowDocument)
            End Using
            ' Only the first block is inspected, and it must be a Paragraph. Any other layout
            ' throws inside the loop, and the catch leaves ContentBox unchanged.
            Dim paragraph As Paragraph = CType(document.Blocks.ElementAtOrDefault(0), Paragraph)
            Dim tag As Object
            For i = 0 To paragraph.Inlines.Count - 1
                currentInline = paragraph.Inlines.ElementAt(i)
                tag = currentInline.Tag
                ' An inline tagged with the first marker must be a Run, and one tagged with the
                ' second must be a Hyperlink, or the cast throws and loading stops.
                If tag = StringDecoder.GetString(-2143503834) Then
                    CType(currentInline, Run).Text = GetShareText()
                ElseIf tag = StringDecoder.GetString(-2143503814) Then
                    AddHandler CType(currentInline, Hyperlink).PreviewMouseLeftButtonDown, AddressOf Hyperlink_PreviewMouseLeftButtonDown
                End If
            Next
            ContentBox.Document = document
        Catch ex As Exception
        End Try
    End Sub

    Private Function GetShareText() As String
        Return String.Format(StringDecoder.GetString(-2143503423), AppState.ShareName)
    End Function

    ''' <summary>
    ''' Removes every occurrence of a decoded substring, left-pads with zeros to at least two
    ''' characters and keeps the first two. For input without that substring, "7" gives "07", "123"
    ''' gives "12" and "" gives "00".
    ''' </summary>
    Private Function FormatTwoDigits(value As String) As String
        Return value.Replace(StringDecoder.GetString(-2143492725), String.Empty).PadLeft(2, "0"c).Substring(0, 2)
    End Function

    ''' <summary>
    ''' Reads from the 32-bit view of HKEY_LOCAL_MACHINE. A missing key or value makes the call
    ''' throw, and the empty string is returned instead.
    ''' </summary>
    Private Function ReadRegistryValue(keyPath As String, valueName As String) As String
        Try
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry32), subKey As RegistryKey = baseKey.OpenSubKey(keyPath)
                Return subKey.GetValue(valueName).ToString()
            End Using
        Catch ex As Exception
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Treats the clicked label's Tag as a file path and shows the whole file in VersionBox. Any
    ''' failure leaves the box as it was.
    ''' </summary>
    Private Sub Label_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        Try
            Dim senderLabel As Label = CType(sender, Label)
            Dim reader As StreamReader = New StreamReader(CStr(senderLabel.Tag))
            VersionBox.Text = reader.ReadToEnd()
            reader.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
