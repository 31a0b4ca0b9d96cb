Public Structure TextSet

    Private _first As String
    Private _second As String
    Private _third As String
    Private _fourth As String

    Public Function GetFirst() As String
        Return _first
    End Function

    Public Sub SetFirst(value As String)
        _first = value
    End Sub

    Public Function GetSecond() As String
        Return _second
    End Function

    Public Sub SetSecond(value As String)
        _second = value
    End Sub

    Public Function GetThird() As String
        Return _third
    End Function

    Public Sub SetThird(value As String)
        _third = value
    End Sub

    Public Function GetFourth() As String
        Return _fourth
    End Function

    Public Sub SetFourth(value As String)
        _fourth = value
    End Sub

End Structure 'TextSet
