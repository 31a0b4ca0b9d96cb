''' <summary>
''' Value-type bundle of four strings, a program path, icon path, arguments and tooltip, exposed
''' through get and set methods. Being a Structure, a setter called on a copy changes only that
''' copy.
''' </summary>
Public Structure TextSet

    Private _programPath As String
    Private _iconPath As String
    Private _arguments As String
    Private _toolTip As String

    Public Function GetProgramPath() As String
        Return _programPath
    End Function

    Public Sub SetProgramPath(value As String)
        _programPath = value
    End Sub

    Public Function GetIconPath() As String
        Return _iconPath
    End Function

    Public Sub SetIconPath(value As String)
        _iconPath = value
    End Sub

    Public Function GetArguments() As String
        Return _arguments
    End Function

    Public Sub SetArguments(value As String)
        _arguments = value
    End Sub

    Public Function GetToolTip() As String
        Return _toolTip
    End Function

    Public Sub SetToolTip(value As String)
        _toolTip = value
    End Sub

End Structure 'TextSet
