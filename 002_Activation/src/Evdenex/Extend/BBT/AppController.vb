Imports Evdenex.Extend.BBT.Model
Namespace Global.Evdenex.Extend.BBT.Controller
''' <summary>
''' Plain stand-in for the client of the classroom server, which sends pictures to the students' machines. No classroom
''' server is here, so nothing is sent and Send answers False.
''' </summary>
Public Class AppController
    Public Function Send(kind As SendingKind, files As String()) As Boolean
        Return False
    End Function
End Class
End Namespace
