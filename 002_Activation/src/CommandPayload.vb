Imports Newtonsoft.Json.Linq

''' <summary>
''' A board command sent by another program as JSON text: the part of the board it is for (Target), what to do there
''' (Action) and its arguments (Data), as CommandDispatcher.HandleBoardCommand reads them.
''' </summary>
Public NotInheritable Class CommandPayload
    Public Property Target As String
    Public Property Action As String
    Public Property Data As JObject
End Class
