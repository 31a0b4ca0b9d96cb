Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Evdenex.DrawingInterface
Imports Evdenex.Ex
Imports Evdenex.Ex.Extensions

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' What comes onto the board from outside (strokes, the clipboard, dropped files), the board's requests to its host,
''' the pens painted with a picture, the palm eraser, and the settings the host gives the board.
''' </summary>
Partial Public Class DrawingBoard
    ''' <summary>
    ''' Requests to the host. StrokeAnalyzingRequest carries a stroke of an analysing tool, which
    ''' OnStrokeTaken has already taken off the page.
    ''' </summary>
    Public Event StrokeAnalyzingRequest As Action(Of Stroke) Implements IDrawingBoard.StrokeAnalyzingRequest
    Public Event FileNameRequest As Action(Of Object, String) Implements IDrawingBoard.FileNameRequest
    Public Event CacheFileRequest As Action(Of String, Boolean) Implements IDrawingBoard.CacheFileRequest
    Public Event SendingPicture As Action(Of Object) Implements IDrawingBoard.SendingPicture
    Public Event OnDragRelease As Action(Of Point, String()) Implements IDrawingBoard.OnDragRelease
    Public Event ViewFiles As Action(Of String(), String()) Implements IDrawingBoard.ViewFiles

    Private _isHomeScreen As Boolean
    Private _canDualScreen As Boolean
    Private _isSendingPictureEnabled As Boolean
    Private _hideCursorOnWriting As Boolean
    Private _isMultiTouching As Boolean
    Private _isPalmEraserEnabled As Boolean
    Private _defaultHandSizeInfo As Global.Activation.HandSizeInfo
    Private _textureBrushURI As String
    Private _stampURI As String
    Private _xamlFileURI As String
    ' Colours that UpdateColor gave a tool that was not the current one, taken when it is chosen.
    Private ReadOnly _toolColors As New Dictionary(Of ToolType, Color)()
    ''' <summary>
    ''' Ids of the touch contacts that are down now. Being a set, it counts a repeated down of the
    ''' same id only once.
    ''' </summary>
    Private ReadOnly _touches As New HashSet(Of Integer)()
    ''' <summary>
    ''' True from the moment a palm-sized contact switches the page to erasing until the last
    ''' contact lifts.
    ''' </summary>
    Private _palmErasing As Boolean

    Private Sub InitElements()
        AllowDrop = True
        ' Drops of files are placed on the current page by OnFilesDropped.
        AddHandler Drop, AddressOf OnFilesDropped
        AddHandler PreviewTouchDown, AddressOf OnContactDown
        AddHandler PreviewTouchUp, AddressOf OnContactUp
        AddHandler PropertyChanged, AddressOf OnOwnPropertyChanged
        ' Any change reported by the pages closes the vertex editor.
        AddHandler _papers.PropertyChanged, Sub() EndVertexEdit()
    End Sub

    Private Sub OnOwnPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only a change of the current tool is handled here.
        If e.PropertyName <> NameOf(CurrentTool) Then Return
        EndVertexEdit()
        Dim color As Color
        ' A colour held for this tool is applied once and then dropped. For example,
        ' UpdateColor(Pen, red) while another tool is current stores red; choosing Pen later sets
        ' StrokeColor to red and removes the entry.
        If _toolColors.TryGetValue(_currentTool, color) Then
            _toolColors.Remove(_currentTool)
            StrokeColor = color
        End If
    End Sub

#Region "Properties"

    Public Property IsHomeScreen As Boolean Implements IDrawingBoard.IsHomeScreen
        Get
            Return _isHomeScreen
        End Get
        Set(value As Boolean)
            SetField(_isHomeScreen, value, NameOf(IsHomeScreen))
        End Set
    End Property

    Public Property CanDualScreen As Boolean Implements IDrawingBoard.CanDualScreen
        Get
            Return _canDualScreen
        End Get
        Set(value As Boolean)
            SetField(_canDualScreen, value, NameOf(CanDualScreen))
        End Set
    End Property

    Public Property IsSendingPictureEnabled As Boolean Implements IDrawingBoard.IsSendingPictureEnabled
        Get
            Return _isSendingPictureEnabled
        End Get
        Set(value As Boolean)
            SetField(_isSendingPictureEnabled, value, NameOf(IsSendingPictureEnabled))
        End Set
    End Property

    Public Property HideCursorOnWriting As Boolean Implements IDrawingBoard.HideCursorOnWriting
        Get
            Return _hideCursorOnWriting
        End Get
        Set(value As Boolean)
            SetField(_hideCursorOnWriting, value, NameOf(HideCursorOnWriting))
        End Set
    End Property

    Public Property IsMultiTouching As Boolean Implements IDrawingBoard.IsMultiTouching
        Get
            Return _isMultiTouching
        End Get
        Set(value As Boolean)
            ' Only reported: a palm eraser that is on stays on.
            If _isMultiTouching = value Then Return
            ' The flag is set without SetField; the equality check above keeps a repeated value
            ' from raising the change again.
            _isMultiTouching = value
            Raise(NameOf(IsMultiTouching))
        End Set
    End Property

    Public Property IsPalmEraserEnabled As Boolean Implements IDrawingBoard.IsPalmEraserEnabled
        Get
            Return _isPalmEraserEnabled
        End Get
        Set(value As Boolean)
            SetField(_isPalmEraserEnabled, value, NameOf(IsPalmEraserEnabled))
        End Set
    End Property

    Public Property DefaultHandSizeInfo As Global.Activation.HandSizeInfo Implements IDrawingBoard.DefaultHandSizeInfo
        Get
            Return _defaultHandSizeInfo
        End Get
        Set(value As Global.Activation.HandSizeInfo)
            SetField(_defaultHandSizeInfo, value, NameOf(DefaultHandSizeInfo))
        End Set
    End Property

    Public Property TextureBrushURI As String Implements IDrawingBoard.TextureBrushURI
        Get
            Return _textureBrushURI
        End Get
        Set(value As String)
            SetField(_textureBrushURI, value, NameOf(TextureBrushURI))
        End Set
    End Property

    Public Property StampURI As String Implements IDrawingBoard.StampURI
        Get
            Return _stampURI
        End Get
        Set(value As String)
            SetField(_stampURI, value, NameOf(StampURI))
        End Set
    End Property

    Public Property XamlFileURI As String Implements IDrawingBoard.XamlFileURI
        Get
            Return _xamlFileURI
        End Get
        Set(value As String)
            SetField(_xamlFileURI, value, NameOf(XamlFileURI))
        End Set
    End Property

#End Region

    ''' <summary>The cursor is hidden over the page while a pen writes, if HideCursorOnWriting asks it.</summary>
    Private Sub ApplyCursor(ink As InkCanvas)
        ' The cursor is hidden only in Ink mode. Otherwise UseCustomCursor is False and the cursor
        ' is Nothing, which leaves the choice of cursor to the canvas.
        Dim hide As Boolean = _hideCursorOnWriting AndAlso ink.EditingMode = InkCanvasEditingMode.Ink
        ink.UseCustomCursor = hide
        ink.Cursor = If(hide, Cursors.None, Nothing)
    End Sub

    ''' <summary>
    ''' A stroke just written: ink of the picture pens is painted with their picture; an ink-analysis stroke gives way to
    ''' the shape the recogniser finds in it; a stroke of the other analysing tools goes to the host, and gives way to the
    ''' shape the host puts on the page for it; a stroke of the shape tools gives way to their shape.
    ''' </summary>
    Friend Sub OnStrokeTaken(paper As DrawingPaper, e As InkCanvasStrokeCollectedEventArgs)
        Select Case _currentTool
            Case ToolType.TextureBrush, ToolType.PersonalPen
                ' TextureBrush takes the picture URI and PersonalPen the XAML URI. With no source
                ' set, the stroke stays plain ink.
                Dim source As String = If(_currentTool = ToolType.TextureBrush, _textureBrushURI, _xamlFileURI)
                If Not String.IsNullOrEmpty(source) Then
                    ' Replace puts the painted stroke at the plain stroke's place in the
                    ' collection, so the stroke order does not change.
                    paper.Ink.Strokes.Replace(e.Stroke, New StrokeCollection({New BrushStroke(e.Stroke.StylusPoints, e.Stroke.DrawingAttributes, source)}))
                End If
            ' The range Rectangle To RegularPolygon follows the order of ToolType. Below, the
            ' tools ordered before Rectangle go to the host and the rest make their shape here.
            Case ToolType.InkAnalysis, ToolType.Icaros_GeoMagic, ToolType.Icaros_Lineament, ToolType.Rectangle To ToolType.RegularPolygon
                ' Off the page while the host looks at it or the shape tool makes its shape, so that a shape put in its
                ' place is one undo step.
                Dim before As Integer = paper.Ink.Children.Count
                paper.Ink.Strokes.Remove(e.Stroke)
                If _currentTool = ToolType.InkAnalysis Then
                    Dim found = IAExtender.SimpleShapeRecognition.AnalyzeStroke(e.Stroke)
                    If found IsNot Nothing Then paper.InsertShape(Outlined(found.shape), found.bounds, 0, False)
                ElseIf _currentTool < ToolType.Rectangle Then
                    RaiseEvent StrokeAnalyzingRequest(e.Stroke)
                Else
                    Dim box As Rect
                    Dim shape = ShapeOf(e.Stroke, box)
                    paper.InsertShape(shape, box, 0, False)
                End If
                ' The stroke comes back (at the end of the collection) only when no element was
                ' added. This happens when the recogniser found nothing or the host put no shape
                ' on the page before the event returned; for example, 5 children before and 5
                ' after.
                If paper.Ink.Children.Count = before Then paper.Ink.Strokes.Add(e.Stroke)
        End Select
        ' Every stroke ends in a Commit, so the stroke or the shape that replaced it is one undo
        ' step.
        paper.Commit()
    End Sub

    Public Sub InsertStrokes(strokes As StrokeCollection) Implements IDrawingBoard.InsertStrokes
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing Then Return
        ' Strokes that carry BrushKey become BrushStrokes again; all others go in unchanged.
        paper.Ink.Strokes.Add(New StrokeCollection(strokes.Select(AddressOf BrushStroke.Wrap)))
        paper.Commit()
    End Sub

    Public Sub InsertOther() Implements IDrawingBoard.InsertOther
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing Then Return
        Dim dialog As New Microsoft.Win32.OpenFileDialog() With {.Filter = "*.*|*.*", .RestoreDirectory = True}
        ' ShowDialog gives a nullable result; a comparison with True fails for both False and
        ' Nothing, so a cancelled dialog inserts nothing.
        If dialog.ShowDialog(Window.GetWindow(Me)) = True Then paper.InsertExternalFile(dialog.FileName, Nothing)
    End Sub

    Public Sub PasteFromClipboard(format As String) Implements IDrawingBoard.PasteFromClipboard
        Dim paper = CurrentDrawingPaper()
        Dim data = Clipboard.GetDataObject()
        If paper Is Nothing OrElse data Is Nothing Then Return
        ' With an empty format, any of the checks below can match. Otherwise only the named format
        ' can. The first present format in the order fragment, bitmap, file drop, text wins.
        Dim has = Function(f As String) (String.IsNullOrEmpty(format) OrElse format = f) AndAlso data.GetDataPresent(f)
        ' A fragment is used only while its package file still exists, and then only its first
        ' page is inserted.
        If has(FragmentFormat) AndAlso File.Exists(CStr(data.GetData(FragmentFormat))) Then
            Dim pages = BoardPackage.Load(CStr(data.GetData(FragmentFormat)), WorkingFolder())
            If pages Is Nothing OrElse pages.Count = 0 Then Return
            Dim shift As Matrix = Matrix.Identity
            shift.Translate(CopyOffset, CopyOffset)
            paper.InsertData(pages(0), shift, True)
        ElseIf has(DataFormats.Bitmap) Then
            ' The clipboard image is written as a PNG into the working folder and inserted from
            ' that file.
            Dim picture As String = CacheFilesManager.SaveFileWithHashName(Clipboard.GetImage().ToBytes(".png"), WorkingFolder(), ".png")
            paper.InsertImage(New Uri(picture), Nothing, Nothing, False, 0, True)
        ElseIf has(DataFormats.FileDrop) Then
            ' Files are placed from the view centre, each one 20 units further down and right;
            ' centre (400,300) puts the second at (420,320).
            Dim at = paper.ViewCentre()
            For Each f In CType(data.GetData(DataFormats.FileDrop), String())
                paper.DoDrop(at, New FileInfo(f))
                at.Offset(CopyOffset, CopyOffset)
            Next
        ElseIf has(DataFormats.UnicodeText) Then
            paper.InsertText(CStr(data.GetData(DataFormats.UnicodeText)), Nothing)
        End If
    End Sub

    Public Sub OpenUtilities(name As String, rect As Rect, arg As Object) Implements IDrawingBoard.OpenUtilities
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing Then Return
        Select Case name
            Case "PictureViewer"
                Dim infos = paper.ElementInfos()
                ' Media are video, audio, and links whose source is an existing file; images are
                ' passed separately.
                Dim media = infos.Where(Function(i) i.Kind = "video" OrElse i.Kind = "audio" OrElse (i.Kind = "link" AndAlso File.Exists(i.Source))).Select(Function(i) i.Source)
                RaiseEvent ViewFiles(media.ToArray(), infos.Where(Function(i) i.Kind = "image").Select(Function(i) i.Source).ToArray())
            Case "boardCapture"
                Dim picture As BitmapSource = paper.Render()
                Dim area As Rect = paper.NormalizeRect(rect)
                ' The area is clipped to the rendered pixels. For example, (-10,-10,50,50) becomes
                ' (0,0,40,40). An area outside the picture becomes Empty, whose width is negative
                ' infinity, so the whole page is kept.
                If Not area.IsEmpty Then
                    area.Intersect(New Rect(0, 0, picture.PixelWidth, picture.PixelHeight))
                    If area.Width >= 1 AndAlso area.Height >= 1 Then picture = New CroppedBitmap(picture, New Int32Rect(CInt(area.X), CInt(area.Y), CInt(area.Width), CInt(area.Height)))
                End If
                ' The picture always goes to the clipboard, and also to the host as a saved PNG
                ' path when sending is enabled.
                Clipboard.SetImage(picture)
                If _isSendingPictureEnabled Then RaiseEvent SendingPicture(CacheFilesManager.SaveFileWithHashName(picture.ToBytes(".png"), WorkingFolder(), ".png"))
        End Select
    End Sub

    Public Sub HideUI(hide As Boolean) Implements IDrawingBoard.HideUI
        _overlay.Visibility = If(hide, Visibility.Collapsed, Visibility.Visible)
        ' Hiding also closes the vertex editor and clears the selection, so no handles or
        ' selection stay on a page whose overlay is hidden.
        If hide Then
            EndVertexEdit()
            DeSelectAll()
        End If
    End Sub

    Private Shared Function Luminance(c As Color) As Double
        ' Weighted sum of the channels, scaled to 0..1: white gives 1 and black gives 0.
        Return (0.299 * c.R + 0.587 * c.G + 0.114 * c.B) / 255
    End Function

    Public Sub ChangeColorSet() Implements IDrawingBoard.ChangeColorSet
        Dim paper = CurrentDrawingPaper()
        ' Pages with a picture background are skipped, and so is a colour string that does not
        ' parse.
        If paper Is Nothing OrElse paper.BG.IsImage() Then Return
        Dim ground As Color
        Try
            ground = CType(ColorConverter.ConvertFromString(paper.BG.ColorString), Color)
        Catch ex As FormatException
            Return
        End Try
        ' A see-through page shows the screen under it, whose colour the board does not know.
        If ground.A < 128 Then Return
        ' Only a stroke too close in brightness to the page is changed. For example, a white page
        ' (1.0) and a yellow stroke (0.886) differ by 0.114 < 0.2, so the stroke becomes black
        ' because the page is above 0.5.
        If Math.Abs(Luminance(ground) - Luminance(_strokeColor)) < 0.2 Then
            StrokeColor = If(Luminance(ground) > 0.5, Colors.Black, Colors.White)
        End If
    End Sub

    Public Sub ChangeScreenMode(dualScreen As Boolean) Implements IDrawingBoard.ChangeScreenMode
        CurrentDrawingPaper()?.SetDualScreen(dualScreen)
    End Sub

    Public Sub NotifyCultureChanged(culture As CultureInfo) Implements IDrawingBoard.NotifyCultureChanged
        Language = XmlLanguage.GetLanguage(culture.IetfLanguageTag)
    End Sub

    Public Sub UpdateColor(tool As ToolType, color As Color) Implements IDrawingBoard.UpdateColor
        ' The colour of the current tool applies at once; a colour for any other tool waits in
        ' _toolColors until that tool is chosen.
        If tool = _currentTool Then
            StrokeColor = color
        Else
            _toolColors(tool) = color
        End If
    End Sub

    Private Sub OnFilesDropped(sender As Object, e As DragEventArgs)
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing OrElse Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Return
        Dim files = CType(e.Data.GetData(DataFormats.FileDrop), String())
        ' The host gets the drop point relative to the board. The files themselves are placed
        ' relative to the page's canvas, each 20 units further on.
        RaiseEvent OnDragRelease(e.GetPosition(Me), files)
        Dim at As Point = e.GetPosition(paper.Ink)
        For Each f In files
            paper.DoDrop(at, New FileInfo(f))
            at.Offset(CopyOffset, CopyOffset)
        Next
    End Sub

    ''' <summary>
    ''' A second contact makes the board multi-touching; the end of a palm erase or another tool ends it. A contact of
    ''' palm size or more erases, as large as the contact, until the last contact lifts.
    ''' </summary>
    Private Sub OnContactDown(sender As Object, e As TouchEventArgs)
        _touches.Add(e.TouchDevice.Id)
        ' Becomes True with the second contact; nothing in this file sets it back.
        If _touches.Count > 1 Then IsMultiTouching = True
        Dim paper = CurrentDrawingPaper()
        Dim contact As Size = e.GetTouchPoint(Nothing).Size
        ' Without hand-size info the palm is Size.Empty, which turns palm erasing off.
        Dim palm As Size = If(_defaultHandSizeInfo Is Nothing, Size.Empty, _defaultHandSizeInfo.PalmSize)
        ' Needs a page, the eraser switched on, a known palm width above zero, and a contact at
        ' least as wide and as tall as the palm. For example, a 60x60 palm and a 70x65 contact
        ' erase with a 70x65 rectangle.
        If paper IsNot Nothing AndAlso _isPalmEraserEnabled AndAlso Not palm.IsEmpty AndAlso palm.Width > 0 AndAlso contact.Width >= palm.Width AndAlso contact.Height >= palm.Height Then
            _palmErasing = True
            paper.Ink.EraserShape = New RectangleStylusShape(contact.Width, contact.Height)
            paper.Ink.EditingMode = InkCanvasEditingMode.EraseByPoint
        End If
    End Sub

    Private Sub OnContactUp(sender As Object, e As TouchEventArgs)
        _touches.Remove(e.TouchDevice.Id)
        ' The tool's editing mode comes back only when the last contact lifts, and only after a
        ' palm erase.
        If _touches.Count = 0 AndAlso _palmErasing Then
            _palmErasing = False
            ApplyTool()
        End If
    End Sub
End Class
End Namespace
