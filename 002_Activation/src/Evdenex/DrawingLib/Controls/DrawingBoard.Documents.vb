Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports Evdenex.DrawingInterface
Imports Evdenex.Ex.Extensions

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' The board's document: its pages written to and read from the board's package (BoardPackage), whose files are
''' unpacked into the working folder LanuchPath; and pictures of pages and of the selection.
''' </summary>
Partial Public Class DrawingBoard
    ''' <summary>
    ''' Holds LanuchPath; while it is Nothing or empty, WorkingFolder falls back to a folder under
    ''' the temporary path.
    ''' </summary>
    Private _lanuchPath As String
    ''' <summary>
    ''' Starts True. FileOpenPackage sets it False for the whole load and sets it back in its
    ''' Finally block.
    ''' </summary>
    Private _isPageLoadingCompleted As Boolean = True

    Public Property LanuchPath As String Implements IDrawingBoard.LanuchPath
        Get
            Return _lanuchPath
        End Get
        Set(value As String)
            _lanuchPath = value
            Raise(NameOf(LanuchPath))
        End Set
    End Property

    Public ReadOnly Property IsPageLoadingCompleted As Boolean Implements IDrawingBoard.IsPageLoadingCompleted
        Get
            Return _isPageLoadingCompleted
        End Get
    End Property

    ''' <summary>LanuchPath, or a folder in the temporary folder while there is none.</summary>
    Friend Function WorkingFolder() As String
        ' With no LanuchPath the folder is the temporary path plus "DrawingBoard". CreateDirectory
        ' does nothing when the folder already exists, so every caller can call this and write
        ' into the result straight away.
        Dim folder As String = If(String.IsNullOrEmpty(_lanuchPath), Path.Combine(Path.GetTempPath(), "DrawingBoard"), _lanuchPath)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Private Function Papers() As IEnumerable(Of DrawingPaper)
        Return _papers.Cast(Of DrawingPaper)()
    End Function

    ''' <summary>
    ''' A new document is just the board emptied of all its pages; no page is added here.
    ''' </summary>
    Public Sub FileNew() Implements IDrawingBoard.FileNew
        FileExit()
    End Sub

    Public Sub FileExit() Implements IDrawingBoard.FileExit
        ' The vertex editor is closed before the pages go, so no handles stay on a shape that is
        ' being removed.
        EndVertexEdit()
        ' Passes every index from 0 to PaperCount-1; for example, 3 pages give {0, 1, 2}.
        _papers.RemovePaperAt(Enumerable.Range(0, _papers.PaperCount).ToArray(), True)
    End Sub

    Public Function FileOpenPackage(path As String, replace As Boolean) As Boolean Implements IDrawingBoard.FileOpenPackage
        ' Marked as loading before the package is read. The Finally block restores the flag on
        ' every way out, including an exception or a False return.
        SetLoadingCompleted(False)
        Try
            Dim pages = BoardPackage.Load(path, WorkingFolder())
            ' When Load gives Nothing, the method returns False and the current pages stay,
            ' because FileExit only runs after a successful load.
            If pages Is Nothing Then Return False
            If replace Then FileExit()
            For Each page In pages
                ' Each page is added with its saved size, background and dual-screen flag, and its
                ' content is then loaded into that new paper.
                CType(_papers.AddPaper(page.Width, page.Height, page.Background, Nothing, page.DualScreen), DrawingPaper).LoadContent(page)
            Next
            Return True
        Finally
            SetLoadingCompleted(True)
        End Try
    End Function

    Public Function FileOpen(path As String, replace As Boolean) As Boolean Implements IDrawingBoard.FileOpen
        Return FileOpenPackage(path, replace)
    End Function

    Private Sub SetLoadingCompleted(value As Boolean)
        _isPageLoadingCompleted = value
        Raise(NameOf(IsPageLoadingCompleted))
    End Sub

    Public Sub FileSavePackage(path As String, pages As IList(Of Integer), isCopy As Boolean) Implements IDrawingBoard.FileSavePackage
        ' Nothing or an empty list saves every page (4 pages give 0..3). Otherwise only the listed
        ' indexes are saved, in the list's order. isCopy is not used here.
        Dim indexes As IEnumerable(Of Integer) = If(pages Is Nothing OrElse pages.Count = 0, Enumerable.Range(0, _papers.PaperCount), pages)
        BoardPackage.Save(path, indexes.Select(Function(i) CType(_papers.GetPaper(i), DrawingPaper).SaveContent()).ToList())
    End Sub

    Public Sub FileSave(path As String, pages As IList(Of Integer), isCopy As Boolean) Implements IDrawingBoard.FileSave
        ' FileSave writes nothing at all if any page has ForBidSave set. FileSavePackage does not
        ' make this check.
        If Papers().Any(Function(p) p.ForBidSave) Then Return
        FileSavePackage(path, pages, isCopy)
    End Sub

    Public Function Apps(path As String) As String Implements IDrawingBoard.Apps
        ' With no path, the result comes from the elements of all current pages; with a path, it
        ' is read from that package file.
        If path Is Nothing Then Return BoardPackage.AppsOf(Papers().SelectMany(Function(p) p.ElementInfos()))
        Return BoardPackage.ReadApps(path)
    End Function

    Public Sub ExportPage(index As Integer, format As String, path As String) Implements IDrawingBoard.ExportPage
        File.WriteAllBytes(path, _papers.GetPaper(index).ToBitmapByteArray(format))
    End Sub

    Public Sub ExportSelectedElements(extension As String, path As String) Implements IDrawingBoard.ExportSelectedElements
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing Then Return
        ' The extension is lower-cased before the lookup. A picture extension renders the selected
        ' strokes and elements over the selection bounds; any other extension saves the selection
        ' as a one-page package.
        If DrawingPaper.PictureExtensions.Contains(extension.ToLowerInvariant()) Then
            File.WriteAllBytes(path, paper.RenderItems(paper.Ink.GetSelectedStrokes(), paper.Ink.GetSelectedElements(), paper.Ink.GetSelectionBounds()).ToBytes(extension))
        Else
            BoardPackage.Save(path, {paper.SelectionData()})
        End If
    End Sub

    Public Sub ProcessAnnotationToOffice(pageIndex As Integer, callback As AnnotationToPPFCallback) Implements IDrawingBoard.ProcessAnnotationToOffice
        Dim paper = CType(_papers.GetPaper(pageIndex), DrawingPaper)
        Dim folder As String = Path.Combine(WorkingFolder(), "annotation")
        Directory.CreateDirectory(folder)
        ' Each stroke alone, then each element alone.
        Dim items = paper.Ink.Strokes.Select(Function(st) Tuple.Create(st.GetBounds(), New StrokeCollection({st}), New UIElement() {})).
            Concat(paper.Ink.Children.Cast(Of UIElement)().Select(Function(el) Tuple.Create(paper.BoxOf(el), New StrokeCollection(), New UIElement() {el}))).ToList()
        ' Every stroke and then every element is rendered alone to its own PNG file, named with a
        ' fresh GUID so that files never overwrite each other. The callback gets a 1-based
        ' position and the total; for example, 3 strokes and 2 elements give positions 1 to 5 out
        ' of 5, strokes first.
        For i As Integer = 0 To items.Count - 1
            Dim area As Rect = items(i).Item1
            Dim picture As String = Path.Combine(folder, Guid.NewGuid().ToString("N") & ".png")
            File.WriteAllBytes(picture, paper.RenderItems(items(i).Item2, items(i).Item3, area).ToBytes(".png"))
            callback(pageIndex, i + 1, items.Count, area.Location, area.Width, area.Height, picture)
        Next
    End Sub
End Class
End Namespace
