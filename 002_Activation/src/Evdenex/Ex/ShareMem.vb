Imports System.IO.MemoryMappedFiles
Namespace Global.Evdenex.Ex
''' <summary>
''' Named shared memory. Init opens the block of that name or creates it; every method returns 0 on
''' success. A block stays open for the life of the process, because callers drop their ShareMem
''' right after writing and other processes read it later.
''' </summary>
Public Class ShareMem
    Private Shared ReadOnly _opened As New Dictionary(Of String, MemoryMappedFile)()
    Private _view As MemoryMappedViewAccessor
    Private _size As Long

    Public Function Init(name As String, size As Long) As Integer
        Try
            Dim file As MemoryMappedFile = Nothing
            SyncLock _opened
                If Not _opened.TryGetValue(name, file) Then
                    file = MemoryMappedFile.CreateOrOpen(name, size)
                    _opened.Add(name, file)
                End If
            End SyncLock
            _view = file.CreateViewAccessor(0, size)
            _size = size
            Return 0
        Catch
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Copies count bytes from the block, starting at offset, into data.
    ''' </summary>
    Public Function Read(data As Byte(), offset As Integer, count As Integer) As Integer
        If _view Is Nothing OrElse offset + count > _size Then Return 1
        _view.ReadArray(offset, data, 0, count)
        Return 0
    End Function

    ''' <summary>
    ''' Copies count bytes of data into the block, starting at offset.
    ''' </summary>
    Public Function Write(data As Byte(), offset As Integer, count As Integer) As Integer
        If _view Is Nothing OrElse offset + count > _size Then Return 1
        _view.WriteArray(offset, data, 0, count)
        _view.Flush()
        Return 0
    End Function
End Class
End Namespace
