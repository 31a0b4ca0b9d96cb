''' <summary>
''' Declares twenty-three shared read-only string fields, named only by number, with no
''' initializers. Because they are Shared, the empty public instance constructor cannot assign them,
''' and creating an instance adds no per-object state.
''' </summary>
Friend Class ResourceKeys

#Region "Const Key"

    Public Shared ReadOnly Key01 As String
    Public Shared ReadOnly Key02 As String
    Public Shared ReadOnly Key03 As String
    Public Shared ReadOnly Key04 As String
    Public Shared ReadOnly Key05 As String
    Public Shared ReadOnly Key06 As String
    Public Shared ReadOnly Key07 As String
    Public Shared ReadOnly Key08 As String
    Public Shared ReadOnly Key09 As String
    Public Shared ReadOnly Key10 As String
    Public Shared ReadOnly Key11 As String
    Public Shared ReadOnly Key12 As String
    Public Shared ReadOnly Key13 As String
    Public Shared ReadOnly Key14 As String
    Public Shared ReadOnly Key15 As String
    Public Shared ReadOnly Key16 As String
    Public Shared ReadOnly Key17 As String
    Public Shared ReadOnly Key18 As String
    Public Shared ReadOnly Key19 As String
    Public Shared ReadOnly Key20 As String
    Public Shared ReadOnly Key21 As String
    Public Shared ReadOnly Key22 As String
    Public Shared ReadOnly Key23 As String

    Public Sub New()
    End Sub

#End Region 'Const Key

End Class 'ResourceKeys
