Imports System.IO

''' <summary>
''' 客户端更新: the updater program beside the executable, the one ActivationWindow starts (its name is a
''' hidden string). Without it there is no update to run, and nothing is done.
''' </summary>
Friend NotInheritable Class UpdateChecker

    Private ReadOnly UpdaterPath As String =
            Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143498449))

    ''' <summary>
    ''' 是否可以更新
    ''' </summary>
    Public Function CanUpdate() As Boolean
        Return File.Exists(UpdaterPath)
    End Function

    ''' <summary>
    ''' 启动更新程序 with the argument ActivationWindow gives it, elevated when asked; a failure to start,
    ''' such as a declined elevation prompt, is ignored.
    ''' </summary>
    Public Sub StartUpdater(ByVal runAsAdmin As Boolean)
        Dim info As New ProcessStartInfo(UpdaterPath, StringDecoder.GetString(-2143499996)) With {.UseShellExecute = True}
        If runAsAdmin Then info.Verb = "runas"
        Try
            Process.Start(info)
        Catch
        End Try
    End Sub

End Class
