Imports System.Threading
Namespace Global.Evdenex.Extend.BBT.View
''' <summary>
''' Plain stand-in for the importer of Word, PowerPoint and Flash files, whose work is done by Office and the Flash
''' player, host programs that are not here. No importer is available: WordDoc, PptDoc and Flash are False, and an
''' import starts nothing and answers False, so the caller has nothing to wait for.
''' </summary>
Public Class FileImportWindow
    Public ReadOnly Property WordDoc As Boolean = False
    Public ReadOnly Property PptDoc As Boolean = False
    Public ReadOnly Property Flash As Boolean = False
    Public Property WordDocHave As Boolean
    Public Property PptDocHave As Boolean
    Public Property FlashHave As Boolean

    ''' <summary>True when an import started that sets mark once it ends.</summary>
    Public Function ImportOffice(Of T)(fileName As String, mark As AutoResetEvent) As Boolean
        Return False
    End Function

    Public Function ImportFlash(fileName As String, mark As AutoResetEvent) As Boolean
        Return False
    End Function

    ''' <summary>The progress dialog's cancel callback: no import runs here, so there is nothing to cancel.</summary>
    Public Sub CancelOperation()
    End Sub
End Class

''' <summary>A Word document opened in Office (host): only names the importer, see FileImportWindow.</summary>
Public NotInheritable Class DocHandle
End Class

''' <summary>A PowerPoint presentation opened in Office (host): only names the importer, see FileImportWindow.</summary>
Public NotInheritable Class PptHandle
End Class
End Namespace
