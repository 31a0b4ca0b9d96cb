Imports System.Windows

''' <summary>
''' The running application: the LauncherApplication of App.xaml.vb, whose GetAssemblyInfo the callers
''' read. Typed Object while App.xaml.vb is not in the build.
''' </summary>
Friend NotInheritable Class AppInfo

    Public Shared Function GetApplication() As Object
        Return Application.Current
    End Function

    Public Shared Function jk() As Object
        Return GetApplication()
    End Function

End Class
