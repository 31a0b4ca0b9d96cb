Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Namespace Global.Evdenex.Utilities.ScreenRecord.Core
''' <summary>
''' Small working replacement for the recorder's video encoder, outside code that no registry serves: it writes a
''' Motion-JPEG AVI, each frame a JPEG picture, which Windows plays with its own MJPEG decoder. The headers are written
''' first and their frame counts and sizes filled in by Dispose, followed by the index.
''' </summary>
Friend NotInheritable Class VideoEncoder
    Implements IDisposable

    Public Const Extension As String = ".avi"
    ' Where the headers keep what is known only at the end: the frame counts and the size of the frame list.
    Private Const TotalFramesAt As Integer = 48
    Private Const StreamLengthAt As Integer = 140
    Private Const MovieSizeAt As Integer = 216
    Private Const MovieStart As Integer = 220

    Private ReadOnly _writer As BinaryWriter
    Private ReadOnly _index As New List(Of KeyValuePair(Of Integer, Integer))()

    Public Sub New(fileName As String, width As Integer, height As Integer, framesPerSecond As Integer)
        _writer = New BinaryWriter(File.Create(fileName))
        Text("RIFF") : _writer.Write(0) : Text("AVI ")
        Text("LIST") : _writer.Write(192) : Text("hdrl")
        Text("avih") : _writer.Write(56)
        Numbers(1000000 \ framesPerSecond, 0, 0, &H10, 0, 0, 1, 0, width, height, 0, 0, 0, 0)
        Text("LIST") : _writer.Write(116) : Text("strl")
        Text("strh") : _writer.Write(56) : Text("vids") : Text("MJPG")
        Numbers(0, 0, 0, 1, framesPerSecond, 0, 0, 0, -1, 0)
        _writer.Write(CShort(0)) : _writer.Write(CShort(0)) : _writer.Write(CShort(width)) : _writer.Write(CShort(height))
        Text("strf") : _writer.Write(40)
        _writer.Write(40) : _writer.Write(width) : _writer.Write(height) : _writer.Write(CShort(1)) : _writer.Write(CShort(24))
        Text("MJPG") : Numbers(width * height * 3, 0, 0, 0, 0)
        Text("LIST") : _writer.Write(0) : Text("movi")
    End Sub

    Public Sub AddFrame(frame As Bitmap)
        Using picture As New MemoryStream()
            frame.Save(picture, ImageFormat.Jpeg)
            _index.Add(New KeyValuePair(Of Integer, Integer)(CInt(_writer.BaseStream.Position) - MovieStart, CInt(picture.Length)))
            Text("00dc") : _writer.Write(CInt(picture.Length))
            picture.WriteTo(_writer.BaseStream)
            If picture.Length Mod 2 = 1 Then _writer.Write(CByte(0))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim indexAt As Integer = CInt(_writer.BaseStream.Position)
        Text("idx1") : _writer.Write(16 * _index.Count)
        For Each entry In _index
            Text("00dc") : Numbers(&H10, entry.Key, entry.Value)
        Next
        Dim length As Integer = CInt(_writer.BaseStream.Position)
        Patch(4, length - 8)
        Patch(TotalFramesAt, _index.Count)
        Patch(StreamLengthAt, _index.Count)
        Patch(MovieSizeAt, indexAt - MovieStart)
        _writer.Dispose()
    End Sub

    Private Sub Text(fourCC As String)
        _writer.Write(Encoding.ASCII.GetBytes(fourCC))
    End Sub

    Private Sub Numbers(ParamArray values As Integer())
        For Each value In values
            _writer.Write(value)
        Next
    End Sub

    Private Sub Patch(offset As Integer, value As Integer)
        _writer.Seek(offset, SeekOrigin.Begin)
        _writer.Write(value)
    End Sub
End Class
End Namespace
