Imports System.IO

Imports Evdenex.Ex

''' <summary>
''' Singleton around an XmlConfig stored as settings.xml in the machine-wide data folder;
''' AppSettings reads and writes all of its keys through it.
''' </summary>
Friend Class SettingsStore2

#Region "Members"

    Private _fileName As String
    Private _config As XmlConfig = Nothing

#End Region 'Members

#Region "Singleton"

    Private Shared _instance As SettingsStore2 = Nothing

    Public Shared Function GetInstance() As SettingsStore2
        If _instance Is Nothing Then
            _instance = New SettingsStore2
        End If

        Return _instance
    End Function

#End Region 'Singleton

#Region "Construction"

    Private Sub New()
        _config = Nothing
        ' EnsureDataFolder creates the folder if needed, so the later save in LoadConfig has
        ' somewhere to write.
        _fileName = System.IO.Path.Combine(AppFolders.EnsureDataFolder(), "settings.xml")

        'load config
        LoadConfig()
    End Sub
#End Region 'Construction

#Region "Methods"

    ''' <summary>
    ''' Load config file.
    ''' </summary>
    Public Sub LoadConfig()
        Try
            ' If the file is missing or cannot be parsed, it is deleted and replaced by an empty
            ' <Settings /> document, which drops every stored value so defaults apply.
            _config = New XmlConfig(_fileName, False)
        Catch
            If File.Exists(_fileName) Then
                Try
                    File.Delete(_fileName)
                Catch
                End Try
            End If
            _config = New XmlConfig("<Settings />")
            _config.Save(_fileName)
        End Try
    End Sub

    Public Sub SetSetting(key As String, value As String)
        ' Commits after every single value, so each call writes to disk.
        _config.Settings(key).Value = value
        Commit()
    End Sub

    Public Function GetSetting(key As String) As String
        Return _config.Settings(key).Value
    End Function

    Public Sub Commit()
        _config.Commit()
    End Sub

    ''' <summary>
    ''' Disposes the config and clears the singleton, so the next GetInstance reloads from disk; an
    ''' instance still held elsewhere is left with no config.
    ''' </summary>
    Public Sub Release()
        _config.Dispose()

        _config = Nothing

        SettingsStore2._instance = Nothing
    End Sub

#End Region 'Methods

End Class 'SettingsStore2
