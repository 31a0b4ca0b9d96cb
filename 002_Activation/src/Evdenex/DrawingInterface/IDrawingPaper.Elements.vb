Imports System.IO
Imports System.Windows
Imports System.Windows.Ink
Imports System.Windows.Shapes

Namespace Global.Evdenex.DrawingInterface
''' <summary>
''' The elements of a page (pictures, video and audio, links, shapes, text), its zoom, its undo steps and its
''' picture. Points and rectangles are the page's, unless NormalizeRect says otherwise. A position of Nothing means
''' the middle of what the board shows.
''' </summary>
Partial Public Interface IDrawingPaper
    ''' <summary>Selected strokes plus selected elements.</summary>
    ReadOnly Property CountSelections As Integer
    ''' <summary>While True, the board's auto-save leaves the document alone.</summary>
    Property ForBidSave As Boolean
    ''' <summary>Places a shape drawn from its top left corner at bounds, turned by angle degrees.</summary>
    Sub InsertShape(shape As Shape, bounds As Rect, angle As Integer, selectAfter As Boolean)
    ''' <summary>
    ''' Places a shape that a measuring tool drew at bounds, locked unless movable; points, tool, s, f, editable
    ''' and data are what the tool reports and are not used by the board.
    ''' </summary>
    Sub InsertShape(shape As Shape, points As List(Of Point), tool As ToolType, s As Double, f As Double, editable As Boolean, movable As Boolean, bounds As Rect, data As Object, selectAfter As Boolean)
    ''' <summary>Places a picture; without a size it keeps its own, shrunk to fit the page.</summary>
    Sub InsertImage(source As Uri, position As Point?, size As Size?, locked As Boolean, angle As Integer, selectAfter As Boolean)
    ''' <summary>Places a video, or an audio file as a small label; a click plays or pauses it.</summary>
    Sub InsertVideo(source As Uri, bounds As Rect, isAudio As Boolean)
    ''' <summary>Places a link to an app URL or a file, which a double click opens.</summary>
    Sub InsertExternalFile(url As String, position As Point?)
    ''' <summary>Adds a stroke, moved and sized to bounds when they differ from its own.</summary>
    Sub InsertStroke(stroke As Stroke, bounds As Rect)
    ''' <summary>
    ''' Places a file at the point by its kind: a picture, a video or audio file, the board's own package (its first
    ''' page's strokes and elements), or else a link to the file.
    ''' </summary>
    Sub DoDrop(position As Point, file As FileInfo)
    ''' <summary>A rectangle of the board's view as a rectangle of the page, through the page's pan and zoom.</summary>
    Function NormalizeRect(rect As Rect) As Rect
    ''' <summary>Plays the selected videos and audio, or all of them, or pauses them when one is playing.</summary>
    Sub TogglePlay()
    ''' <summary>Before and after a change of the page's settings: the change becomes one undo step.</summary>
    Sub RecordPaperPramsBeforeChanged(key As String)
    Sub RecordPaperPramsAfterChanged(key As String)
    Sub ZoomIn()
    Sub ZoomOut()
    Sub Zoom100()
    ''' <summary>Zooms so that the page fills the board, cut off on one side if need be.</summary>
    Sub ZoomToFill()
    ''' <summary>Zooms so that the whole page shows in the board.</summary>
    Sub ZoomToFit()
    ''' <summary>A picture of the page, encoded as the extension says (".png", ".jpg", ...).</summary>
    Function ToBitmapByteArray(extension As String) As Byte()
End Interface
End Namespace
