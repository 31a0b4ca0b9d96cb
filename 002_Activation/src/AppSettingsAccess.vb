''' <summary>
''' Exposes the default settings instance through a module-level Settings property that callers use
''' without naming the module.
''' </summary>
<HideModuleName()>
<DebuggerNonUserCode()>
Friend Module AppSettingsAccess
    <System.ComponentModel.Design.HelpKeyword("My.Settings")>
    Friend ReadOnly Property Settings() As Evdenex.Board.MySettings
        Get
            Return Evdenex.Board.MySettings.Default
        End Get
    End Property
End Module
