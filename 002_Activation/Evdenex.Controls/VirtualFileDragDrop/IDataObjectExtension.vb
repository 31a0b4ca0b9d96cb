Namespace Global.Evdenex.Controls.VirtualFileDragDrop

    ''' <summary>
    ''' Reads files that a drag source offers only as contents (FileGroupDescriptorW with FileContents), such as
    ''' mail attachments. GetDataAsFileDrop writes them into a new temporary folder and returns the paths of the
    ''' top-level entries, as a file drop would.
    ''' </summary>
    Public Module IDataObjectExtension

        ''' <summary>
        ''' The clipboard format names: the descriptor list, and the contents of the files, which
        ''' are asked for one at a time by index.
        ''' </summary>
        Private Const FileGroupDescriptorW As String = "FileGroupDescriptorW"
        Private Const FileContents As String = "FileContents"
        ' FILEDESCRIPTORW: dwFlags at 0, dwFileAttributes at 36, nFileSizeLow at 68, cFileName (260 UTF-16
        ' characters) at 72; 592 bytes in all. The group starts with the count of descriptors.
        Private Const DescriptorSize As Integer = 592
        ''' <summary>
        ''' These bits in dwFlags tell whether the attributes and size fields of a descriptor are
        ''' filled in. The third constant is the directory bit of dwFileAttributes.
        ''' </summary>
        Private Const FD_ATTRIBUTES As Integer = &H4
        Private Const FD_FILESIZE As Integer = &H40
        Private Const FILE_ATTRIBUTE_DIRECTORY As Integer = &H10

        Public Function GetDataPresentAsFileGroupDescriptorW(data As IDataObject) As Boolean
            Return data.GetDataPresent(FileGroupDescriptorW)
        End Function

        Public Function GetDataAsFileDrop(data As IDataObject) As String()
            ' WPF hands this format over as a MemoryStream, which is read whole into bytes.
            Dim group = CType(data.GetData(FileGroupDescriptorW), MemoryStream).ToArray()
            ' A random folder name under the temp path keeps separate drops apart. It is created
            ' by the CreateDirectory calls below.
            Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
            Dim files As New List(Of String)
            ' The first four bytes hold the count of descriptors; a count of 0 returns an empty
            ' array.
            For i = 0 To BitConverter.ToInt32(group, 0) - 1
                ' Descriptors follow the count back to back. For example, the descriptor at index
                ' 2 starts at byte 4 + 2 * 592 = 1188.
                Dim offset = 4 + i * DescriptorSize
                Dim flags = BitConverter.ToInt32(group, offset)
                ' 520 bytes are the 260 UTF-16 characters of cFileName, cut at the first null
                ' character.
                Dim name = Encoding.Unicode.GetString(group, offset + 72, 520).Split(ChrW(0))(0)
                Dim target = Path.Combine(folder, name)
                ' An entry is a folder only when its attributes are marked as present and include
                ' the directory bit.
                If (flags And FD_ATTRIBUTES) <> 0 AndAlso (BitConverter.ToInt32(group, offset + 36) And FILE_ATTRIBUTE_DIRECTORY) <> 0 Then
                    Directory.CreateDirectory(target)
                Else
                    ' Names may hold a relative path, such as a\b.txt, so the file's parent folder
                    ' is made first.
                    Directory.CreateDirectory(Path.GetDirectoryName(target))
                    ' Without a stated size, UInteger.MaxValue leaves the global-memory copy
                    ' bounded only by the block's own size.
                    Dim size = If((flags And FD_FILESIZE) <> 0, BitConverter.ToUInt32(group, offset + 68), UInteger.MaxValue)
                    Using output = File.Create(target)
                        CopyFileContents(data, i, size, output)
                    End Using
                End If
                ' Only top-level entries, with no backslash in their names, are returned; nested
                ' ones lie inside them, as in a file drop.
                If name.IndexOf("\"c) < 0 Then
                    files.Add(target)
                End If
            Next
            Return files.ToArray()
        End Function

        ''' <summary>Copies the contents of the index-th file, given as a stream or as global memory.</summary>
        Private Sub CopyFileContents(data As IDataObject, index As Integer, size As UInteger, output As Stream)
            ' Asks for FileContents of the index-th file through lindex, taking either a stream or
            ' global memory.
            Dim format As New System.Runtime.InteropServices.ComTypes.FORMATETC With {
                .cfFormat = CShort(DataFormats.GetDataFormat(FileContents).Id),
                .dwAspect = System.Runtime.InteropServices.ComTypes.DVASPECT.DVASPECT_CONTENT,
                .lindex = index,
                .tymed = System.Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTREAM Or System.Runtime.InteropServices.ComTypes.TYMED.TYMED_HGLOBAL}
            Dim medium As System.Runtime.InteropServices.ComTypes.STGMEDIUM = Nothing
            ' The COM IDataObject's GetData takes a FORMATETC with an index, which the WPF
            ' interface cannot give.
            CType(data, System.Runtime.InteropServices.ComTypes.IDataObject).GetData(format, medium)
            Try
                If medium.tymed = System.Runtime.InteropServices.ComTypes.TYMED.TYMED_ISTREAM Then
                    Dim stream = CType(Marshal.GetObjectForIUnknown(medium.unionmember), System.Runtime.InteropServices.ComTypes.IStream)
                    ' A 64 KiB buffer, since the VB bound 65535 makes 65536 elements.
                    Dim buffer(65535) As Byte
                    ' IStream.Read writes the count of bytes it read to this unmanaged int, which
                    ' is read back after each call.
                    Dim count = Marshal.AllocCoTaskMem(4)
                    Try
                        Do
                            stream.Read(buffer, buffer.Length, count)
                            Dim read = Marshal.ReadInt32(count)
                            ' A read of 0 bytes marks the end of the stream.
                            If read = 0 Then Exit Do
                            output.Write(buffer, 0, read)
                        Loop
                    Finally
                        Marshal.FreeCoTaskMem(count)
                        Marshal.ReleaseComObject(stream)
                    End Try
                Else
                    ' Global memory may be larger than the file; the descriptor's size, when given, bounds it.
                    Dim length = CInt(Math.Min(GlobalSize(medium.unionmember).ToUInt64(), size))
                    Dim bytes(length - 1) As Byte
                    ' GlobalLock gives a pointer to the block, whose bytes are copied out before
                    ' it is unlocked.
                    Marshal.Copy(GlobalLock(medium.unionmember), bytes, 0, length)
                    GlobalUnlock(medium.unionmember)
                    output.Write(bytes, 0, length)
                End If
            Finally
                ' Frees the medium, whether a stream or global memory, including when the copy
                ' throws.
                ReleaseStgMedium(medium)
            End Try
        End Sub

        ''' <summary>
        ''' GlobalLock, GlobalUnlock and GlobalSize are the kernel32 calls used to read a global
        ''' memory block.
        ''' </summary>
        <DllImport("kernel32.dll")>
        Private Function GlobalLock(handle As IntPtr) As IntPtr
        End Function

        <DllImport("kernel32.dll")>
        Private Function GlobalUnlock(handle As IntPtr) As Boolean
        End Function

        <DllImport("kernel32.dll")>
        Private Function GlobalSize(handle As IntPtr) As UIntPtr
        End Function

        ''' <summary>
        ''' ByRef, because the OLE call takes a pointer to the STGMEDIUM structure.
        ''' </summary>
        <DllImport("ole32.dll")>
        Private Sub ReleaseStgMedium(ByRef medium As System.Runtime.InteropServices.ComTypes.STGMEDIUM)
        End Sub

    End Module

End Namespace
