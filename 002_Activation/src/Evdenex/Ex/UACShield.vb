Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Namespace Global.Evdenex.Ex
''' <summary>
''' Whether this process runs elevated, and the shield icon Windows puts on actions that need elevation.
''' </summary>
Public NotInheritable Class UACShield
    Public Shared Function IsAdmin() As Boolean
        Using identity As WindowsIdentity = WindowsIdentity.GetCurrent()
            Return New WindowsPrincipal(identity).IsInRole(WindowsBuiltInRole.Administrator)
        End Using
    End Function

    Public Shared Function ShieldIcon() As ImageSource
        Dim icon As System.Drawing.Icon = System.Drawing.SystemIcons.Shield
        Dim image As BitmapSource = Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
        image.Freeze()
        Return image
    End Function
End Class
End Namespace
