Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Evdenex.DrawingInterface

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' Editing the current page's selection. The clipboard holds the board's own copy as a package file in the temporary
''' folder (named by the FragmentFormat data) beside a picture of it, for other programs.
''' </summary>
Partial Public Class DrawingBoard
    ''' <summary>
    ''' Name of the clipboard format whose data is the path of the package file written by Copy;
    ''' PasteFromClipboard and CanPaste check for it.
    ''' </summary>
    Private Const FragmentFormat As String = "Evdenex.DrawingBoard.Fragment"
    ' How far a pasted or cloned copy lies from what it was copied from.
    Private Const CopyOffset As Double = 20
    ''' <summary>
    ''' The open vertex editor, or Nothing. EditShape sets it and EndVertexEdit removes it and
    ''' clears it.
    ''' </summary>
    Private _vertexEdit As VertexAdorner

    ''' <summary>
    ''' With no current page this gives an empty collection, so HasSelection and the Can* properties
    ''' can count without a null check.
    ''' </summary>
    Private Function SelectedStrokes() As StrokeCollection
        Dim paper = CurrentDrawingPaper()
        Return If(paper Is Nothing, New StrokeCollection(), paper.Ink.GetSelectedStrokes())
    End Function

    Private Function SelectedElements() As IList(Of UIElement)
        Dim paper = CurrentDrawingPaper()
        Return If(paper Is Nothing, New List(Of UIElement)(), CType(paper.Ink.GetSelectedElements(), IList(Of UIElement)))
    End Function

    Private Function HasSelection() As Boolean
        ' True as soon as at least one stroke or one element is selected.
        Return SelectedStrokes().Count + SelectedElements().Count > 0
    End Function

    Private Function HasUnlocked() As Boolean
        ' True when at least one selected stroke or element is unlocked. This enables Cut, Del and
        ' Lock; Del then removes only the unlocked items.
        Return SelectedStrokes().Any(Function(s) Not DrawingPaper.IsLocked(s)) OrElse SelectedElements().Any(Function(el) Not DrawingPaper.IsLocked(el))
    End Function

    ''' <summary>Chooses the Select tool and selects just what is given.</summary>
    Friend Sub SelectOnly(paper As DrawingPaper, strokes As StrokeCollection, elements As IEnumerable(Of UIElement))
        CurrentTool = ToolType.Select
        paper.Ink.Select(strokes, elements)
    End Sub

    ''' <summary>A selection that takes in part of a group takes in the whole group.</summary>
    Friend Sub OnSelectionChanged(paper As DrawingPaper)
        ' Any change of selection closes the vertex editor.
        EndVertexEdit()
        Dim strokes = paper.Ink.GetSelectedStrokes()
        Dim elements = paper.Ink.GetSelectedElements()
        ' Collects the groups of the selected items and skips ungrouped ones. A group may appear
        ' more than once, which does not change the Contains tests below.
        Dim groups = strokes.Select(Function(s) DrawingPaper.GroupOf(s)).Concat(elements.Select(Function(el) DrawingPaper.GroupOf(el))).Where(Function(g) g IsNot Nothing).ToList()
        If groups.Count > 0 Then
            ' Walks every stroke on the page in page order and keeps each one that is selected or
            ' shares a group with a selected item.
            Dim allStrokes = paper.Ink.Strokes.Where(Function(s) strokes.Contains(s) OrElse groups.Contains(DrawingPaper.GroupOf(s))).ToList()
            Dim allElements = paper.Ink.Children.Cast(Of UIElement)().Where(Function(el) elements.Contains(el) OrElse groups.Contains(DrawingPaper.GroupOf(el))).ToList()
            ' Selects again only when the group adds items. For example, picking 1 stroke of a
            ' 3-stroke group gives 3 > 1, so all three are selected and the method returns before
            ' the requery. When nothing is added, the method falls through to the requery.
            If allStrokes.Count > strokes.Count OrElse allElements.Count > elements.Count Then
                paper.Ink.Select(New StrokeCollection(allStrokes), allElements)
                Return
            End If
        End If
        ' Asks WPF to re-evaluate command enablement, which reads the Can* properties below.
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Public Sub Undo() Implements IDrawingBoard.Undo
        ' The vertex editor is closed before the page changes under it.
        EndVertexEdit()
        CurrentDrawingPaper()?.Undo()
    End Sub

    Public Sub Redo() Implements IDrawingBoard.Redo
        EndVertexEdit()
        CurrentDrawingPaper()?.Redo()
    End Sub

    Public Sub Copy() Implements IDrawingBoard.Copy
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing OrElse Not HasSelection() Then Return
        ' Outside the working folder, which goes when another document opens; the package holds its own files.
        Dim fragment As String = IO.Path.Combine(IO.Path.GetTempPath(), "DrawingBoard.clipboard.zip")
        ' Written to one fixed file name, so each Copy overwrites the package that any earlier
        ' clipboard entry still points to.
        BoardPackage.Save(fragment, {paper.SelectionData()})
        Dim data As New DataObject()
        data.SetData(FragmentFormat, fragment)
        ' Adds a picture of the selection over its bounds, so that other programs can paste an
        ' image.
        data.SetImage(paper.RenderItems(SelectedStrokes(), SelectedElements(), paper.Ink.GetSelectionBounds()))
        ' The True argument keeps the data on the clipboard after this program exits.
        Clipboard.SetDataObject(data, True)
    End Sub

    Public Sub Cut() Implements IDrawingBoard.Cut
        ' Copy takes every selected item, including locked ones, but Del then removes only the
        ' unlocked items, so locked items are copied and stay on the page.
        Copy()
        Del()
    End Sub

    Public Sub Paste() Implements IDrawingBoard.Paste
        ' An empty format lets PasteFromClipboard take the first format it finds, in its own
        ' order.
        PasteFromClipboard(String.Empty)
    End Sub

    Public Sub Clone() Implements IDrawingBoard.Clone
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing OrElse Not HasSelection() Then Return
        Dim shift As Matrix = Matrix.Identity
        ' Moves the copy 20 units right and 20 down, so that it does not hide the original.
        shift.Translate(CopyOffset, CopyOffset)
        paper.InsertData(paper.SelectionData(), shift, True)
    End Sub

    Public Sub SelectAll() Implements IDrawingBoard.SelectAll
        Dim paper = CurrentDrawingPaper()
        If paper IsNot Nothing Then SelectOnly(paper, paper.Ink.Strokes, paper.Ink.Children.Cast(Of UIElement)().ToList())
    End Sub

    Public Sub Inverse() Implements IDrawingBoard.Inverse
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing Then Return
        Dim strokes = SelectedStrokes()
        Dim elements = SelectedElements()
        SelectOnly(paper, New StrokeCollection(paper.Ink.Strokes.Where(Function(s) Not strokes.Contains(s))),
                   paper.Ink.Children.Cast(Of UIElement)().Where(Function(el) Not elements.Contains(el)).ToList())
    End Sub

    Public Sub DeSelectAll() Implements IDrawingBoard.DeSelectAll
        ' Selecting an empty collection clears the selection. HasSelection is False whenever there
        ' is no current page, so the page is present on this line.
        If HasSelection() Then CurrentDrawingPaper().Ink.Select(New StrokeCollection())
    End Sub

    Public Sub Del() Implements IDrawingBoard.Del
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing Then Return
        ' The element list is built before any removal, so the loop below does not enumerate
        ' Children while it changes.
        Dim elements = SelectedElements().Where(Function(el) Not DrawingPaper.IsLocked(el)).ToList()
        ' Locked strokes stay, and so do the locked elements filtered out above. Commit then
        ' records the deletion as one undo step.
        paper.Ink.Strokes.Remove(New StrokeCollection(SelectedStrokes().Where(Function(s) Not DrawingPaper.IsLocked(s))))
        For Each el In elements
            paper.Ink.Children.Remove(el)
        Next
        paper.Commit()
    End Sub

    Public Sub Clear() Implements IDrawingBoard.Clear
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing Then Return
        EndVertexEdit()
        paper.Clear()
        paper.Commit()
    End Sub

    ''' <summary>Gives the selected strokes and elements a group (Nothing: none) and takes an undo step.</summary>
    Private Sub SetGroup(group As String)
        For Each s In SelectedStrokes()
            ' Nothing removes the group key. Otherwise the key is set, and Group passes a new
            ' hyphen-less GUID, so each Group call makes a group of its own.
            If group Is Nothing Then s.RemovePropertyData(DrawingPaper.GroupKey) Else s.AddPropertyData(DrawingPaper.GroupKey, group)
        Next
        ' Elements with no info cannot carry a group and are skipped.
        For Each info In SelectedElements().Select(AddressOf DrawingPaper.InfoOf).Where(Function(i) i IsNot Nothing)
            info.Group = group
        Next
        CurrentDrawingPaper()?.Commit()
    End Sub

    Public Sub Group() Implements IDrawingBoard.Group
        SetGroup(Guid.NewGuid().ToString("N"))
    End Sub

    Public Sub Ungroup() Implements IDrawingBoard.Ungroup
        SetGroup(Nothing)
    End Sub

    Private Sub SetLocked(locked As Boolean)
        For Each s In SelectedStrokes()
            ' A lock is stored as property data True; unlocking removes the key rather than
            ' storing False.
            If locked Then s.AddPropertyData(DrawingPaper.LockKey, True) Else s.RemovePropertyData(DrawingPaper.LockKey)
        Next
        For Each info In SelectedElements().Select(AddressOf DrawingPaper.InfoOf).Where(Function(i) i IsNot Nothing)
            info.Locked = locked
        Next
        CurrentDrawingPaper()?.Commit()
        ' CanCut, CanDel, CanLock and CanUnLock depend on lock state, so the commands are asked
        ' again.
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Public Sub Lock() Implements IDrawingBoard.Lock
        SetLocked(True)
    End Sub

    Public Sub Unlock() Implements IDrawingBoard.Unlock
        SetLocked(False)
    End Sub

    Public Sub Mirror(direction As MirrorDirection) Implements IDrawingBoard.Mirror
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing OrElse Not HasSelection() Then Return
        ' ScaleAt reflects across one edge of the selection bounds, and InsertData adds the
        ' reflected copy beside the original. For example, with Left 100 and Right 150, Left maps
        ' x=150 to 50, and Right maps x=100 to 200.
        Dim bounds As Rect = paper.Ink.GetSelectionBounds()
        Dim reflect As Matrix = Matrix.Identity
        Select Case direction
            Case MirrorDirection.Left
                reflect.ScaleAt(-1, 1, bounds.Left, 0)
            Case MirrorDirection.Right
                reflect.ScaleAt(-1, 1, bounds.Right, 0)
            Case MirrorDirection.Top
                reflect.ScaleAt(1, -1, 0, bounds.Top)
            ' Covers Bottom and any other value.
            Case Else
                reflect.ScaleAt(1, -1, 0, bounds.Bottom)
        End Select
        paper.InsertData(paper.SelectionData(), reflect, True)
    End Sub

    Public Sub EditShape() Implements IDrawingBoard.EditShape
        ' CanEditShape guarantees exactly one Line, Polygon or Polyline with Stretch None, so the
        ' cast below holds.
        If Not CanEditShape Then Return
        Dim paper = CurrentDrawingPaper()
        Dim shape = CType(SelectedElements()(0), Shape)
        DeSelectAll()
        Dim layer = AdornerLayer.GetAdornerLayer(shape)
        ' If the shape has no adorner layer, the method stops after deselecting and opens no
        ' editor.
        If layer Is Nothing Then Return
        ' The canvas leaves the presses to the handles while they show.
        paper.Ink.EditingMode = InkCanvasEditingMode.None
        ' Given paper.Commit, so the editor can take an undo step for its changes.
        _vertexEdit = New VertexAdorner(shape, AddressOf paper.Commit)
        layer.Add(_vertexEdit)
    End Sub

    Private Sub EndVertexEdit()
        If _vertexEdit Is Nothing Then Return
        ' The adorner is removed from the layer of the shape it sits on; the ?. skips the call
        ' when no layer is found.
        AdornerLayer.GetAdornerLayer(_vertexEdit.AdornedElement)?.Remove(_vertexEdit)
        _vertexEdit = Nothing
        ' Restores the editing mode of the current tool, which EditShape had set to None.
        ApplyTool()
    End Sub

    Public Sub EditText() Implements IDrawingBoard.EditText
        If Not CanEditText Then Return
        Dim box = CType(SelectedElements()(0), TextBox)
        ' The selection is cleared before the text box goes into editing.
        DeSelectAll()
        CurrentDrawingPaper().EditText(box)
    End Sub

    Public Sub BringToFront() Implements IDrawingBoard.BringToFront
        CurrentDrawingPaper()?.Reorder(1)
    End Sub

    Public Sub SendToBack() Implements IDrawingBoard.SendToBack
        CurrentDrawingPaper()?.Reorder(-1)
    End Sub

    Public Sub BringToTop() Implements IDrawingBoard.BringToTop
        CurrentDrawingPaper()?.Reorder(Integer.MaxValue)
    End Sub

    Public Sub SendToBottom() Implements IDrawingBoard.SendToBottom
        CurrentDrawingPaper()?.Reorder(Integer.MinValue)
    End Sub

    Public Sub EditRender(kind As ElementShowKind) Implements IDrawingBoard.EditRender
        ' Each selected element with info gets the new Show value and has its look applied.
        ' Elements without info are left as they are. A single Commit then records the change.
        For Each el In SelectedElements()
            Dim info = DrawingPaper.InfoOf(el)
            If info Is Nothing Then Continue For
            info.Show = kind
            DrawingPaper.ApplyLook(CType(el, FrameworkElement), info)
        Next
        CurrentDrawingPaper()?.Commit()
        CommandManager.InvalidateRequerySuggested()
    End Sub

    Public ReadOnly Property CanCopy As Boolean Implements IDrawingBoard.CanCopy
        Get
            Return HasSelection()
        End Get
    End Property

    Public ReadOnly Property CanCut As Boolean Implements IDrawingBoard.CanCut
        Get
            Return HasUnlocked()
        End Get
    End Property

    Public ReadOnly Property CanPaste As Boolean Implements IDrawingBoard.CanPaste
        Get
            ' Paste is possible with a current page and any one of the four formats that
            ' PasteFromClipboard handles.
            Return CurrentDrawingPaper() IsNot Nothing AndAlso (Clipboard.ContainsData(FragmentFormat) OrElse Clipboard.ContainsImage() OrElse Clipboard.ContainsFileDropList() OrElse Clipboard.ContainsText())
        End Get
    End Property

    Public ReadOnly Property CanSelectAll As Boolean Implements IDrawingBoard.CanSelectAll
        Get
            Dim paper = CurrentDrawingPaper()
            Return paper IsNot Nothing AndAlso paper.CountElements > 0
        End Get
    End Property

    Public ReadOnly Property CanDeSelectAll As Boolean Implements IDrawingBoard.CanDeSelectAll
        Get
            Return HasSelection()
        End Get
    End Property

    Public ReadOnly Property CanDel As Boolean Implements IDrawingBoard.CanDel
        Get
            Return HasUnlocked()
        End Get
    End Property

    Public ReadOnly Property CanGroup As Boolean Implements IDrawingBoard.CanGroup
        Get
            ' Grouping needs at least two selected items in total, strokes and elements together.
            Return SelectedStrokes().Count + SelectedElements().Count > 1
        End Get
    End Property

    Public ReadOnly Property CanUnGroup As Boolean Implements IDrawingBoard.CanUnGroup
        Get
            Return SelectedStrokes().Any(Function(s) DrawingPaper.GroupOf(s) IsNot Nothing) OrElse SelectedElements().Any(Function(el) DrawingPaper.GroupOf(el) IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property CanLock As Boolean Implements IDrawingBoard.CanLock
        Get
            Return HasUnlocked()
        End Get
    End Property

    Public ReadOnly Property CanUnLock As Boolean Implements IDrawingBoard.CanUnLock
        Get
            Dim paper = CurrentDrawingPaper()
            Return paper IsNot Nothing AndAlso paper.SelectionHasLocked()
        End Get
    End Property

    Public ReadOnly Property CanMirror As Boolean Implements IDrawingBoard.CanMirror
        Get
            Return HasSelection()
        End Get
    End Property

    ''' <summary>One line or polygon, drawn at its own coordinates, and nothing else selected.</summary>
    Public ReadOnly Property CanEditShape As Boolean Implements IDrawingBoard.CanEditShape
        Get
            Dim elements = SelectedElements()
            If SelectedStrokes().Count > 0 OrElse elements.Count <> 1 OrElse Not (TypeOf elements(0) Is Line OrElse TypeOf elements(0) Is Polygon OrElse TypeOf elements(0) Is Polyline) Then Return False
            Return CType(elements(0), Shape).Stretch = Stretch.None
        End Get
    End Property

    Public ReadOnly Property CanEditText As Boolean Implements IDrawingBoard.CanEditText
        Get
            Dim elements = SelectedElements()
            Return SelectedStrokes().Count = 0 AndAlso elements.Count = 1 AndAlso TypeOf elements(0) Is TextBox
        End Get
    End Property

    Private Function CanRender(kind As ElementShowKind) As Boolean
        ' True when any selected element with info shows differently from kind. For example, one
        ' Normal and one Icon element make both CanRenderNormal and CanRenderAsIcon True.
        Return SelectedElements().Any(Function(el) DrawingPaper.InfoOf(el) IsNot Nothing AndAlso DrawingPaper.InfoOf(el).Show <> kind)
    End Function

    Public ReadOnly Property CanRenderNormal As Boolean Implements IDrawingBoard.CanRenderNormal
        Get
            Return CanRender(ElementShowKind.Normal)
        End Get
    End Property

    Public ReadOnly Property CanRenderAsIcon As Boolean Implements IDrawingBoard.CanRenderAsIcon
        Get
            Return CanRender(ElementShowKind.Icon)
        End Get
    End Property

    Public ReadOnly Property CanRenderHidden As Boolean Implements IDrawingBoard.CanRenderHidden
        Get
            Return CanRender(ElementShowKind.Hidden)
        End Get
    End Property
End Class
End Namespace
