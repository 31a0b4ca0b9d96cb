Imports System.IO

Friend Module AppFolders

#Region "Method"

    ''' <summary>
    ''' 默认的配置文件存储路径
    ''' </summary>
    Public Function EnsureDataFolder() As String
        ' Builds the folder under the machine-wide application data path, not a per-user one.
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "EvdeNex")
        ' The folder is only created when missing, so callers always get back an existing folder
        ' unless creation throws.
        If Not Directory.Exists(folder) Then
            Directory.CreateDirectory(folder)
        End If

        Return folder
    End Function

#End Region 'Method

End Module 'AppFolders
