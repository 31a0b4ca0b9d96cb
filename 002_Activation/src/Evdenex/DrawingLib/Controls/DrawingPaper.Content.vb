Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Threading
Imports Evdenex.DrawingInterface
Imports Evdenex.Ex.Extensions

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' The page's content: the elements on its ink canvas, each created from a PaperElement that the page keeps beside it
''' (strokes keep their group and lock in their property data); the undo steps, each a saved state of the page taken
''' after a change; the zoom; and pictures of the page or of some of its strokes and elements.
''' </summary>
Partial Public Class DrawingPaper
    ''' <summary>
    ''' Property-data key for a stroke's group name; strokes without a group don't carry it.
    ''' </summary>
    Friend Shared ReadOnly GroupKey As New Guid("6f1d2c9e-4b7a-4c1e-9a53-2f8e0d7b1a01")
    ''' <summary>
    ''' A stroke is locked when it carries this key, whatever its value.
    ''' </summary>
    Friend Shared ReadOnly LockKey As New Guid("6f1d2c9e-4b7a-4c1e-9a53-2f8e0d7b1a02")
    ''' <summary>
    ''' Matched against lowercased extensions, so the entries are lowercase.
    ''' </summary>
    Friend Shared ReadOnly PictureExtensions As String() = {".png", ".jpg", ".jpeg", ".bmp", ".gif", ".tif", ".tiff"}
    Private Shared ReadOnly AudioExtensions As String() = {".mp3", ".wav", ".wma"}
    Private Shared ReadOnly VideoExtensions As String() = {".mp4", ".mov", ".wmv", ".avi"}
    ''' <summary>
    ''' Links each element the page placed to its record; the weak table holds no strong reference
    ''' to the element, so a record lasts only as long as its element.
    ''' </summary>
    Private Shared ReadOnly Infos As New ConditionalWeakTable(Of UIElement, PaperElement)()
    ''' <summary>
    ''' The history keeps at most this many states; the oldest goes first.
    ''' </summary>
    Private Const MaxUndoSteps As Integer = 50
    ''' <summary>
    ''' The longest side an element shown as an icon may keep.
    ''' </summary>
    Private Const IconSize As Double = 48

    ''' <summary>
    ''' Saved states, oldest first; _historyIndex points at the state now shown, and is -1 before
    ''' the first Commit.
    ''' </summary>
    Private ReadOnly _history As New List(Of PaperData)()
    Private _historyIndex As Integer = -1
    ''' <summary>
    ''' True while Restore rebuilds the canvas, so those changes neither commit nor count as
    ''' pending.
    ''' </summary>
    Private _restoring As Boolean
    ' Strokes changed by a gesture that has not ended (erasing by point raises no event of its own).
    Private _pendingChange As Boolean
    ''' <summary>
    ''' Media started by Play and not yet paused, ended or unloaded; it decides whether a toggle
    ''' starts or pauses.
    ''' </summary>
    Private ReadOnly _playing As New HashSet(Of MediaElement)()
    ''' <summary>
    ''' Page scale, kept between 0.1 and 8 by SetZoom.
    ''' </summary>
    Private _zoom As Double = 1

    Public Property ForBidSave As Boolean Implements IDrawingPaper.ForBidSave

    Public ReadOnly Property CountSelections As Integer Implements IDrawingPaper.CountSelections
        Get
            ' Strokes and elements count alike.
            Return Ink.GetSelectedStrokes().Count + Ink.GetSelectedElements().Count
        End Get
    End Property

    Private Sub InitContent()
        AddHandler Ink.StrokeCollected, Sub(s, e) _board.OnStrokeTaken(Me, e)
        ' Erasing whole strokes raises StrokeErased, so each such erase commits at once.
        AddHandler Ink.StrokeErased, Sub() Commit()
        ' Any stroke change outside Restore is marked pending and committed when the gesture ends
        ' or before an undo.
        AddHandler Ink.Strokes.StrokesChanged, Sub() _pendingChange = Not _restoring
        AddHandler Ink.SelectionMoved, Sub() Commit()
        AddHandler Ink.SelectionResized, Sub() Commit()
        ' Moving or sizing is cancelled while any selected stroke or element is locked.
        AddHandler Ink.SelectionMoving, Sub(s, e) e.Cancel = SelectionHasLocked()
        AddHandler Ink.SelectionResizing, Sub(s, e) e.Cancel = SelectionHasLocked()
        AddHandler Ink.SelectionChanged, Sub() _board.OnSelectionChanged(Me)
        AddHandler Ink.PreviewMouseLeftButtonDown, AddressOf OnPress
        ' Registered with handledEventsToo, so the end of a gesture is seen even when the canvas
        ' has handled the up.
        Ink.AddHandler(UIElement.PreviewMouseUpEvent, New MouseButtonEventHandler(Sub() EndGesture()), True)
        Ink.AddHandler(UIElement.StylusUpEvent, New StylusEventHandler(Sub() EndGesture()), True)
        ' Each clipboard command goes to the board and is enabled by the board's matching Can
        ' property.
        Ink.CommandBindings.Add(New CommandBinding(ApplicationCommands.Copy, Sub() _board.Copy(), Sub(s, e) e.CanExecute = _board.CanCopy))
        Ink.CommandBindings.Add(New CommandBinding(ApplicationCommands.Cut, Sub() _board.Cut(), Sub(s, e) e.CanExecute = _board.CanCut))
        Ink.CommandBindings.Add(New CommandBinding(ApplicationCommands.Paste, Sub() _board.Paste(), Sub(s, e) e.CanExecute = _board.CanPaste))
        Ink.CommandBindings.Add(New CommandBinding(ApplicationCommands.Delete, Sub() _board.Del(), Sub(s, e) e.CanExecute = _board.CanDel))
        ' The state at start becomes the first undo step.
        Commit()
    End Sub

#Region "Undo"

    ''' <summary>
    ''' Takes the page's state as an undo step, unless it is the state of the current step; later steps are dropped.
    ''' </summary>
    Friend Sub Commit()
        ' Changes made by a restore are not new steps.
        If _restoring Then Return
        ' Clearing the flag here means an EndGesture queued earlier finds nothing left to commit.
        _pendingChange = False
        Dim state = SaveContent()
        ' A state equal to the current step adds nothing, so a Before call followed by an
        ' unchanged After leaves one step.
        If _historyIndex >= 0 AndAlso BoardPackage.SameContent(state, _history(_historyIndex)) Then Return
        ' Steps after the current one are redo steps that the new state replaces: with five steps
        ' at index 2, steps 3 and 4 go; before the first step the range is empty.
        _history.RemoveRange(_historyIndex + 1, _history.Count - _historyIndex - 1)
        _history.Add(state)
        ' At 51 steps the oldest is dropped, leaving 50 with the index on the last.
        If _history.Count > MaxUndoSteps Then _history.RemoveAt(0)
        _historyIndex = _history.Count - 1
    End Sub

    Private Sub EndGesture()
        ' Queued at Background priority, so the check runs after the canvas has finished with the
        ' up and the new or erased ink is in place.
        Dispatcher.BeginInvoke(New Action(Sub() If _pendingChange Then Commit()), DispatcherPriority.Background)
    End Sub

    Friend Sub Undo()
        ' Changes not yet committed become a step first, so undo returns to the state before them.
        If _pendingChange Then Commit()
        ' Index 0 is the oldest kept state; there is nothing before it to go back to.
        If _historyIndex > 0 Then
            _historyIndex -= 1
            Restore(_history(_historyIndex))
        End If
    End Sub

    Friend Sub Redo()
        ' Redo steps last only until the next Commit that adds a state.
        If _historyIndex < _history.Count - 1 Then
            _historyIndex += 1
            Restore(_history(_historyIndex))
        End If
    End Sub

    Public Sub RecordPaperPramsBeforeChanged(key As String) Implements IDrawingPaper.RecordPaperPramsBeforeChanged
        ' Records the state before the change so undo can return to it; an unchanged state adds no
        ' step.
        Commit()
    End Sub

    Public Sub RecordPaperPramsAfterChanged(key As String) Implements IDrawingPaper.RecordPaperPramsAfterChanged
        ' Records the result of the change as its own step.
        Commit()
    End Sub

    Private Sub Restore(state As PaperData)
        ' While set, the StrokesChanged handler leaves _pendingChange alone and Commit returns at
        ' once.
        _restoring = True
        Try
            Ink.Strokes.Clear()
            ' ReadInk builds fresh strokes from the step's bytes, so editing them never alters the
            ' history.
            Ink.Strokes.Add(ReadInk(state.Ink))
            Ink.Children.Clear()
            For Each record In state.Elements
                Dim el = CreateElement(record)
                ' The element gets a clone, so later changes to its record leave the stored step
                ' as it was.
                Place(el, record.Clone())
                Ink.Children.Add(el)
            Next
            ' BG is replaced, by a copy, only when it differs from the step's background.
            If Not BG.Equals(state.Background) Then BG = CopyOf(state.Background)
        Finally
            ' Reset in Finally, so a failed rebuild, such as unreadable markup, does not leave
            ' commits blocked.
            _restoring = False
        End Try
    End Sub

    ''' <summary>Shows a page that was read; it is the first undo step.</summary>
    Friend Sub LoadContent(state As PaperData)
        Restore(state)
        ' The old history goes; the Commit below makes the read state step 0.
        _history.Clear()
        _historyIndex = -1
        Commit()
    End Sub

    Friend Function SaveContent() As PaperData
        ' Elements the board did not place have no record and are left out.
        Return New PaperData With {.Width = Width, .Height = Height, .DualScreen = DualScreenMode, .Background = CopyOf(BG), .Ink = WriteInk(Ink.Strokes),
                                   .Elements = Ink.Children.Cast(Of UIElement)().Select(AddressOf ToRecord).Where(Function(r) r IsNot Nothing).ToList()}
    End Function

    ''' <summary>The selected strokes and elements as a page of their own.</summary>
    Friend Function SelectionData() As PaperData
        Dim selected = Ink.GetSelectedElements()
        ' The selected children are kept in canvas order, bottom first; DualScreen is not set.
        Return New PaperData With {.Width = Width, .Height = Height, .Background = CopyOf(BG), .Ink = WriteInk(Ink.GetSelectedStrokes()),
                                   .Elements = Ink.Children.Cast(Of UIElement)().Where(Function(el) selected.Contains(el)).Select(AddressOf ToRecord).Where(Function(r) r IsNot Nothing).ToList()}
    End Function

    Private Shared Function CopyOf(bg As PaperBackground) As PaperBackground
        ' A field by field copy, so a saved state shares no PaperBackground object with the one
        ' copied.
        Return New PaperBackground With {.Type = bg.Type, .ColorString = bg.ColorString, .ImageURIString = bg.ImageURIString,
                                         .ImageBase64String = bg.ImageBase64String, .Opacity = bg.Opacity, .PicturePosition = bg.PicturePosition}
    End Function

    ''' <summary>Ink read from ISF; strokes painted with a brush come back as BrushStrokes.</summary>
    Friend Shared Function ReadInk(data As Byte()) As StrokeCollection
        ' Null or empty data gives an empty collection, matching what WriteInk writes for no
        ' strokes.
        If data Is Nothing OrElse data.Length = 0 Then Return New StrokeCollection()
        Using stream As New MemoryStream(data)
            ' Each read stroke passes through BrushStroke.Wrap before being collected.
            Return New StrokeCollection(New StrokeCollection(stream).Select(AddressOf BrushStroke.Wrap))
        End Using
    End Function

    Friend Shared Function WriteInk(strokes As StrokeCollection) As Byte()
        ' An empty collection is written as no bytes rather than as an ISF stream.
        If strokes.Count = 0 Then Return New Byte() {}
        Using stream As New MemoryStream()
            strokes.Save(stream)
            Return stream.ToArray()
        End Using
    End Function

#End Region

#Region "Elements"

    Friend Shared Function InfoOf(el As UIElement) As PaperElement
        Dim info As PaperElement = Nothing
        ' Nothing for a null element or one without a record.
        If el IsNot Nothing Then Infos.TryGetValue(el, info)
        Return info
    End Function

    Friend Shared Function IsLocked(s As Stroke) As Boolean
        Return s.ContainsPropertyData(LockKey)
    End Function

    Friend Shared Function IsLocked(el As UIElement) As Boolean
        Dim info = InfoOf(el)
        Return info IsNot Nothing AndAlso info.Locked
    End Function

    Friend Shared Function GroupOf(s As Stroke) As String
        ' Nothing for a stroke without a group.
        Return If(s.ContainsPropertyData(GroupKey), CStr(s.GetPropertyData(GroupKey)), Nothing)
    End Function

    Friend Shared Function GroupOf(el As UIElement) As String
        Return InfoOf(el)?.Group
    End Function

    Friend Function SelectionHasLocked() As Boolean
        ' True when any selected stroke or element is locked.
        Return Ink.GetSelectedStrokes().Any(Function(s) IsLocked(s)) OrElse Ink.GetSelectedElements().Any(Function(el) IsLocked(el))
    End Function

    ''' <summary>The records of the page's elements as they stand, bottom first.</summary>
    Friend Function ElementInfos() As List(Of PaperElement)
        ' Canvas order is drawing order, so later records are drawn on top.
        Return Ink.Children.Cast(Of UIElement)().Select(AddressOf InfoOf).Where(Function(r) r IsNot Nothing).ToList()
    End Function

    Private Shared Function Coordinate(value As Double) As Double
        ' InkCanvas.GetLeft and GetTop of an unplaced element, and an unset Width or Height, give
        ' NaN; it is stored as 0.
        Return If(Double.IsNaN(value), 0, value)
    End Function

    ''' <summary>An element's record with its place and size as they stand; Nothing for an element the board did not place.</summary>
    Friend Shared Function ToRecord(el As UIElement) As PaperElement
        Dim info = InfoOf(el)
        If info Is Nothing Then Return Nothing
        ' The cast assumes each element with a record is a FrameworkElement.
        Dim fe = CType(el, FrameworkElement)
        ' The clone leaves the stored record alone and takes the element's current place and size.
        Dim record = info.Clone()
        record.X = Coordinate(InkCanvas.GetLeft(el))
        record.Y = Coordinate(InkCanvas.GetTop(el))
        ' Zero stands for the element's own size.
        record.Width = Coordinate(fe.Width)
        record.Height = Coordinate(fe.Height)
        ' Markup elements are saved as their serialized XAML, so their current state is what is
        ' stored.
        If record.Kind = "xaml" Then record.Source = XamlWriter.Save(el)
        Return record
    End Function

    Friend Function BoxOf(el As UIElement) As Rect
        ' The laid-out size, with render and layout transforms ignored.
        Return New Rect(Coordinate(InkCanvas.GetLeft(el)), Coordinate(InkCanvas.GetTop(el)), el.RenderSize.Width, el.RenderSize.Height)
    End Function

    ''' <summary>The picture of a file, read at once so that the file is not held; Nothing when it can't be read.</summary>
    Friend Shared Function LoadBitmap(path As String) As BitmapImage
        Try
            Dim image As New BitmapImage()
            image.BeginInit()
            ' OnLoad reads the whole file during EndInit, so the file is free afterwards; Freeze
            ' makes the image unchangeable and usable from other threads.
            image.CacheOption = BitmapCacheOption.OnLoad
            image.UriSource = New Uri(path, UriKind.RelativeOrAbsolute)
            image.EndInit()
            image.Freeze()
            Return image
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is NotSupportedException OrElse TypeOf ex Is UriFormatException
            Return Nothing
        End Try
    End Function

    Private Function NewMedia(source As String) As MediaElement
        ' Manual loading means nothing plays until Play is called; Close on unload frees the media
        ' when the element leaves the tree.
        Dim media As New MediaElement With {.Source = New Uri(source, UriKind.RelativeOrAbsolute), .LoadedBehavior = MediaState.Manual,
                                            .UnloadedBehavior = MediaState.Close, .Stretch = Stretch.Uniform}
        AddHandler media.MediaEnded, Sub()
                                         ' Stop rewinds to the start; leaving _playing makes the
                                         ' next toggle start it again.
                                         media.Stop()
                                         _playing.Remove(media)
                                     End Sub
        AddHandler media.Unloaded, Sub() _playing.Remove(media)
        Return media
    End Function

    Private Shared Function MediaOf(el As UIElement) As MediaElement
        Dim child = TryCast(el, Border)?.Child
        ' Audio keeps its media in a Grid beside the title and video as the Border's child; any
        ' other element gives Nothing.
        If TypeOf child Is Panel Then Return CType(child, Panel).Children.OfType(Of MediaElement)().FirstOrDefault()
        Return TryCast(child, MediaElement)
    End Function

    ''' <summary>The "title" of an app link, else the name of the file or the link itself.</summary>
    Private Shared Function LinkTitle(url As String) As String
        ' Example: a query with title=My%20Notes gives My Notes; an empty title falls through to
        ' the checks below.
        Dim match = System.Text.RegularExpressions.Regex.Match(url, "[?&]title=([^&]*)")
        If match.Success AndAlso match.Groups(1).Value.Length > 0 Then Return Uri.UnescapeDataString(match.Groups(1).Value)
        ' With no scheme separator the source is taken as a path: folder\plan.pdf gives plan.pdf.
        If Not url.Contains("://") Then Return System.IO.Path.GetFileName(url)
        Return url
    End Function

    ''' <summary>The element a record stands for, not yet placed.</summary>
    Private Function CreateElement(record As PaperElement) As FrameworkElement
        Dim el As FrameworkElement
        Select Case record.Kind
            Case "image"
                ' LoadBitmap may give Nothing, leaving an empty image at the recorded place.
                el = New Image With {.Source = LoadBitmap(record.Source), .Stretch = Stretch.Fill}
            Case "video"
                el = New Border With {.Background = Brushes.Black, .Child = NewMedia(record.Source)}
            Case "audio"
                Dim panel As New Grid()
                panel.Children.Add(New TextBlock With {.Text = ChrW(&H266A) & " " & System.IO.Path.GetFileNameWithoutExtension(record.Source),
                                                       .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(8, 0, 8, 0), .TextTrimming = TextTrimming.CharacterEllipsis})
                panel.Children.Add(NewMedia(record.Source))
                el = New Border With {.Background = Brushes.WhiteSmoke, .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(4), .Child = panel}
            Case "link"
                el = New Border With {.Background = Brushes.WhiteSmoke, .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1), .CornerRadius = New CornerRadius(4),
                                      .Padding = New Thickness(8), .Child = New TextBlock With {.Text = LinkTitle(record.Source), .TextWrapping = TextWrapping.Wrap, .Foreground = Brushes.RoyalBlue}}
                Dim url As String = record.Source
                AddHandler el.MouseLeftButtonDown, Sub(s, e)
                                                       ' A double click opens the link only when the canvas
                                                       ' is not inking, so drawing over it does not open
                                                       ' it.
                                                       If e.ClickCount = 2 AndAlso Ink.EditingMode <> InkCanvasEditingMode.Ink Then
                                                           Try
                                                               ' UseShellExecute hands the source to the shell,
                                                               ' which picks the program.
                                                               Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
                                                           Catch ex As Win32Exception
                                                               ' No program opens it.
                                                           End Try
                                                       End If
                                                   End Sub
            Case Else
                ' Any other kind, xaml included, is rebuilt from its markup.
                el = CType(XamlReader.Parse(record.Source), FrameworkElement)
        End Select
        If record.Kind = "video" OrElse record.Kind = "audio" Then
            AddHandler el.MouseLeftButtonUp, Sub()
                                                 ' With the canvas inert a click toggles this
                                                 ' element's media alone.
                                                 If Ink.EditingMode = InkCanvasEditingMode.None Then Play({MediaOf(el)}, Not _playing.Contains(MediaOf(el)))
                                             End Sub
        End If
        Return el
    End Function

    ''' <summary>Gives an element its record, place and look.</summary>
    Private Sub Place(el As FrameworkElement, record As PaperElement)
        ' Removed first because ConditionalWeakTable.Add fails for a key already present, as when
        ' an element is placed again.
        Infos.Remove(el)
        Infos.Add(el, record)
        ' Zero or less keeps the element's own size.
        If record.Width > 0 Then el.Width = record.Width
        If record.Height > 0 Then el.Height = record.Height
        InkCanvas.SetLeft(el, record.X)
        InkCanvas.SetTop(el, record.Y)
        Dim box = TryCast(el, TextBox)
        If box IsNot Nothing Then
            ' Typing ends when the text loses the focus; text left empty goes.
            AddHandler box.LostKeyboardFocus, Sub()
                                                  ' The box turns read-only again; ApplyTool gives
                                                  ' back the tool's editing mode, which EditText had
                                                  ' set to None, and the commit records the text.
                                                  box.IsReadOnly = True
                                                  If box.Text.Length = 0 Then Ink.Children.Remove(box)
                                                  _board.ApplyTool()
                                                  Commit()
                                              End Sub
        End If
        ApplyLook(el, record)
    End Sub

    ''' <summary>Flip and turn about the centre; the icon and hidden ways of showing.</summary>
    Friend Shared Sub ApplyLook(el As FrameworkElement, record As PaperElement)
        Dim look As New TransformGroup()
        ' A flip scales its axis by -1; the turn follows the flip, and both act about the centre
        ' set below.
        look.Children.Add(New ScaleTransform(If(record.FlipX, -1, 1), If(record.FlipY, -1, 1)))
        look.Children.Add(New RotateTransform(record.Angle))
        el.RenderTransformOrigin = New Point(0.5, 0.5)
        el.RenderTransform = look
        ' Hidden is opacity 0; the element keeps its place and still takes presses.
        el.Opacity = If(record.Show = ElementShowKind.Hidden, 0, 1)
        ' The larger of the set width and height, else of the measured size.
        Dim side As Double = Math.Max(Coordinate(el.Width), Coordinate(el.Height))
        If side = 0 Then
            el.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            side = Math.Max(el.DesiredSize.Width, el.DesiredSize.Height)
        End If
        ' An icon shrinks so its longer side is 48: side 480 gives scale 0.1; smaller elements
        ' keep the identity; LayoutTransform shrinks the element's layout size too.
        el.LayoutTransform = If(record.Show = ElementShowKind.Icon AndAlso side > IconSize, New ScaleTransform(IconSize / side, IconSize / side), Transform.Identity)
    End Sub

    ''' <summary>The top left corner for something of the size: at position, else in the middle of the board's view.</summary>
    Private Function TopLeft(position As Point?, size As Size) As Point
        If position.HasValue Then Return position.Value
        Dim centre = ViewCentre()
        ' Example: a 200 by 150 item about centre (400,300) gets top left (300,225).
        Return New Point(centre.X - size.Width / 2, centre.Y - size.Height / 2)
    End Function

    Friend Function ViewCentre() As Point
        ' The board's area in page coordinates, so the centre is the middle of what is visible
        ' whatever the zoom and offset.
        Dim view = NormalizeRect(New Rect(0, 0, _board.ActualWidth, _board.ActualHeight))
        ' Before the board is laid out, the page's own centre is used.
        If view.Width <= 0 OrElse view.Height <= 0 Then Return New Point(Width / 2, Height / 2)
        Return New Point(view.X + view.Width / 2, view.Y + view.Height / 2)
    End Function

    Private Sub AddElement(el As FrameworkElement, record As PaperElement, selectAfter As Boolean)
        Place(el, record)
        Ink.Children.Add(el)
        ' The commit comes before selecting, so the undo step already holds the element.
        Commit()
        If selectAfter Then _board.SelectOnly(Me, New StrokeCollection(), {el})
    End Sub

    Private Sub AddElement(record As PaperElement, selectAfter As Boolean)
        AddElement(CreateElement(record), record, selectAfter)
    End Sub

    Public Sub InsertImage(source As Uri, position As Point?, size As Size?, locked As Boolean, angle As Integer, selectAfter As Boolean) Implements IDrawingPaper.InsertImage
        ' File URIs give their local path; anything else keeps its text as given.
        Dim path As String = If(source.IsAbsoluteUri AndAlso source.IsFile, source.LocalPath, source.OriginalString)
        Dim wanted As Size
        If size.HasValue Then
            wanted = size.Value
        Else
            Dim image = LoadBitmap(path)
            wanted = If(image Is Nothing, New Size(200, 150), New Size(image.Width, image.Height))
            ' Shrinks to 80 percent of the page and never enlarges: 2000 by 1000 on a 1000 by 800
            ' page gives min(1, 0.4, 0.64) = 0.4, so 800 by 400; an unreadable picture is 200 by
            ' 150.
            Dim scale As Double = Math.Min(1, Math.Min(Width * 0.8 / wanted.Width, Height * 0.8 / wanted.Height))
            wanted = New Size(wanted.Width * scale, wanted.Height * scale)
        End If
        Dim at = TopLeft(position, wanted)
        AddElement(New PaperElement With {.Kind = "image", .Source = path, .X = at.X, .Y = at.Y, .Width = wanted.Width, .Height = wanted.Height, .Locked = locked, .Angle = angle}, selectAfter)
    End Sub

    Public Sub InsertVideo(source As Uri, bounds As Rect, isAudio As Boolean) Implements IDrawingPaper.InsertVideo
        If bounds.IsEmpty Then
            ' Empty bounds give a default size centred in the view: 200 by 40 for audio, 480 by
            ' 270 for video.
            Dim size = If(isAudio, New Size(200, 40), New Size(480, 270))
            bounds = New Rect(TopLeft(Nothing, size), size)
        End If
        AddElement(New PaperElement With {.Kind = If(isAudio, "audio", "video"), .Source = If(source.IsAbsoluteUri AndAlso source.IsFile, source.LocalPath, source.OriginalString),
                                          .X = bounds.X, .Y = bounds.Y, .Width = bounds.Width, .Height = bounds.Height}, False)
    End Sub

    Public Sub InsertExternalFile(url As String, position As Point?) Implements IDrawingPaper.InsertExternalFile
        Dim size As New Size(220, 60)
        Dim at = TopLeft(position, size)
        AddElement(New PaperElement With {.Kind = "link", .Source = url, .X = at.X, .Y = at.Y, .Width = size.Width, .Height = size.Height}, False)
    End Sub

    Public Sub InsertShape(shape As Shape, bounds As Rect, angle As Integer, selectAfter As Boolean) Implements IDrawingPaper.InsertShape
        Dim record As New PaperElement With {.Kind = "xaml", .X = bounds.X, .Y = bounds.Y, .Angle = angle}
        ' A shape that stretches and has no width of its own takes the bounds' size; otherwise the
        ' record's zero size keeps the shape's own.
        If shape.Stretch <> Stretch.None AndAlso Double.IsNaN(shape.Width) Then
            record.Width = bounds.Width
            record.Height = bounds.Height
        End If
        AddElement(shape, record, selectAfter)
    End Sub

    Public Sub InsertShape(shape As Shape, points As List(Of Point), tool As ToolType, s As Double, f As Double, editable As Boolean, movable As Boolean, bounds As Rect, data As Object, selectAfter As Boolean) Implements IDrawingPaper.InsertShape
        ' The tool's geometry is in its own coordinates; it is fitted into the bounds.
        shape.Stretch = Stretch.Fill
        ' At least 1 by 1; the shape is locked unless movable.
        AddElement(shape, New PaperElement With {.Kind = "xaml", .X = bounds.X, .Y = bounds.Y, .Width = Math.Max(1, bounds.Width), .Height = Math.Max(1, bounds.Height), .Locked = Not movable}, selectAfter)
    End Sub

    ''' <summary>A text at the position, typed into at once when it is empty.</summary>
    Friend Sub InsertText(text As String, position As Point?)
        ' Given text starts read-only; an empty box is opened for typing at once below.
        Dim box As New TextBox With {.Text = text, .MinWidth = 40, .FontSize = 24, .Foreground = New SolidColorBrush(_board.StrokeColor), .Background = Brushes.Transparent,
                                     .BorderThickness = New Thickness(0, 0, 0, 1), .AcceptsReturn = True, .IsReadOnly = text.Length > 0}
        ' Measured so TopLeft can centre it when no position is given.
        box.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Dim at = TopLeft(position, box.DesiredSize)
        AddElement(box, New PaperElement With {.Kind = "xaml", .X = at.X, .Y = at.Y}, False)
        If text.Length = 0 Then EditText(box)
    End Sub

    ''' <summary>Lets a text be typed into: the canvas leaves the clicks to it until it loses the focus.</summary>
    Friend Sub EditText(box As TextBox)
        ' With the canvas inert its clicks reach the box.
        Ink.EditingMode = InkCanvasEditingMode.None
        box.IsReadOnly = False
        ' Focusing is deferred until the current input has been dealt with.
        Dispatcher.BeginInvoke(New Action(Sub()
                                              box.Focus()
                                              box.SelectAll()
                                          End Sub), DispatcherPriority.Input)
    End Sub

    Public Sub InsertStroke(stroke As Stroke, bounds As Rect) Implements IDrawingPaper.InsertStroke
        Dim own As Rect = stroke.GetBounds()
        ' Fitted only when bounds are given, differ from the stroke's own, and the stroke has a
        ' width and height to scale.
        If Not bounds.IsEmpty AndAlso bounds <> own AndAlso own.Width > 0 AndAlso own.Height > 0 Then
            Dim fit As Matrix = Matrix.Identity
            fit.Translate(-own.X, -own.Y)
            ' Example: own (10,10,20,20) into (100,100,40,40) scales by 2, so (10,10) goes to
            ' (100,100) and (30,30) to (140,140).
            fit.Scale(bounds.Width / own.Width, bounds.Height / own.Height)
            fit.Translate(bounds.X, bounds.Y)
            ' False leaves the stylus tip's shape untransformed.
            stroke.Transform(fit, False)
        End If
        Ink.Strokes.Add(stroke)
        Commit()
    End Sub

    ''' <summary>
    ''' Adds the strokes and elements of a page, moved by the transform (a flip mirrors the elements too); groups get
    ''' new names, so that the copies are not grouped with what they were copied from.
    ''' </summary>
    Friend Sub InsertData(data As PaperData, transform As Matrix, selectAfter As Boolean)
        Dim groups As New Dictionary(Of String, String)()
        ' Each old group name maps to one new name for the whole insert, so copies that shared a
        ' group still share one, apart from the items copied.
        Dim regroup = Function(name As String) As String
                          If name Is Nothing Then Return Nothing
                          If Not groups.ContainsKey(name) Then groups(name) = Guid.NewGuid().ToString("N")
                          Return groups(name)
                      End Function
        Dim strokes = ReadInk(data.Ink)
        For Each s In strokes
            s.Transform(transform, False)
            If s.ContainsPropertyData(GroupKey) Then s.AddPropertyData(GroupKey, regroup(GroupOf(s)))
        Next
        ' A negative diagonal entry means the transform mirrors that axis.
        Dim flipX As Boolean = transform.M11 < 0, flipY As Boolean = transform.M22 < 0
        Dim elements As New List(Of UIElement)()
        For Each source In data.Elements
            Dim record = source.Clone()
            Dim el = CreateElement(record)
            ' Measured so elements stored without a size still have a box to move.
            el.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Dim box As New Rect(record.X, record.Y, If(record.Width > 0, record.Width, el.DesiredSize.Width), If(record.Height > 0, record.Height, el.DesiredSize.Height))
            ' The transformed box is axis-aligned, so under a mirror its top left is that of the
            ' mirrored element.
            box.Transform(transform)
            record.X = box.X
            record.Y = box.Y
            ' Xor: mirroring an element already flipped on that axis unflips it.
            record.FlipX = record.FlipX Xor flipX
            record.FlipY = record.FlipY Xor flipY
            ' A mirror on one axis reverses the sense of rotation; on both axes it does not.
            If flipX Xor flipY Then record.Angle = -record.Angle
            record.Group = regroup(record.Group)
            Place(el, record)
            Ink.Children.Add(el)
            elements.Add(el)
        Next
        ' Strokes go on after the elements, and one commit takes everything as a single step.
        Ink.Strokes.Add(strokes)
        Commit()
        If selectAfter Then _board.SelectOnly(Me, strokes, elements)
    End Sub

    Public Sub DoDrop(position As Point, file As FileInfo) Implements IDrawingPaper.DoDrop
        If Not file.Exists Then Return
        Dim extension As String = file.Extension.ToLowerInvariant()
        ' Matched on the lowercased extension.
        If PictureExtensions.Contains(extension) Then
            InsertImage(New Uri(file.FullName), position, Nothing, False, 0, False)
        ElseIf AudioExtensions.Contains(extension) OrElse VideoExtensions.Contains(extension) Then
            Dim isAudio As Boolean = AudioExtensions.Contains(extension)
            InsertVideo(New Uri(file.FullName), New Rect(position, If(isAudio, New Size(200, 40), New Size(480, 270))), isAudio)
        Else
            ' Any other file is tried with BoardPackage.Load; Nothing or no pages makes it a link
            ' element instead.
            Dim pages = BoardPackage.Load(file.FullName, _board.WorkingFolder())
            If pages Is Nothing OrElse pages.Count = 0 Then
                InsertExternalFile(file.FullName, position)
                Return
            End If
            ' The board's own package: its first page's content, its top left corner at the point.
            Dim content = ReadInk(pages(0).Ink).GetBounds()
            ' Element rects are added to the ink bounds; with no ink the empty bounds take the
            ' first rect.
            For Each record In pages(0).Elements
                content.Union(New Rect(record.X, record.Y, record.Width, record.Height))
            Next
            Dim shift As Matrix = Matrix.Identity
            ' Example: content at (40,30) dropped at (200,100) moves by (160,70); empty content is
            ' inserted unmoved.
            If Not content.IsEmpty Then shift.Translate(position.X - content.X, position.Y - content.Y)
            InsertData(pages(0), shift, False)
        End If
    End Sub

    Public Sub TogglePlay() Implements IDrawingPaper.TogglePlay
        ' Selected media first; with none selected, every media element on the page.
        Dim media = Ink.GetSelectedElements().Select(AddressOf MediaOf).Where(Function(m) m IsNot Nothing).ToList()
        If media.Count = 0 Then media = Ink.Children.Cast(Of UIElement)().Select(AddressOf MediaOf).Where(Function(m) m IsNot Nothing).ToList()
        ' If any of them is playing all are paused; otherwise all start.
        Play(media, Not media.Any(Function(m) _playing.Contains(m)))
    End Sub

    Private Sub Play(media As IEnumerable(Of MediaElement), start As Boolean)
        ' ToList takes the list before the loop changes _playing.
        For Each m In media.ToList()
            If start Then
                m.Play()
                _playing.Add(m)
            Else
                m.Pause()
                _playing.Remove(m)
            End If
        Next
    End Sub

    ''' <summary>Stroke selection and element selection put back in the children's new order.</summary>
    Friend Sub Reorder(steps As Integer)
        ' The selections are saved now because clearing the children drops them.
        Dim strokes = Ink.GetSelectedStrokes()
        Dim selected = Ink.GetSelectedElements().ToList()
        Dim order = Ink.Children.Cast(Of UIElement)().ToList()
        Dim isSelected = Function(i As Integer) selected.Contains(order(i))
        ' A step count of at least the child count moves the selection to the top, keeping its
        ' order; later children draw on top.
        If steps >= order.Count Then
            order = order.Where(Function(el) Not selected.Contains(el)).Concat(order.Where(Function(el) selected.Contains(el))).ToList()
        ElseIf steps <= -order.Count Then
            ' A count of at most minus the child count moves the selection to the bottom.
            order = order.Where(Function(el) selected.Contains(el)).Concat(order.Where(Function(el) Not selected.Contains(el))).ToList()
        ElseIf steps > 0 Then
            ' Any other positive count moves each selected element one place up; walking from the
            ' top down lets a run rise together: [A*, B*, C] becomes [C, A*, B*].
            For i As Integer = order.Count - 2 To 0 Step -1
                If isSelected(i) AndAlso Not isSelected(i + 1) Then Swap(order, i)
            Next
        Else
            ' A negative count moves each selected element one place down, walking from the bottom
            ' up.
            For i As Integer = 1 To order.Count - 1
                If isSelected(i) AndAlso Not isSelected(i - 1) Then Swap(order, i - 1)
            Next
        End If
        Ink.Children.Clear()
        For Each el In order
            Ink.Children.Add(el)
        Next
        ' The saved strokes and elements are selected again in the new order.
        Ink.Select(strokes, selected)
        Commit()
    End Sub

    Private Shared Sub Swap(order As List(Of UIElement), i As Integer)
        Dim el = order(i)
        order(i) = order(i + 1)
        order(i + 1) = el
    End Sub

    ''' <summary>With the Stamp tool a press places the stamp; with the Text tool it begins a text.</summary>
    Private Sub OnPress(sender As Object, e As MouseButtonEventArgs)
        Dim p As Point = e.GetPosition(Ink)
        Select Case _board.CurrentTool
            Case ToolType.Stamp
                ' With no stamp URI or an unreadable picture the press does nothing.
                Dim image = If(String.IsNullOrEmpty(_board.StampURI), Nothing, LoadBitmap(_board.StampURI))
                If image Is Nothing Then Return
                ' Centred on the press at the picture's own size.
                AddElement(New PaperElement With {.Kind = "image", .Source = _board.StampURI, .X = p.X - image.Width / 2, .Y = p.Y - image.Height / 2, .Width = image.Width, .Height = image.Height}, False)
                e.Handled = True
            Case ToolType.Text
                Dim box = TryCast(e.OriginalSource, DependencyObject)
                ' Walks up the visual parents from what was pressed to find a TextBox.
                While box IsNot Nothing AndAlso Not TypeOf box Is TextBox
                    box = VisualTreeHelper.GetParent(box)
                End While
                If box Is Nothing Then
                    InsertText(String.Empty, p)
                    e.Handled = True
                Else
                    ' Left unhandled, so the box itself takes the click.
                    EditText(CType(box, TextBox))
                End If
        End Select
    End Sub

#End Region

#Region "View"

    Public Function NormalizeRect(rect As Rect) As Rect Implements IDrawingPaper.NormalizeRect
        If rect.IsEmpty Then Return rect
        ' Subtracts Translate's offset, then divides by the zoom: at zoom 2 with no offset,
        ' (100,50,200,100) becomes (50,25,100,50).
        Return New Rect((rect.X - Translate.X) / _zoom, (rect.Y - Translate.Y) / _zoom, rect.Width / _zoom, rect.Height / _zoom)
    End Function

    Private Sub SetZoom(zoom As Double)
        _zoom = Math.Max(0.1, Math.Min(8, zoom))
        ' At 1 the identity is used instead of a scale transform.
        LayoutTransform = If(_zoom = 1, Transform.Identity, New ScaleTransform(_zoom, _zoom))
    End Sub

    Public Sub ZoomIn() Implements IDrawingPaper.ZoomIn
        ' Each step multiplies by 1.25: 1, 1.25, 1.5625; ZoomOut divides by it.
        SetZoom(_zoom * 1.25)
    End Sub

    Public Sub ZoomOut() Implements IDrawingPaper.ZoomOut
        SetZoom(_zoom / 1.25)
    End Sub

    Public Sub Zoom100() Implements IDrawingPaper.Zoom100
        SetZoom(1)
    End Sub

    Public Sub ZoomToFill() Implements IDrawingPaper.ZoomToFill
        FitToBoard(True)
    End Sub

    Public Sub ZoomToFit() Implements IDrawingPaper.ZoomToFit
        FitToBoard(False)
    End Sub

    Private Sub FitToBoard(fill As Boolean)
        ' Nothing is done before the board is laid out.
        If _board.ActualWidth <= 0 OrElse _board.ActualHeight <= 0 Then Return
        Translate.X = 0
        Translate.Y = 0
        Dim across As Double = _board.ActualWidth / Width, down As Double = _board.ActualHeight / Height
        ' Example: board 1200 by 600, page 1000 by 1000: across 1.2, down 0.6; fill takes 1.2 and
        ' covers the board, fit takes 0.6 and shows the whole page.
        SetZoom(If(fill, Math.Max(across, down), Math.Min(across, down)))
    End Sub

    ''' <summary>Marks the page as spanning both screens or one; it is widened to the board once the board has its new size.</summary>
    Friend Sub SetDualScreen(dualScreen As Boolean)
        _DualScreenMode = dualScreen
        ' Loaded priority runs after layout, so the board's sizes are the new ones; the page only
        ' grows.
        Dispatcher.BeginInvoke(New Action(Sub()
                                              If _board.ActualWidth > Width Then Width = _board.ActualWidth
                                              If _board.ActualHeight > Height Then Height = _board.ActualHeight
                                          End Sub), DispatcherPriority.Loaded)
    End Sub

    ''' <summary>The page, background and content, at its own size and 96 DPI.</summary>
    Friend Function Render() As BitmapSource
        ' A page outside any visual tree has no layout, so it is measured and arranged at its own
        ' size first.
        If VisualTreeHelper.GetParent(Me) Is Nothing Then
            Measure(New Size(Width, Height))
            Arrange(New Rect(0, 0, Width, Height))
        End If
        Dim page As New Rect(0, 0, Width, Height)
        Dim visual As New DrawingVisual()
        Using dc = visual.RenderOpen()
            If Background IsNot Nothing Then dc.DrawRectangle(Background, Nothing, page)
            ' The absolute viewbox draws the canvas's page area at 1:1, with nothing beyond the
            ' page.
            dc.DrawRectangle(New VisualBrush(Ink) With {.ViewboxUnits = BrushMappingMode.Absolute, .Viewbox = page}, Nothing, page)
        End Using
        Return ToBitmap(visual, page.Size)
    End Function

    ''' <summary>Some strokes and elements of the page alone, on a transparent ground, in the area of the page given.</summary>
    Friend Function RenderItems(strokes As StrokeCollection, elements As IEnumerable(Of UIElement), area As Rect) As BitmapSource
        Dim visual As New DrawingVisual()
        Using dc = visual.RenderOpen()
            ' The area's top left becomes the bitmap's origin.
            dc.PushTransform(New TranslateTransform(-area.X, -area.Y))
            For Each el In Ink.Children.Cast(Of UIElement)().Where(Function(c) elements.Contains(c))
                Dim box = BoxOf(el)
                Dim place As Matrix = Matrix.Identity
                ' Each element is drawn at its box with its render transform applied about its
                ' centre, as ApplyLook sets it.
                place.Translate(-box.Width / 2, -box.Height / 2)
                place.Append(el.RenderTransform.Value)
                place.Translate(box.X + box.Width / 2, box.Y + box.Height / 2)
                dc.PushTransform(New MatrixTransform(place))
                dc.DrawRectangle(New VisualBrush(el) With {.ViewboxUnits = BrushMappingMode.Absolute, .Viewbox = New Rect(box.Size)}, Nothing, New Rect(box.Size))
                dc.Pop()
            Next
            ' Strokes are drawn after the elements, so they lie above them.
            strokes.Draw(dc)
        End Using
        Return ToBitmap(visual, area.Size)
    End Function

    Private Shared Function ToBitmap(visual As Visual, size As Size) As BitmapSource
        ' Sizes are rounded up to whole pixels, at least 1: 100.2 by 0 gives 101 by 1.
        Dim bitmap As New RenderTargetBitmap(Math.Max(1, CInt(Math.Ceiling(size.Width))), Math.Max(1, CInt(Math.Ceiling(size.Height))), 96, 96, PixelFormats.Pbgra32)
        bitmap.Render(visual)
        bitmap.Freeze()
        Return bitmap
    End Function

    Public Function ToBitmapByteArray(extension As String) As Byte() Implements IDrawingPaper.ToBitmapByteArray
        ' The rendered page is encoded by the ToBytes extension for the extension given.
        Return Render().ToBytes(extension)
    End Function

#End Region
End Class
End Namespace
