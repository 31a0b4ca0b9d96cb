''' <summary>
''' The program's string table is not part of these sources, and by the owner's rule its strings
''' are not decoded: every hidden string reads as String.Empty.
''' </summary>
Friend NotInheritable Class StringDecoder
    Public Shared Function GetString(id As Integer) As String
        Return String.Empty
    End Function
End Class
