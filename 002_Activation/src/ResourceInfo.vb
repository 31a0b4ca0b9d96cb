''' <summary>
''' Groups a resource's integer id with its name, path and extension strings.
''' </summary>
Public Structure ResourceInfo
    Public Id As Integer
    Public Name As String
    Public Path As String
    Public Extension As String
End Structure
