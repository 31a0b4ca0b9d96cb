Imports System.IO
Imports System.Reflection
Imports System.Resources
Namespace Global.Evdenex.Ex
Public NotInheritable Class ResourceManagerHelper
    ''' <summary>
    ''' The assembly's embedded resource of that name, or else its WPF resource (in "&lt;assembly&gt;.g.resources") at
    ''' that path; Nothing when there is neither.
    ''' </summary>
    Public Shared Function GetResourceStream(resourceAssembly As Assembly, name As String) As Stream
        Dim stream As Stream = resourceAssembly.GetManifestResourceStream(name)
        If stream IsNot Nothing Then Return stream
        Dim manager As New ResourceManager(resourceAssembly.GetName().Name & ".g", resourceAssembly)
        Return manager.GetStream(name.Replace("\"c, "/"c).ToLowerInvariant())
    End Function
End Class
End Namespace
