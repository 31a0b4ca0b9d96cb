Imports System.Windows

''' <summary>
''' The running application: the LauncherApplication of App.xaml.vb, whose GetAssemblyInfo the callers read.
''' </summary>
Friend NotInheritable Class AppInfo

    Public Shared Function GetApplication() As LauncherApplication
        Return CType(Application.Current, LauncherApplication)
    End Function

End Class
