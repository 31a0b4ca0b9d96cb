' Part of the small working replacement for PdfFileWriter (see PdfDocument.vb): a picture read from a file with
' System.Drawing, kept as its RGB pixels and, where it has transparent pixels, an alpha soft mask, both zlib-compressed.
Namespace PdfFileWriter

    Public Class PdfImage

        Public ReadOnly Property WidthPix As Integer
        Public ReadOnly Property HeightPix As Integer
        Friend ReadOnly Property ObjectNumber As Integer
        Friend ReadOnly Property ResourceName As String
        Private ReadOnly _maskObject As Integer
        Private ReadOnly _rgb As Byte()
        Private ReadOnly _alpha As Byte()

        ''' <summary>Reads the picture; no image options are taken (Nothing).</summary>
        Public Sub New(document As PdfDocument, imageFileName As String, imageControl As Object)
            ' The imageControl argument is never read, so every picture is kept whole, pixel for
            ' pixel, as the file holds it. In PdfFileWriter an image control can instead crop the
            ' picture, lower its resolution or set its quality.
            Using bitmap As New System.Drawing.Bitmap(imageFileName)
                WidthPix = bitmap.Width
                HeightPix = bitmap.Height
                Dim data = bitmap.LockBits(New System.Drawing.Rectangle(0, 0, WidthPix, HeightPix),
                    System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                Dim row(WidthPix * 4 - 1) As Byte
                _rgb = New Byte(WidthPix * HeightPix * 3 - 1) {}
                _alpha = New Byte(WidthPix * HeightPix - 1) {}
                For y As Integer = 0 To HeightPix - 1
                    ' Each row holds blue, green, red and alpha bytes.
                    Runtime.InteropServices.Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, row.Length)
                    For x As Integer = 0 To WidthPix - 1
                        Dim pixel = y * WidthPix + x
                        _rgb(pixel * 3) = row(x * 4 + 2)
                        _rgb(pixel * 3 + 1) = row(x * 4 + 1)
                        _rgb(pixel * 3 + 2) = row(x * 4)
                        _alpha(pixel) = row(x * 4 + 3)
                    Next
                Next
                bitmap.UnlockBits(data)
            End Using
            ObjectNumber = document.NewObjectNumber()
            If _alpha.Any(Function(a) a < 255) Then _maskObject = document.NewObjectNumber()
            ResourceName = "/I" & ObjectNumber
            document.Images.Add(Me)
        End Sub

        Friend Sub Write(objects As IDictionary(Of Integer, Byte()))
            Dim entries = String.Format("/Type /XObject /Subtype /Image /Width {0} /Height {1} /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /FlateDecode",
                WidthPix, HeightPix)
            If _maskObject <> 0 Then
                entries &= " /SMask " & _maskObject & " 0 R"
                objects(_maskObject) = PdfDocument.StreamObject(String.Format(
                    "/Type /XObject /Subtype /Image /Width {0} /Height {1} /ColorSpace /DeviceGray /BitsPerComponent 8 /Filter /FlateDecode",
                    WidthPix, HeightPix), Zlib(_alpha))
            End If
            objects(ObjectNumber) = PdfDocument.StreamObject(entries, Zlib(_rgb))
        End Sub

        ''' <summary>FlateDecode data: a zlib header, the deflated bytes and the Adler-32 checksum.</summary>
        Private Shared Function Zlib(data As Byte()) As Byte()
            Using output As New MemoryStream()
                output.WriteByte(&H78)
                output.WriteByte(&H9C)
                Using deflate As New DeflateStream(output, CompressionLevel.Optimal, True)
                    deflate.Write(data, 0, data.Length)
                End Using
                Dim a As UInteger = 1, b As UInteger = 0
                For Each value In data
                    a = (a + value) Mod 65521UI
                    b = (b + a) Mod 65521UI
                Next
                Dim checksum = (b << 16) Or a
                For shift As Integer = 24 To 0 Step -8
                    output.WriteByte(CByte((checksum >> shift) And &HFFUI))
                Next
                Return output.ToArray()
            End Using
        End Function

    End Class

End Namespace
