Namespace Global.Evdenex.Controls.FolderTree

    ''' <summary>
    ''' A folder of a folder tree, whose subfolders are read from disk when it is first expanded. Instance is the
    ''' root of the tree; CustomFolderNameDictionary maps folder paths to the names shown for them.
    ''' </summary>
    Public Class FileSystemObjectViewModel

        Public Shared ReadOnly Property Instance As New FileSystemObjectViewModel(Nothing, Nothing)
        Public Shared ReadOnly Property CustomFolderNameDictionary As New Dictionary(Of String, String)

        Private ReadOnly _path As String
        Private _isExpanded As Boolean

        Public Sub New(path As String, parent As FileSystemObjectViewModel)
            _path = path
        End Sub

        Public ReadOnly Property Folders As New ObservableCollection(Of FileSystemObjectViewModel)

        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(value As Boolean)
                _isExpanded = value
                If value AndAlso Folders.Count = 0 AndAlso Directory.Exists(_path) Then
                    For Each folder In Directory.GetDirectories(_path)
                        Folders.Add(New FileSystemObjectViewModel(folder, Me))
                    Next
                End If
            End Set
        End Property

        ''' <summary>Empties the tree below the folder, ready to be filled again.</summary>
        Public Shared Sub Preset(folder As FileSystemObjectViewModel)
            folder.Folders.Clear()
            folder._isExpanded = False
        End Sub

    End Class

End Namespace
