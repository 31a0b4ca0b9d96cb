Namespace Global.Evdenex.Ex
Public NotInheritable Class WpfExtensions
    ''' <summary>
    ''' The exception's type, message and stack, followed by those of each inner exception, for an error report.
    ''' </summary>
    Public Shared Function GetExceptionDetail(ex As Exception) As String
        Return ex.ToString()
    End Function
End Class
End Namespace
