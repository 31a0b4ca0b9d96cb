Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows
Imports Evdenex.DrawingInterface

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' The pages of a board. Every change is reported as a collection change, and through
''' PropertyChanged as PaperCount, SelectedIndex and CurrentPaper.
''' </summary>
Public Class DrawingPaperCollection
    Implements IDrawingPapers

    Private ReadOnly _board As DrawingBoard
    Private ReadOnly _papers As New List(Of DrawingPaper)()
    ''' <summary>
    ''' The index of the current page; -1 means there is none, and SetCurrent keeps it within -1 to
    ''' PaperCount - 1.
    ''' </summary>
    Private _selectedIndex As Integer = -1

    Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Friend Sub New(board As DrawingBoard)
        _board = board
    End Sub

    Public ReadOnly Property CurrentPaper As IDrawingPaper Implements IDrawingPapers.CurrentPaper
        Get
            ' The bounds check makes an index with no page give Nothing instead of throwing.
            Return If(_selectedIndex >= 0 AndAlso _selectedIndex < _papers.Count, _papers(_selectedIndex), Nothing)
        End Get
    End Property

    Public ReadOnly Property PaperCount As Integer Implements IDrawingPapers.PaperCount
        Get
            Return _papers.Count
        End Get
    End Property

    Public Property SelectedIndex As Integer Implements IDrawingPapers.SelectedIndex
        Get
            Return _selectedIndex
        End Get
        Set(value As Integer)
            ' A value set from outside is clamped by SetCurrent, and it is reported only when the
            ' index actually changes.
            SetCurrent(value, False)
        End Set
    End Property

    Public Function GetPaper(index As Integer) As IDrawingPaper Implements IDrawingPapers.GetPaper
        ' There is no bounds check here, so an index outside 0 to PaperCount - 1 throws from the
        ' list.
        Return _papers(index)
    End Function

    Public Function AddPaper(dualScreen As Boolean) As IDrawingPaper Implements IDrawingPapers.AddPaper
        Dim size As Size = _board.PaperSize()
        ' Passing Nothing as the background lets InsertPaper use the board's default background,
        ' and the default margin is a zero Thickness.
        Return AddPaper(size.Width, size.Height, Nothing, Nothing, dualScreen)
    End Function

    Public Function AddPaper(width As Double, height As Double, bg As PaperBackground, Optional margin As Thickness = Nothing, Optional dualScreen As Boolean = False) As IDrawingPaper Implements IDrawingPapers.AddPaper
        Return InsertPaper(_papers.Count, width, height, bg, margin, dualScreen)
    End Function

    Public Function InsertPaper(index As Integer, width As Double, height As Double, bg As PaperBackground, margin As Thickness, dualScreen As Boolean) As IDrawingPaper Implements IDrawingPapers.InsertPaper
        ' A page built with a Nothing background gets the board's DefaultBackground.
        Dim paper As New DrawingPaper(_board, width, height, If(bg, _board.DefaultBackground), margin, dualScreen)
        _papers.Insert(index, paper)
        ' Renumbering before any event is raised means handlers see each PaperIndex already
        ' matching the page's position.
        Renumber()
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, paper, index))
        Raise(NameOf(PaperCount))
        ' The new page becomes current. Force raises SelectedIndex even when the number is
        ' unchanged: inserting at index 2 while page 2 is current leaves SelectedIndex at 2, but
        ' it now names the new page.
        SetCurrent(index, True)
        Return paper
    End Function

    Public Sub RemovePaperAt(index As Integer, clean As Boolean) Implements IDrawingPapers.RemovePaperAt
        RemovePaperAt(New Integer() {index}, clean)
    End Sub

    ''' <summary>
    ''' The current page stays current if it is kept; otherwise the page that takes its place does,
    ''' or the last page.
    ''' </summary>
    Public Sub RemovePaperAt(indexes As Integer(), clean As Boolean) Implements IDrawingPapers.RemovePaperAt
        Dim current = CType(CurrentPaper, DrawingPaper)
        Dim oldIndex As Integer = _selectedIndex
        ' Duplicates and out-of-range indexes are dropped, and the rest are removed highest first
        ' so earlier removals don't shift indexes still waiting. For example, {3, 1, 3, 9} with 5
        ' pages gives 3, then 1.
        Dim removed = indexes.Distinct().Where(Function(i) i >= 0 AndAlso i < _papers.Count).OrderByDescending(Function(i) i).ToList()
        For Each i In removed
            Dim paper = _papers(i)
            _papers.RemoveAt(i)
            If clean Then
                ' Only when clean is set does the removed page lose its strokes and elements.
                paper.Clear()
            End If
            ' Renumbering inside the loop makes each Remove event's index match the list as it
            ' stands at that moment.
            Renumber()
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, paper, i))
        Next
        Dim kept As Integer = If(current Is Nothing, -1, _papers.IndexOf(current))
        ' When the current page was removed, the old index moves down by the number of pages
        ' removed before it, clamped to the last page. With 5 pages, current 3, and removing {1,
        ' 3}: 3 - 1 = 2, and 3 pages remain, so index 2 is selected, the former page 4. Removing
        ' every page gives -1.
        SetCurrent(If(kept >= 0, kept, Math.Min(oldIndex - removed.Where(Function(i) i < oldIndex).Count(), _papers.Count - 1)), True)
        ' PaperCount is raised after the selection has been settled, even if no index was valid.
        Raise(NameOf(PaperCount))
    End Sub

    ''' <summary>
    ''' Moves a page to another place; the current page stays current.
    ''' </summary>
    Public Sub MovePaper(sourceIndex As Integer, targetIndex As Integer) Implements IDrawingPapers.MovePaper
        ' A move onto the same place, or from or to an index outside the list, is silently
        ' ignored.
        If sourceIndex = targetIndex OrElse sourceIndex < 0 OrElse targetIndex < 0 OrElse sourceIndex >= _papers.Count OrElse targetIndex >= _papers.Count Then
            Return
        End If
        Dim current = CType(CurrentPaper, DrawingPaper)
        Dim paper = _papers(sourceIndex)
        _papers.RemoveAt(sourceIndex)
        _papers.Insert(targetIndex, paper)
        Renumber()
        ' A Move event carries the new index first and the old index second.
        RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Move, paper, targetIndex, sourceIndex))
        ' The current page keeps being current at its new position; force reports SelectedIndex
        ' because that number may have shifted.
        SetCurrent(If(current Is Nothing, -1, _papers.IndexOf(current)), True)
    End Sub

    Public Sub GoPrev() Implements IDrawingPapers.GoPrev
        If _selectedIndex > 0 Then
            SetCurrent(_selectedIndex - 1, False)
        End If
    End Sub

    Public Sub GoNext() Implements IDrawingPapers.GoNext
        If _selectedIndex < _papers.Count - 1 Then
            SetCurrent(_selectedIndex + 1, False)
        End If
    End Sub

    Public Sub GoFirst() Implements IDrawingPapers.GoFirst
        ' With no pages, the clamp in SetCurrent turns 0 into -1.
        SetCurrent(0, False)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' This enumerates the live list, so changing the pages during a loop makes the enumerator
        ' throw.
        Return _papers.GetEnumerator()
    End Function

    ''' <summary>
    ''' Makes the page at index current (-1 for none). SelectedIndex is reported when it changes,
    ''' or always with force, since a list shown beside may have moved its own selection.
    ''' </summary>
    Private Sub SetCurrent(index As Integer, force As Boolean)
        ' The page itself is captured, so CurrentPaper is reported only when the page object
        ' differs, not when only its index does, as after a move.
        Dim before = CurrentPaper
        Dim oldIndex As Integer = _selectedIndex
        ' Clamped: index 7 with 3 pages gives 2, and any index with no pages gives -1.
        _selectedIndex = Math.Max(-1, Math.Min(index, _papers.Count - 1))
        If force OrElse _selectedIndex <> oldIndex Then
            Raise(NameOf(SelectedIndex))
        End If
        If CurrentPaper IsNot before Then
            Raise(NameOf(CurrentPaper))
        End If
    End Sub

    Private Sub Renumber()
        For i As Integer = 0 To _papers.Count - 1
            ' PaperIndex is what DrawingPaper.Index returns.
            _papers(i).PaperIndex = i
        Next
    End Sub

    Private Sub Raise(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class
End Namespace
