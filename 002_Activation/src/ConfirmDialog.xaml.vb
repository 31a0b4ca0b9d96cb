' Code-behind for a confirmation dialog that records which button closed it. A button's Tag picks
' a MessageBoxResult, the window closes, and the caller then reads GetResult and GetIsChecked. On
' load it uses cast.ico from the application folder as its icon when that file exists, and takes
' the shared flow direction.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' ConfirmDialog.xaml 的交互逻辑
''' </summary>
Partial Public Class ConfirmDialog
    ''' <summary>
    ''' Stays Cancel if the window closes without a button click.
    ''' </summary>
    Private _result As MessageBoxResult = MessageBoxResult.Cancel

    Public Function GetIsChecked() As Boolean
        ' Throws if the checkbox is left indeterminate, because IsChecked then has no value.
        Return ConfirmCheckBox.IsChecked.Value
    End Function

    Public Function GetResult() As MessageBoxResult
        Return _result
    End Function

    Private Sub SetResult(result As MessageBoxResult)
        _result = result
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Dim f = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cast.ico")
        If File.Exists(f) Then
            Icon = New BitmapImage(New Uri(f))
        End If
        RenderOptions.SetBitmapScalingMode(Me, BitmapScalingMode.HighQuality)
        FlowDirection = AppState.Flow
    End Sub

    Private Sub button_Click(sender As Object, e As RoutedEventArgs)
        Dim name = CStr(CType(sender, Button).Tag)
        Select Case name
            Case "null"
                SetResult(MessageBoxResult.No)
            Case "true"
                SetResult(MessageBoxResult.Yes)
            Case "cancel"
                SetResult(MessageBoxResult.Cancel)
        End Select
        ' A Tag outside the three cases leaves the earlier result in place, but the window still
        ' closes.
        Me.Close()
    End Sub

End Class
