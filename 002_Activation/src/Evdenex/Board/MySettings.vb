Namespace Global.Evdenex.Board
''' <summary>
''' The program's My.Settings; it declares no settings of its own.
''' </summary>
Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared ReadOnly _default As MySettings = CType(Synchronized(New MySettings()), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return _default
        End Get
    End Property
End Class
End Namespace
