Imports System.IO
Imports System.Security.Cryptography
Namespace Global.Evdenex.Ex
''' <summary>
''' Cache of files named by the MD5 hash of their content, so the same content is stored once.
''' MaxCapacity is in megabytes; MaxCapacityNow is raised when GetCacheFile leaves the folder at or
''' above it.
''' </summary>
Public Class CacheFilesManager
    Public Event MaxCapacityNow(currentSize As Double, maxCapacity As Double)

    Public Property CacheFolder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
    Public Property MaxCapacity As Double = 500

    ''' <summary>
    ''' Copies the file into the cache folder and returns the path of the cached copy.
    ''' </summary>
    Public Function GetCacheFile(sourcePath As String) As String
        Dim result As String = SaveFileWithHashName(sourcePath, CacheFolder, Path.GetExtension(sourcePath))
        Dim size As Double = New DirectoryInfo(CacheFolder).GetFiles().Sum(Function(f) f.Length) / 1024.0 / 1024.0
        If size >= MaxCapacity Then
            RaiseEvent MaxCapacityNow(size, MaxCapacity)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Stores data as folder\hash+extension unless that file is already there, and returns its path.
    ''' </summary>
    Public Shared Function SaveFileWithHashName(data As Byte(), folder As String, extension As String) As String
        Directory.CreateDirectory(folder)
        Dim target As String = Path.Combine(folder, HashName(data) & extension)
        If Not File.Exists(target) Then
            File.WriteAllBytes(target, data)
        End If
        Return target
    End Function

    ''' <summary>The MD5 hash of the content in lower-case hex: the name the content is stored under.</summary>
    Friend Shared Function HashName(data As Byte()) As String
        Using md5 As MD5 = MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(data)).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Public Shared Function SaveFileWithHashName(sourcePath As String, folder As String, extension As String) As String
        Return SaveFileWithHashName(File.ReadAllBytes(sourcePath), folder, extension)
    End Function

    Public Shared Function SaveFileWithHashName(stream As Stream, folder As String, extension As String) As String
        Using buffer As New MemoryStream()
            stream.CopyTo(buffer)
            Return SaveFileWithHashName(buffer.ToArray(), folder, extension)
        End Using
    End Function
End Class
End Namespace
