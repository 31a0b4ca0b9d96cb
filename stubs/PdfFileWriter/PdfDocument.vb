' Small working replacement for PdfFileWriter, an outside PDF writer that no registry serves. Only the members the
' board calls: a document of pages, each drawing pictures. CreateFile writes a plain PDF 1.4 file: a catalog, the page
' tree, the pages with their content streams, and each picture as an image of its decoded pixels (FlateDecode), with
' its transparency as a soft mask.
' This file: the document, which numbers the PDF objects and writes the file.
Namespace PdfFileWriter

    Public Enum UnitOfMeasure
        Point
    End Enum

    Public Class PdfDocument
        Implements IDisposable

        Private Const CatalogObject As Integer = 1
        Private Const PagesObject As Integer = 2

        Private ReadOnly _fileName As String
        Private _lastObject As Integer = PagesObject
        Friend ReadOnly Pages As New List(Of PdfPage)()
        Friend ReadOnly Images As New List(Of PdfImage)()

        ''' <summary>
        ''' Width and height are the default page size, for pages made without one; every page here gives its own.
        ''' </summary>
        Public Sub New(width As Double, height As Double, unit As UnitOfMeasure, fileName As String)
            _fileName = fileName
        End Sub

        Friend Function NewObjectNumber() As Integer
            _lastObject += 1
            Return _lastObject
        End Function

        ''' <summary>Writes the whole file, once every page is drawn.</summary>
        Public Sub CreateFile()
            Dim objects As New SortedDictionary(Of Integer, Byte())()
            objects(CatalogObject) = Ascii(String.Format("<< /Type /Catalog /Pages {0} 0 R >>", PagesObject))
            objects(PagesObject) = Ascii(String.Format("<< /Type /Pages /Kids [{0}] /Count {1} >>",
                String.Join(" ", Pages.Select(Function(p) p.ObjectNumber & " 0 R")), Pages.Count))
            For Each image In Images
                image.Write(objects)
            Next
            For Each page In Pages
                page.Write(objects, PagesObject)
            Next

            Using output = File.Create(_fileName)
                Dim offsets As New List(Of Long)()
                WriteAscii(output, "%PDF-1.4" & vbLf)
                For Each item In objects
                    offsets.Add(output.Position)
                    WriteAscii(output, item.Key & " 0 obj" & vbLf)
                    output.Write(item.Value, 0, item.Value.Length)
                    WriteAscii(output, vbLf & "endobj" & vbLf)
                Next
                Dim xref As Long = output.Position
                Dim table As New StringBuilder()
                table.Append("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f" & vbCrLf)
                For Each offset In offsets
                    table.Append(offset.ToString("D10") & " 00000 n" & vbCrLf)
                Next
                table.AppendFormat("trailer" & vbLf & "<< /Size {0} /Root {1} 0 R >>" & vbLf & "startxref" & vbLf & "{2}" & vbLf & "%%EOF" & vbLf,
                    objects.Count + 1, CatalogObject, xref)
                WriteAscii(output, table.ToString())
            End Using
        End Sub

        ''' <summary>CreateFile has written and closed the file; nothing else is held.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Friend Shared Function Ascii(text As String) As Byte()
            Return Encoding.ASCII.GetBytes(text)
        End Function

        Friend Shared Function Number(value As Double) As String
            Return Math.Round(value, 4).ToString("0.####", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A stream object: its dictionary entries, its length and its data.</summary>
        Friend Shared Function StreamObject(entries As String, data As Byte()) As Byte()
            Dim head = Ascii("<< " & entries & " /Length " & data.Length & " >>" & vbLf & "stream" & vbLf)
            Dim tail = Ascii(vbLf & "endstream")
            Return head.Concat(data).Concat(tail).ToArray()
        End Function

        Private Shared Sub WriteAscii(output As Stream, text As String)
            Dim bytes = Ascii(text)
            output.Write(bytes, 0, bytes.Length)
        End Sub

    End Class

End Namespace
