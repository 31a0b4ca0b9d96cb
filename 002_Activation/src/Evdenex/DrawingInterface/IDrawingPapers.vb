Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Windows

Namespace Global.Evdenex.DrawingInterface
''' <summary>
''' The pages of a board, in order. SelectedIndex is the current page (-1 for none); adding or
''' inserting a page makes it current.
''' </summary>
Partial Public Interface IDrawingPapers
    Inherits IEnumerable, INotifyCollectionChanged, INotifyPropertyChanged

    ReadOnly Property CurrentPaper As IDrawingPaper
    ReadOnly Property PaperCount As Integer
    Property SelectedIndex As Integer
    Function GetPaper(index As Integer) As IDrawingPaper
    ''' <summary>Adds a page of the board's size with the default background.</summary>
    Function AddPaper(dualScreen As Boolean) As IDrawingPaper
    ''' <summary>Adds a page; a background of Nothing means the default background.</summary>
    Function AddPaper(width As Double, height As Double, bg As PaperBackground, Optional margin As Thickness = Nothing, Optional dualScreen As Boolean = False) As IDrawingPaper
    Function InsertPaper(index As Integer, width As Double, height As Double, bg As PaperBackground, margin As Thickness, dualScreen As Boolean) As IDrawingPaper
    ''' <summary>Removes a page; clean also clears its ink and elements.</summary>
    Sub RemovePaperAt(index As Integer, clean As Boolean)
    Sub RemovePaperAt(indexes As Integer(), clean As Boolean)
    Sub MovePaper(sourceIndex As Integer, targetIndex As Integer)
    Sub GoPrev()
    Sub GoNext()
    Sub GoFirst()
End Interface
End Namespace
