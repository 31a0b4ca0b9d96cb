Imports System.Windows
Imports System.Windows.Media

Namespace Global.Evdenex.DrawingInterface
''' <summary>
''' One page of a board. Implementations are Visuals, so a page can be painted with a VisualBrush.
''' </summary>
Partial Public Interface IDrawingPaper
    ''' <summary>The page's position among the board's pages.</summary>
    ReadOnly Property Index As Integer
    Property BG As PaperBackground
    ReadOnly Property DualScreenMode As Boolean
    ''' <summary>The pan of the page within the board's view.</summary>
    ReadOnly Property Translate As TranslateTransform
    ''' <summary>What to add to a point of the view to get the point on the page.</summary>
    ReadOnly Property OffsetFromViewport As Vector
    ''' <summary>Strokes plus elements on the page.</summary>
    ReadOnly Property CountElements As Integer
    ReadOnly Property PinnedToolCount As Integer
End Interface
End Namespace
