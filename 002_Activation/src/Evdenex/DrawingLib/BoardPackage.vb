Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq
Imports Evdenex.DrawingInterface
Imports Evdenex.Ex

Namespace Global.Evdenex.DrawingLib
''' <summary>
''' An element of a page as the board keeps it. Kind "image", "video" and "audio": Source is the media file; "link":
''' Source is a URL or a file, opened on a double click; "xaml": Source is the element written as XAML (shapes, text).
''' </summary>
Public Class PaperElement
    Public Property Kind As String
    Public Property Source As String
    Public Property X As Double
    Public Property Y As Double
    Public Property Width As Double
    Public Property Height As Double
    ''' <summary>Degrees, clockwise, about the element's centre.</summary>
    Public Property Angle As Double
    Public Property FlipX As Boolean
    Public Property FlipY As Boolean
    Public Property Locked As Boolean
    Public Property Show As ElementShowKind
    ''' <summary>Strokes and elements of one group are selected together; Nothing for none.</summary>
    Public Property Group As String

    Public Function Clone() As PaperElement
        Return CType(MemberwiseClone(), PaperElement)
    End Function
End Class

''' <summary>
''' A page as the board keeps it: its size, background, ink (Ink Serialized Format) and elements, bottom first.
''' </summary>
Public Class PaperData
    Public Property Width As Double
    Public Property Height As Double
    Public Property DualScreen As Boolean
    Public Property Background As PaperBackground
    Public Property Ink As Byte() = New Byte() {}
    Public Property Elements As New List(Of PaperElement)()
End Class

''' <summary>
''' The board's own file: a zip holding board.xml, which lists the pages with their size, background and elements;
''' each page's ink as ink/N.isf; and the local files that the backgrounds and elements show, as files/(hash of the
''' content)(extension), so that a file used twice is stored once. Reading unpacks those files into a folder and
''' points the pages at them. board.xml also lists the apps that the links open, to be read without the pages.
''' </summary>
Public Module BoardPackage
    Private Const ManifestName As String = "board.xml"
    Private ReadOnly WebSchemes As String() = {"http", "https", "file", "ftp", "mailto"}

    Public Sub Save(path As String, papers As IEnumerable(Of PaperData))
        Dim pages = papers.ToList()
        Dim packed As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Using stream As New FileStream(path, FileMode.Create), zip As New ZipArchive(stream, ZipArchiveMode.Create)
            ' A local file goes in once; the name of its entry stands for it in board.xml.
            Dim pack = Function(source As String) As String
                           If String.IsNullOrEmpty(source) OrElse source.Contains("://") OrElse Not File.Exists(source) Then Return Nothing
                           Dim entry As String = Nothing
                           If Not packed.TryGetValue(source, entry) Then
                               Dim data = File.ReadAllBytes(source)
                               entry = "files/" & CacheFilesManager.HashName(data) & System.IO.Path.GetExtension(source)
                               If Not packed.ContainsValue(entry) Then Write(zip, entry, data)
                               packed(source) = entry
                           End If
                           Return entry
                       End Function
            Dim root As New XElement("board", New XAttribute("apps", AppsOf(pages.SelectMany(Function(p) p.Elements))))
            For i As Integer = 0 To pages.Count - 1
                Dim inkName As String = "ink/" & i & ".isf"
                Write(zip, inkName, pages(i).Ink)
                root.Add(ToXml(pages(i), pack, inkName))
            Next
            Using writer As New StreamWriter(zip.CreateEntry(ManifestName).Open())
                root.Save(writer)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The pages of the package, their files unpacked into folder; Nothing when the file is not a board package.
    ''' </summary>
    Public Function Load(path As String, folder As String) As List(Of PaperData)
        Using zip = OpenPackage(path)
            Dim root = Manifest(zip)
            If root Is Nothing Then Return Nothing
            Directory.CreateDirectory(folder)
            Dim unpack = Function(entryName As String) As String
                             Dim target As String = System.IO.Path.Combine(folder, System.IO.Path.GetFileName(entryName))
                             ' Entries are named by their content, so a file already there is the same file.
                             If Not File.Exists(target) Then
                                 Using source = zip.GetEntry(entryName).Open(), output As New FileStream(target, FileMode.Create)
                                     source.CopyTo(output)
                                 End Using
                             End If
                             Return target
                         End Function
            Return root.Elements("paper").Select(Function(p) FromXml(p, unpack, Function(name) Read(zip, name))).ToList()
        End Using
    End Function

    ''' <summary>The apps that the package's links open, comma-separated; empty when the file is no package.</summary>
    Public Function ReadApps(path As String) As String
        If Not File.Exists(path) Then Return String.Empty
        Using zip = OpenPackage(path)
            Return If(Manifest(zip)?.Attribute("apps")?.Value, String.Empty)
        End Using
    End Function

    ''' <summary>
    ''' The schemes of the links that open an app ("k12://?..." opens k12), each once, comma-separated.
    ''' </summary>
    Public Function AppsOf(elements As IEnumerable(Of PaperElement)) As String
        Dim apps = elements.Where(Function(e) e.Kind = "link" AndAlso e.Source IsNot Nothing AndAlso e.Source.Contains("://")).
            Select(Function(e) e.Source.Substring(0, e.Source.IndexOf("://")).ToLowerInvariant()).
            Where(Function(s) s.Length > 0 AndAlso Not WebSchemes.Contains(s)).Distinct()
        Return String.Join(",", apps)
    End Function

    ''' <summary>Whether two states of a page hold the same content, background and size.</summary>
    Friend Function SameContent(a As PaperData, b As PaperData) As Boolean
        Return XNode.DeepEquals(ToXml(a, Function(s) Nothing, Nothing), ToXml(b, Function(s) Nothing, Nothing)) AndAlso a.Ink.SequenceEqual(b.Ink)
    End Function

    Private Function OpenPackage(path As String) As ZipArchive
        Dim stream As New FileStream(path, FileMode.Open, FileAccess.Read)
        Try
            Return New ZipArchive(stream, ZipArchiveMode.Read)
        Catch ex As InvalidDataException
            stream.Dispose()
            Return Nothing
        End Try
    End Function

    ''' <summary>The package's board.xml; Nothing when zip is Nothing or holds none.</summary>
    Private Function Manifest(zip As ZipArchive) As XElement
        Dim entry = If(zip Is Nothing, Nothing, zip.GetEntry(ManifestName))
        If entry Is Nothing Then Return Nothing
        Using reader As New StreamReader(entry.Open())
            Return XElement.Load(reader)
        End Using
    End Function

    Private Sub Write(zip As ZipArchive, name As String, data As Byte())
        Using output = zip.CreateEntry(name).Open()
            output.Write(data, 0, data.Length)
        End Using
    End Sub

    Private Function Read(zip As ZipArchive, name As String) As Byte()
        Dim entry = If(name Is Nothing, Nothing, zip.GetEntry(name))
        If entry Is Nothing Then Return New Byte() {}
        Using source = entry.Open(), buffer As New MemoryStream()
            source.CopyTo(buffer)
            Return buffer.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' A local file that pack takes in is written as a "file" attribute naming its entry, anything else as "source".
    ''' </summary>
    Private Function FileOrSource(name As String, value As String, pack As Func(Of String, String)) As XAttribute
        Dim entry As String = pack(value)
        If entry IsNot Nothing Then Return New XAttribute(name & "File", entry)
        Return If(value Is Nothing, Nothing, New XAttribute(name, value))
    End Function

    Private Function ToXml(page As PaperData, pack As Func(Of String, String), inkName As String) As XElement
        Dim bg = If(page.Background, New PaperBackground())
        Dim x As New XElement("paper", New XAttribute("width", page.Width), New XAttribute("height", page.Height),
                              New XAttribute("dualScreen", page.DualScreen), If(inkName Is Nothing, Nothing, New XAttribute("ink", inkName)),
                              New XElement("background", New XAttribute("type", bg.Type), New XAttribute("opacity", bg.Opacity),
                                           New XAttribute("position", bg.PicturePosition), If(bg.ColorString Is Nothing, Nothing, New XAttribute("color", bg.ColorString)),
                                           FileOrSource("image", bg.ImageURIString, pack),
                                           If(bg.ImageBase64String Is Nothing, Nothing, New XAttribute("base64", bg.ImageBase64String))))
        For Each e In page.Elements
            x.Add(New XElement("element", New XAttribute("kind", e.Kind), New XAttribute("x", e.X), New XAttribute("y", e.Y),
                               New XAttribute("width", e.Width), New XAttribute("height", e.Height), New XAttribute("angle", e.Angle),
                               New XAttribute("flipX", e.FlipX), New XAttribute("flipY", e.FlipY), New XAttribute("locked", e.Locked),
                               New XAttribute("show", e.Show), If(e.Group Is Nothing, Nothing, New XAttribute("group", e.Group)),
                               FileOrSource("source", e.Source, If(e.Kind = "xaml", Function(s) Nothing, pack))))
        Next
        Return x
    End Function

    Private Function FromXml(x As XElement, unpack As Func(Of String, String), read As Func(Of String, Byte())) As PaperData
        Dim b = x.Element("background")
        Dim fileOf = Function(e As XElement, name As String) If(e.Attribute(name & "File") Is Nothing, e.Attribute(name)?.Value, unpack(e.Attribute(name & "File").Value))
        Dim page As New PaperData With {
            .Width = CDbl(x.Attribute("width")), .Height = CDbl(x.Attribute("height")), .DualScreen = CBool(x.Attribute("dualScreen")),
            .Ink = read(x.Attribute("ink")?.Value),
            .Background = New PaperBackground With {
                .Type = CType([Enum].Parse(GetType(BgType), b.Attribute("type").Value), BgType), .Opacity = CDbl(b.Attribute("opacity")),
                .PicturePosition = CType([Enum].Parse(GetType(PicturePositionEnum), b.Attribute("position").Value), PicturePositionEnum),
                .ColorString = b.Attribute("color")?.Value, .ImageURIString = fileOf(b, "image"), .ImageBase64String = b.Attribute("base64")?.Value}}
        For Each e In x.Elements("element")
            page.Elements.Add(New PaperElement With {
                .Kind = e.Attribute("kind").Value, .Source = fileOf(e, "source"), .X = CDbl(e.Attribute("x")), .Y = CDbl(e.Attribute("y")),
                .Width = CDbl(e.Attribute("width")), .Height = CDbl(e.Attribute("height")), .Angle = CDbl(e.Attribute("angle")),
                .FlipX = CBool(e.Attribute("flipX")), .FlipY = CBool(e.Attribute("flipY")), .Locked = CBool(e.Attribute("locked")),
                .Show = CType([Enum].Parse(GetType(ElementShowKind), e.Attribute("show").Value), ElementShowKind), .Group = e.Attribute("group")?.Value})
        Next
        Return page
    End Function
End Module
End Namespace
