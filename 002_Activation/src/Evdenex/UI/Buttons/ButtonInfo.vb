Namespace Global.Evdenex.UI.Buttons

''' <summary>
''' What a toolbar button is made of: the control type, the key of its command in MainViewModel.Commands, the
''' command's parameter and, for a SplitButton, the buttons of its popup in order.
''' </summary>
Public Class ButtonInfo
    Public Property ID As String
    Public Property TypeName As String
    Public Property Command As String
    Public Property CommandParameter As Object
    Public Property Tag As Object
    Public Property GroupName As String
    Public Property Content As Object
    Public Property Visibility As Boolean
    Public Property Children As List(Of ButtonInfo)

    ''' <summary>
    ''' The button group of that ID in the file Buttons.xml beside the program, read afresh, so that a caller may
    ''' change what it gets.
    ''' </summary>
    Friend Shared Function LoadGroup(id As String) As ButtonInfo
        Dim file = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Buttons.xml")
        Return Read(XDocument.Load(file).Root.Elements().First(Function(e) e.@ID = id))
    End Function

    Private Shared Function Read(e As XElement) As ButtonInfo
        Return New ButtonInfo With {.ID = e.@ID, .TypeName = e.@TypeName, .Command = e.@Command, .CommandParameter = e.@CommandParameter,
            .GroupName = e.@GroupName, .Content = e.@Content, .Visibility = True, .Children = e.Elements().Select(AddressOf Read).ToList()}
    End Function

End Class
End Namespace
