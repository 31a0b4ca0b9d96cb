Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Evdenex.DrawingInterface

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' The whiteboard: shows its current page and sets up the page's ink canvas for the current tool.
''' Pen types write ink in StrokeColor, StrokeThickness and ElementOpacity (the highlighter as
''' highlighter ink); the erasers erase by point in EraseSize and EraseShape, or whole strokes in
''' the Object eraser mode; Select selects with a freeform lasso, or with a rectangle dragged
''' outside the selection; the shape tools (Rectangle to RegularPolygon) write a stroke that becomes
''' their shape; Fill fills the shape that is pressed with FillColor, ColorPot with StrokeColor;
''' ColorSuck takes the colour on the screen under the press as StrokeColor. Other tools (Stamp
''' among them) write nothing.
''' </summary>
Partial Public Class DrawingBoard
    Inherits Grid
    Implements IDrawingBoard

    ''' <summary>
    ''' Raised through Raise, and through SetField only when a value really changed; a change of
    ''' CurrentTool also raises PrevTool after its own notice.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Created in the constructor with this board; the board listens to its PropertyChanged to
    ''' follow the current page.
    ''' </summary>
    Private ReadOnly _papers As DrawingPaperCollection
    ''' <summary>
    ''' Holds the page being shown; clipping keeps a page larger than the board, or zoomed, inside
    ''' the board's area.
    ''' </summary>
    Private ReadOnly _host As New Border() With {.ClipToBounds = True}
    ''' <summary>
    ''' Added after _host, so it lies above the page; because it ignores hit testing, the dashed
    ''' rectangle never takes the presses that draw it.
    ''' </summary>
    Private ReadOnly _overlay As New Canvas() With {.IsHitTestVisible = False}
    ''' <summary>
    ''' The dashed rectangle of the rectangle lasso; it is collapsed except while a drag is in
    ''' progress.
    ''' </summary>
    Private ReadOnly _lassoRect As New Rectangle() With {.Stroke = Brushes.DimGray, .StrokeThickness = 1, .StrokeDashArray = New DoubleCollection({4, 2}), .Visibility = Visibility.Collapsed}
    ''' <summary>
    ''' The drag's start in overlay coordinates; having a value is what tells the move and up
    ''' handlers that a rectangle lasso is in progress.
    ''' </summary>
    Private _lassoStart As Point?
    ' Set when the last contact was small enough for the fine pen.
    Private _finePenContact As Boolean

    Private _currentTool As ToolType = ToolType.Brush
    ''' <summary>
    ''' Starts as Brush like CurrentTool, so before the first change PrevTool equals CurrentTool.
    ''' </summary>
    Private _prevTool As ToolType = ToolType.Brush
    Private _strokeColor As Color = Colors.Blue
    Private _fillColor As Color = Colors.Blue
    Private _finePenColor As Color = Colors.Red
    Private _isFinePenEnabled As Boolean
    Private _finePenSize As Size
    Private _strokeThickness As Double = 3
    ''' <summary>
    ''' An empty dash collection gives solid outlines.
    ''' </summary>
    Private _strokeStyle As New DoubleCollection()
    Private _elementOpacity As Double = 1
    Private _isPreviewState As Boolean
    ''' <summary>
    ''' ApplyTool raises each side to at least 1 before making the eraser shape.
    ''' </summary>
    Private _eraseSize As New Size(30, 30)
    Private _eraseShape As EnumEraseShape = EnumEraseShape.Elipse
    Private _eraserMode As EraserMode = EraserMode.None
    Private _selectionLasso As LassoType = LassoType.Freeform
    Private _defaultBackground As New PaperBackground()
    Private _linkingFilesCacheFolder As String = String.Empty

    Public Sub New()
        _papers = New DrawingPaperCollection(Me)
        ' A transparent background, rather than none, makes the empty parts of the grid
        ' hit-testable, so presses there reach the preview handlers below.
        Background = Brushes.Transparent
        ' The page host goes in before the overlay, so the overlay is drawn on top of the page.
        Children.Add(_host)
        _overlay.Children.Add(_lassoRect)
        Children.Add(_overlay)
        AddHandler _papers.PropertyChanged, AddressOf OnPapersPropertyChanged
        InitElements()
    End Sub

#Region "Properties"

    Public ReadOnly Property DrawingPapers As IDrawingPapers Implements IDrawingBoard.DrawingPapers
        Get
            Return _papers
        End Get
    End Property

    Public Property CurrentTool As ToolType Implements IDrawingBoard.CurrentTool
        Get
            Return _currentTool
        End Get
        Set(value As ToolType)
            ' Returning early on the same tool keeps PrevTool from being overwritten with the
            ' current tool.
            If value = _currentTool Then Return
            ' Saved before SetField because SetField runs ApplyTool and raises CurrentTool;
            ' listeners of CurrentTool already find the new PrevTool.
            _prevTool = _currentTool
            SetField(_currentTool, value, NameOf(CurrentTool))
            Raise(NameOf(PrevTool))
        End Set
    End Property

    Public ReadOnly Property PrevTool As ToolType Implements IDrawingBoard.PrevTool
        Get
            Return _prevTool
        End Get
    End Property

    Public Property StrokeColor As Color Implements IDrawingBoard.StrokeColor
        Get
            Return _strokeColor
        End Get
        Set(value As Color)
            ' ColorSelection runs only on a real change, giving the selected strokes the new
            ' colour; SetField has already re-applied the tool.
            If SetField(_strokeColor, value, NameOf(StrokeColor)) Then ColorSelection()
        End Set
    End Property

    Public Property FillColor As Color Implements IDrawingBoard.FillColor
        Get
            Return _fillColor
        End Get
        Set(value As Color)
            SetField(_fillColor, value, NameOf(FillColor))
        End Set
    End Property

    Public Property FinePenColor As Color Implements IDrawingBoard.FinePenColor
        Get
            Return _finePenColor
        End Get
        Set(value As Color)
            SetField(_finePenColor, value, NameOf(FinePenColor))
        End Set
    End Property

    Public Property IsFinePenEnabled As Boolean Implements IDrawingBoard.IsFinePenEnabled
        Get
            Return _isFinePenEnabled
        End Get
        Set(value As Boolean)
            SetField(_isFinePenEnabled, value, NameOf(IsFinePenEnabled))
        End Set
    End Property

    Public Property FinePenSize As Size Implements IDrawingBoard.FinePenSize
        Get
            Return _finePenSize
        End Get
        Set(value As Size)
            SetField(_finePenSize, value, NameOf(FinePenSize))
        End Set
    End Property

    Public Property StrokeThickness As Double Implements IDrawingBoard.StrokeThickness
        Get
            Return _strokeThickness
        End Get
        Set(value As Double)
            SetField(_strokeThickness, value, NameOf(StrokeThickness))
        End Set
    End Property

    Public Property StrokeStyle As DoubleCollection Implements IDrawingBoard.StrokeStyle
        Get
            Return _strokeStyle
        End Get
        Set(value As DoubleCollection)
            SetField(_strokeStyle, value, NameOf(StrokeStyle))
        End Set
    End Property

    Public Property ElementOpacity As Double Implements IDrawingBoard.ElementOpacity
        Get
            Return _elementOpacity
        End Get
        Set(value As Double)
            ' Clamped to 0..1 before comparing: 1.5 stores 1 and -0.2 stores 0; a clamped value
            ' equal to the stored one raises nothing.
            If SetField(_elementOpacity, Math.Max(0, Math.Min(1, value)), NameOf(ElementOpacity)) Then ColorSelection()
        End Set
    End Property

    Public Property IsPreviewState As Boolean Implements IDrawingBoard.IsPreviewState
        Get
            Return _isPreviewState
        End Get
        Set(value As Boolean)
            SetField(_isPreviewState, value, NameOf(IsPreviewState))
        End Set
    End Property

    Public Property EraseSize As Size Implements IDrawingBoard.EraseSize
        Get
            Return _eraseSize
        End Get
        Set(value As Size)
            SetField(_eraseSize, value, NameOf(EraseSize))
        End Set
    End Property

    Public Property EraseShape As EnumEraseShape Implements IDrawingBoard.EraseShape
        Get
            Return _eraseShape
        End Get
        Set(value As EnumEraseShape)
            SetField(_eraseShape, value, NameOf(EraseShape))
        End Set
    End Property

    Public Property CurrentEraserMode As EraserMode Implements IDrawingBoard.CurrentEraserMode
        Get
            Return _eraserMode
        End Get
        Set(value As EraserMode)
            SetField(_eraserMode, value, NameOf(CurrentEraserMode))
            ' Choosing any eraser mode also switches to the Eraser tool; when Eraser is already
            ' current the setter returns at once, and the ApplyTool run by SetField has already
            ' applied the mode.
            CurrentTool = ToolType.Eraser
        End Set
    End Property

    Public Property SelectionLasso As LassoType Implements IDrawingBoard.SelectionLasso
        Get
            Return _selectionLasso
        End Get
        Set(value As LassoType)
            SetField(_selectionLasso, value, NameOf(SelectionLasso))
        End Set
    End Property

    Public Property DefaultBackground As PaperBackground Implements IDrawingBoard.DefaultBackground
        Get
            Return _defaultBackground
        End Get
        Set(value As PaperBackground)
            SetField(_defaultBackground, value, NameOf(DefaultBackground))
        End Set
    End Property

    Public Property LinkingFilesCacheFolder As String Implements IDrawingBoard.LinkingFilesCacheFolder
        Get
            Return _linkingFilesCacheFolder
        End Get
        Set(value As String)
            SetField(_linkingFilesCacheFolder, value, NameOf(LinkingFilesCacheFolder))
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Stores a changed value, sets the current page up again and raises PropertyChanged; returns
    ''' whether the value changed.
    ''' </summary>
    Private Function SetField(Of T)(ByRef field As T, value As T, name As String) As Boolean
        ' An unchanged value returns False before ApplyTool, so setting a property to its current
        ' value does no work and raises nothing.
        If EqualityComparer(Of T).Default.Equals(field, value) Then Return False
        field = value
        ' ApplyTool runs on every change, even of values it does not read, and before
        ' PropertyChanged, so listeners find the canvas already set up.
        ApplyTool()
        Raise(name)
        Return True
    End Function

    Private Sub Raise(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private Function CurrentDrawingPaper() As DrawingPaper
        ' Nothing when no page is current; the cast assumes each page of the collection is a
        ' DrawingPaper.
        Return CType(_papers.CurrentPaper, DrawingPaper)
    End Function

    ''' <summary>
    ''' The size of a page added without one: the board's, else the current page's, else the
    ''' primary screen's.
    ''' </summary>
    Friend Function PaperSize() As Size
        ' Before the first layout ActualWidth is 0, so a page added then takes the current page's
        ' size, or with no page the primary screen's.
        If ActualWidth > 0 AndAlso ActualHeight > 0 Then Return New Size(ActualWidth, ActualHeight)
        Dim paper = CurrentDrawingPaper()
        If paper IsNot Nothing Then Return New Size(paper.Width, paper.Height)
        Return New Size(SystemParameters.PrimaryScreenWidth, SystemParameters.PrimaryScreenHeight)
    End Function

    Private Sub OnPapersPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Only changes of CurrentPaper matter here; other property changes of the collection are
        ' ignored.
        If e.PropertyName <> NameOf(IDrawingPapers.CurrentPaper) Then Return
        Dim paper = CurrentDrawingPaper()
        ' While no page is current (pages being picked) the page shown stays, unless it was removed.
        If paper IsNot Nothing OrElse Not _papers.Cast(Of Object)().Contains(_host.Child) Then
            _host.Child = paper
            ' ApplyTool gives the newly shown page's canvas the board's current tool, colours and
            ' eraser.
            ApplyTool()
        End If
    End Sub

    Private Function WithOpacity(c As Color) As Color
        ' Only alpha is scaled: alpha 255 at opacity 0.5 gives Math.Round(127.5) = 128 (rounding
        ' to even); the colour channels stay as they are.
        Return Color.FromArgb(CByte(Math.Round(c.A * _elementOpacity)), c.R, c.G, c.B)
    End Function

    ''' <summary>
    ''' Sets the current page's ink canvas up for the current tool.
    ''' </summary>
    Friend Sub ApplyTool()
        Dim paper = CurrentDrawingPaper()
        ' With no current page nothing is set; the next page change calls ApplyTool again.
        If paper Is Nothing Then Return
        Dim ink As InkCanvas = paper.Ink
        ' Width and height are kept at least 0.5, so a zero or negative thickness still draws;
        ' FitToCurve smooths the collected stroke.
        Dim attributes As New DrawingAttributes() With {.Color = WithOpacity(_strokeColor), .Width = Math.Max(0.5, _strokeThickness), .Height = Math.Max(0.5, _strokeThickness), .FitToCurve = True}
        Dim eraseWidth As Double = Math.Max(1, _eraseSize.Width)
        Dim eraseHeight As Double = Math.Max(1, _eraseSize.Height)
        Select Case _currentTool
            ' The ranges follow the ToolType declaration order, so every tool declared between the
            ' named ends writes ink; the shape tools are among them because they draw a stroke
            ' that becomes their shape.
            Case ToolType.Pen, ToolType.Brush To ToolType.PersonalPen, ToolType.InkAnalysis To ToolType.Stroke, ToolType.Rectangle To ToolType.RegularPolygon
                If _currentTool = ToolType.HighLighter Then
                    attributes.IsHighlighter = True
                    attributes.StylusTip = StylusTip.Rectangle
                    ' The highlighter nib is three times as wide as it is high: thickness 3 gives
                    ' 9 by 3.
                    attributes.Width = attributes.Height * 3
                ElseIf _currentTool = ToolType.BallopoinPen Then
                    ' Ballpoint lines keep one width whatever the pressure.
                    attributes.IgnorePressure = True
                End If
                ink.DefaultDrawingAttributes = attributes
                ink.EditingMode = InkCanvasEditingMode.Ink
            Case ToolType.Eraser
                If _eraserMode = EraserMode.Object Then
                    ' Whole strokes touched are removed; EraseShape and EraseSize play no part
                    ' here.
                    ink.EditingMode = InkCanvasEditingMode.EraseByStroke
                Else
                    ' The cast gives both branches of If the common StylusShape type.
                    ink.EraserShape = If(_eraseShape = EnumEraseShape.Rectangle, CType(New RectangleStylusShape(eraseWidth, eraseHeight), StylusShape), New EllipseStylusShape(eraseWidth, eraseHeight))
                    ink.EditingMode = InkCanvasEditingMode.EraseByPoint
                End If
            Case ToolType.RoundEraser
                ink.EraserShape = New EllipseStylusShape(eraseWidth, eraseHeight)
                ink.EditingMode = InkCanvasEditingMode.EraseByPoint
            Case ToolType.DetailEraser
                ' Erases a line as thin as the ink.
                ink.EraserShape = New EllipseStylusShape(attributes.Width, attributes.Height)
                ink.EditingMode = InkCanvasEditingMode.EraseByPoint
            Case ToolType.Select
                ink.EditingMode = InkCanvasEditingMode.Select
            Case Else
                ' The remaining tools leave the canvas inert, so the press handlers for Fill,
                ' ColorPot, ColorSuck, Stamp and Text act without ink being drawn.
                ink.EditingMode = InkCanvasEditingMode.None
        End Select
        ApplyCursor(ink)
    End Sub

    ''' <summary>
    ''' Gives the selected ink of the current page the stroke colour and element opacity.
    ''' </summary>
    Private Sub ColorSelection()
        Dim paper = CurrentDrawingPaper()
        If paper Is Nothing Then Return
        ' Only the colour changes; thickness and other attributes of the selected strokes are
        ' kept.
        For Each s As Stroke In paper.Ink.GetSelectedStrokes()
            s.DrawingAttributes.Color = WithOpacity(_strokeColor)
        Next
    End Sub

    ''' <summary>
    ''' The shape that the current shape tool makes of a stroke (ShapeOutline), in the stroke colour, thickness, style
    ''' and opacity, drawn from the top left corner of box, its place on the page.
    ''' </summary>
    Private Function ShapeOf(stroke As Stroke, ByRef box As Rect) As Shape
        ' ShapeOutline.PointsOf turns the stroke's points into the current tool's outline points;
        ' the code below reads at least one of them, two for Line and three for CircleQuarant.
        Dim points = ShapeOutline.PointsOf(_currentTool, stroke.StylusPoints.Select(Function(p) p.ToPoint()).ToList())
        ' Starting from the first point's zero-sized rect and uniting it with each point gives the
        ' tightest box around the outline.
        box = New Rect(points(0), points(0))
        For Each p In points
            box.Union(p)
        Next
        ' Example: outline points (10,20) and (50,80) give box (10,20,40,60) and local points
        ' (0,0) and (40,60).
        Dim at As Vector = box.TopLeft - New Point()
        Dim local = points.Select(Function(p) p - at).ToList()
        Dim shape As Shape
        Select Case _currentTool
            Case ToolType.Line
                shape = New Line With {.X1 = local(0).X, .Y1 = local(0).Y, .X2 = local(1).X, .Y2 = local(1).Y}
            Case ToolType.Bezier
                Dim curve As New PathFigure With {.StartPoint = local(0)}
                ' The points after the first are taken in pairs, a control point then an end
                ' point, one pair for each quadratic curve.
                curve.Segments.Add(New PolyQuadraticBezierSegment(local.Skip(1), True))
                shape = New Path With {.Data = New PathGeometry({curve})}
            Case ToolType.CircleQuarant
                ' The radius is the distance from the first point to the second, and the sector
                ' closes back to the first point, so the first point acts as the centre.
                Dim radius As Double = (local(1) - local(0)).Length
                Dim sector As New PathFigure With {.StartPoint = local(0), .IsClosed = True}
                sector.Segments.Add(New LineSegment(local(1), True))
                sector.Segments.Add(New ArcSegment(local(2), New Size(radius, radius), 0, False, SweepDirection.Clockwise, True))
                shape = New Path With {.Data = New PathGeometry({sector})}
            Case ToolType.Triangle, ToolType.RegularPolygon
                shape = New Polygon With {.Points = New PointCollection(local)}
            Case ToolType.Ellipse, ToolType.Circle
                ' Ellipse and Rectangle carry no geometry of their own; only box gives their
                ' extent.
                shape = New Ellipse()
            Case Else
                shape = New Rectangle()
        End Select
        Return Outlined(shape)
    End Function

    ''' <summary>The shape in the stroke colour, thickness and dash style; the see-through rectangle is filled with it.</summary>
    Private Function Outlined(shape As Shape) As Shape
        ' The outline's alpha is scaled by ElementOpacity, as ink is.
        shape.Stroke = New SolidColorBrush(WithOpacity(_strokeColor))
        shape.StrokeThickness = _strokeThickness
        shape.StrokeDashArray = _strokeStyle
        ' The fill shares the outline's brush, so the inside takes the same colour and opacity.
        If _currentTool = ToolType.RectangleOpacity Then shape.Fill = shape.Stroke
        Return shape
    End Function

#Region "Input"

    Friend Sub OnStrokeCollected(sender As Object, e As InkCanvasStrokeCollectedEventArgs)
        ' _finePenContact is set in OnPreviewTouchDown; the stroke keeps its width and takes
        ' FinePenColor instead of the stroke colour.
        If _finePenContact Then
            e.Stroke.DrawingAttributes.Color = WithOpacity(_finePenColor)
        End If
    End Sub

    Protected Overrides Sub OnPreviewTouchDown(e As TouchEventArgs)
        MyBase.OnPreviewTouchDown(e)
        Dim contact As Size = e.GetTouchPoint(Nothing).Size
        ' The fine pen needs it enabled, the Brush tool and a touch contact that fits FinePenSize
        ' on both axes: with 10 by 10, a 6 by 8 contact counts and a 12 by 8 one does not.
        _finePenContact = _isFinePenEnabled AndAlso _currentTool = ToolType.Brush AndAlso contact.Width <= _finePenSize.Width AndAlso contact.Height <= _finePenSize.Height
    End Sub

    Protected Overrides Sub OnPreviewStylusDown(e As StylusDownEventArgs)
        MyBase.OnPreviewStylusDown(e)
        ' A stylus press is never a fine pen contact.
        _finePenContact = False
        If BeginRectangleLasso(e.GetPosition(_overlay)) Then
            ' Capture keeps the moves and the up coming to the board when the drag leaves it;
            ' marking the press handled keeps the canvas from acting on it too.
            e.StylusDevice.Capture(Me)
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnPreviewStylusMove(e As StylusEventArgs)
        MyBase.OnPreviewStylusMove(e)
        If _lassoStart.HasValue Then
            DrawRectangleLasso(e.GetPosition(_overlay))
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnPreviewStylusUp(e As StylusEventArgs)
        MyBase.OnPreviewStylusUp(e)
        If _lassoStart.HasValue Then
            EndRectangleLasso(e.GetPosition(_overlay))
            e.StylusDevice.Capture(Nothing)
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnPreviewMouseLeftButtonDown(e As MouseButtonEventArgs)
        MyBase.OnPreviewMouseLeftButtonDown(e)
        ' Only a Shape under the press is filled: Fill uses FillColor and ColorPot the stroke
        ' colour, both with ElementOpacity; Commit makes the fill an undo step.
        If (_currentTool = ToolType.Fill OrElse _currentTool = ToolType.ColorPot) AndAlso TypeOf e.OriginalSource Is Shape Then
            CType(e.OriginalSource, Shape).Fill = New SolidColorBrush(WithOpacity(If(_currentTool = ToolType.Fill, _fillColor, _strokeColor)))
            CurrentDrawingPaper()?.Commit()
        ElseIf _currentTool = ToolType.ColorSuck Then
            ' The press is converted to screen pixels and one pixel is copied from the screen, so
            ' what is read is whatever is shown there.
            Dim at As Point = PointToScreen(e.GetPosition(Me))
            Using pixel = Evdenex.Ex.ScreenShot.CopyScreen(CInt(at.X), CInt(at.Y), 1, 1)
                Dim c = pixel.GetPixel(0, 0)
                ' FromRgb drops the pixel's alpha; assigning StrokeColor also recolours the
                ' selection and re-applies the tool.
                StrokeColor = Color.FromRgb(c.R, c.G, c.B)
            End Using
        End If
        ' Mouse events that come from a stylus were taken care of as stylus events.
        If e.StylusDevice IsNot Nothing Then Return
        _finePenContact = False
        If BeginRectangleLasso(e.GetPosition(_overlay)) Then
            ' Mouse capture plays the part that stylus capture plays in the stylus handlers.
            CaptureMouse()
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnPreviewMouseMove(e As MouseEventArgs)
        MyBase.OnPreviewMouseMove(e)
        ' Mouse moves promoted from a stylus are skipped, since OnPreviewStylusMove has already
        ' handled them.
        If e.StylusDevice Is Nothing AndAlso _lassoStart.HasValue Then
            DrawRectangleLasso(e.GetPosition(_overlay))
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnPreviewMouseLeftButtonUp(e As MouseButtonEventArgs)
        MyBase.OnPreviewMouseLeftButtonUp(e)
        ' Mouse ups promoted from a stylus are left to OnPreviewStylusUp.
        If e.StylusDevice Is Nothing AndAlso _lassoStart.HasValue Then
            EndRectangleLasso(e.GetPosition(_overlay))
            ReleaseMouseCapture()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Starts a rectangle selection when the rectangle lasso is chosen and the press is outside
    ''' the current selection (a press on the selection moves or sizes it).
    ''' </summary>
    Private Function BeginRectangleLasso(p As Point) As Boolean
        Dim paper = CurrentDrawingPaper()
        ' Only the Select tool with the rectangle lasso starts one; the freeform lasso stays with
        ' the canvas's own Select mode.
        If paper Is Nothing OrElse _currentTool <> ToolType.Select OrElse _selectionLasso <> LassoType.Rectangle Then Return False
        Dim selection As Rect = paper.Ink.GetSelectionBounds()
        If Not selection.IsEmpty Then
            ' Inflating by 8 keeps presses on the handles just outside the selection for moving
            ' and sizing: bounds (100,100,50,50) become (92,92,66,66), so a press at (95,95)
            ' starts no lasso.
            selection.Inflate(8, 8)
            ' Selection bounds are in canvas coordinates, so the overlay point is translated
            ' first.
            If selection.Contains(_overlay.TranslatePoint(p, paper.Ink)) Then Return False
        End If
        _lassoStart = p
        ' Drawing at once sizes the rectangle to zero at the press, so the previous drag's
        ' rectangle never shows.
        DrawRectangleLasso(p)
        ' A save hides the overlay (HideUI).
        _overlay.Visibility = Visibility.Visible
        _lassoRect.Visibility = Visibility.Visible
        Return True
    End Function

    Private Sub DrawRectangleLasso(p As Point)
        ' Rect(Point, Point) orders the corners, so dragging up or left still gives a positive
        ' width and height.
        Dim r As New Rect(_lassoStart.Value, p)
        Canvas.SetLeft(_lassoRect, r.X)
        Canvas.SetTop(_lassoRect, r.Y)
        _lassoRect.Width = r.Width
        _lassoRect.Height = r.Height
    End Sub

    ''' <summary>
    ''' Selects the strokes that lie mostly inside the dragged rectangle and the elements wholly
    ''' inside it.
    ''' </summary>
    Private Sub EndRectangleLasso(p As Point)
        Dim ink As InkCanvas = CurrentDrawingPaper().Ink
        ' Both corners are converted to canvas coordinates so the hit tests match the strokes and
        ' children.
        Dim r As New Rect(_overlay.TranslatePoint(_lassoStart.Value, ink), _overlay.TranslatePoint(p, ink))
        ' Cleared first, so later moves and ups no longer count as a lasso.
        _lassoStart = Nothing
        _lassoRect.Visibility = Visibility.Collapsed
        ' Each child's box is its top left in canvas coordinates with its render size; only boxes
        ' wholly inside r are taken.
        Dim elements = ink.Children.OfType(Of UIElement)().Where(Function(el) r.Contains(New Rect(el.TranslatePoint(New Point(), ink), el.RenderSize))).ToList()
        ' HitTest with 80 takes strokes with at least 80 percent of their length inside r; Select
        ' replaces the canvas's selection with these strokes and elements.
        ink.Select(ink.Strokes.HitTest(r, 80), elements)
    End Sub

#End Region
End Class
End Namespace
