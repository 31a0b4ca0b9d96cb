''' <summary>
''' Value type holding one option record: an integer id plus name, value and description strings,
''' each reached through a Get/Set method pair. As a Structure it is copied on assignment, so
''' setting a field on a copy leaves the original unchanged.
''' </summary>
Public Structure OptionEntry
    Private _id As Integer
    Private _name As String
    Private _value As String
    Private _description As String

    Public Function GetId() As Integer
        Return _id
    End Function

    Public Sub SetId(ByVal value As Integer)
        _id = value
    End Sub

    Public Function GetName() As String
        Return _name
    End Function

    Public Sub SetName(ByVal value As String)
        _name = value
    End Sub

    Public Function GetValue() As String
        Return _value
    End Function

    Public Sub SetValue(ByVal value As String)
        _value = value
    End Sub

    Public Function GetDescription() As String
        Return _description
    End Function

    Public Sub SetDescription(ByVal value As String)
        _description = value
    End Sub
End Structure
