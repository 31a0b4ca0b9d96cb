''' <summary>
''' The window that the "/u" start shows (App.xaml.vb): its plainest form. OK ends it with True, so the
''' program starts again; Cancel or closing ends it with False.
''' </summary>
Partial Public NotInheritable Class DeviceSyncWindow

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DialogResult = True
    End Sub
End Class
