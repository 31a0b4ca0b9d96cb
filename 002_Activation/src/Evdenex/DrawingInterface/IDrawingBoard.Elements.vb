Imports System.Globalization
Imports System.Windows
Imports System.Windows.Ink
Imports System.Windows.Media

Namespace Global.Evdenex.DrawingInterface
''' <summary>
''' What goes onto the current page, the board's requests to its host, and the board's display state. Visual Basic
''' events return nothing, so a handler's return value does not reach the board.
''' </summary>
Partial Public Interface IDrawingBoard
    ''' <summary>Raised for each stroke written with Icaros_GeoMagic or Icaros_Lineament.</summary>
    Event StrokeAnalyzingRequest As Action(Of Stroke)
    ''' <summary>Raised with the sender and the name of a file the board wants.</summary>
    Event FileNameRequest As Action(Of Object, String)
    ''' <summary>Raised with a file and whether it is the user's own (not yet cached).</summary>
    Event CacheFileRequest As Action(Of String, Boolean)
    ''' <summary>Raised with the path of a picture of the board to send, while IsSendingPictureEnabled.</summary>
    Event SendingPicture As Action(Of Object)
    ''' <summary>Raised with the point and the files dropped onto the board, before the board inserts them.</summary>
    Event OnDragRelease As Action(Of Point, String())
    ''' <summary>Raised with the media files and the pictures of the current page, to be shown.</summary>
    Event ViewFiles As Action(Of String(), String())

    Sub InsertStrokes(strokes As StrokeCollection)
    ''' <summary>Asks for any file and links it on the current page.</summary>
    Sub InsertOther()
    ''' <summary>
    ''' Pastes what the clipboard holds in the given format (empty: whatever it holds): the board's own copy, a
    ''' picture, files or text.
    ''' </summary>
    Sub PasteFromClipboard(format As String)
    ''' <summary>
    ''' Runs a board utility: "PictureViewer" shows the current page's media and pictures (ViewFiles); "boardCapture"
    ''' copies a picture of the page, or of the rectangle given, to the clipboard and sends it (SendingPicture).
    ''' </summary>
    Sub OpenUtilities(name As String, rect As Rect, arg As Object)
    ''' <summary>Hides the board's own selection and marks, or shows them again.</summary>
    Sub HideUI(hide As Boolean)
    ''' <summary>Turns the ink colour to black or white when it would not show on the current page.</summary>
    Sub ChangeColorSet()
    ''' <summary>Marks the current page as spanning both screens, or one, and widens it to the board.</summary>
    Sub ChangeScreenMode(dualScreen As Boolean)
    Sub NotifyCultureChanged(culture As CultureInfo)
    ''' <summary>The colour a tool writes in: taken at once for the current tool, else when the tool is chosen.</summary>
    Sub UpdateColor(tool As ToolType, color As Color)

    Property IsHomeScreen As Boolean
    Property CanDualScreen As Boolean
    Property IsSendingPictureEnabled As Boolean
    ''' <summary>Hides the cursor over the page while a pen is chosen.</summary>
    Property HideCursorOnWriting As Boolean
    ''' <summary>True once a second contact touches the board, until the host clears it or a new touch begins.</summary>
    Property IsMultiTouching As Boolean
    ''' <summary>A contact of palm size or more erases while it lasts.</summary>
    Property IsPalmEraserEnabled As Boolean
    Property DefaultHandSizeInfo As Global.Activation.HandSizeInfo
    ''' <summary>The picture that TextureBrush ink is painted with.</summary>
    Property TextureBrushURI As String
    ''' <summary>The picture the Stamp tool places where the page is pressed.</summary>
    Property StampURI As String
    ''' <summary>The XAML drawing that PersonalPen ink is painted with.</summary>
    Property XamlFileURI As String
End Interface
End Namespace
