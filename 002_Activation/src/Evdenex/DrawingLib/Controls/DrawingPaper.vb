Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Evdenex.DrawingInterface

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' A page: its background, painted by BG, under an ink canvas that holds the page's strokes and
''' elements. Translate pans the page within the board.
''' </summary>
Partial Public Class DrawingPaper
    Inherits Grid
    Implements IDrawingPaper

    Private ReadOnly _board As DrawingBoard
    Private _bg As PaperBackground

    Friend ReadOnly Property Ink As New InkAnalysisInkCanvas() With {.Background = Brushes.Transparent}
    Friend Property PaperIndex As Integer

    Friend Sub New(board As DrawingBoard, width As Double, height As Double, bg As PaperBackground, margin As Thickness, dualScreen As Boolean)
        _board = board
        Me.Width = width
        Me.Height = height
        Me.Margin = margin
        _DualScreenMode = dualScreen
        HorizontalAlignment = HorizontalAlignment.Left
        VerticalAlignment = VerticalAlignment.Top
        ClipToBounds = True
        RenderTransform = Translate
        Children.Add(Ink)
        AddHandler Ink.StrokeCollected, AddressOf board.OnStrokeCollected
        Me.BG = bg
        ' Laid out at once, so that a page that is not shown still paints in a VisualBrush.
        Measure(New Size(width, height))
        Arrange(New Rect(0, 0, width, height))
        InitContent()
    End Sub

    Public ReadOnly Property Index As Integer Implements IDrawingPaper.Index
        Get
            Return PaperIndex
        End Get
    End Property

    Public ReadOnly Property DualScreenMode As Boolean Implements IDrawingPaper.DualScreenMode

    Public ReadOnly Property Translate As New TranslateTransform() Implements IDrawingPaper.Translate

    Public ReadOnly Property OffsetFromViewport As Vector Implements IDrawingPaper.OffsetFromViewport
        Get
            Return New Vector(-Translate.X, -Translate.Y)
        End Get
    End Property

    Public ReadOnly Property CountElements As Integer Implements IDrawingPaper.CountElements
        Get
            Return Ink.Strokes.Count + Ink.Children.Count
        End Get
    End Property

    ''' <summary>Nothing pins a utility to a page of this board.</summary>
    Public ReadOnly Property PinnedToolCount As Integer Implements IDrawingPaper.PinnedToolCount
        Get
            Return 0
        End Get
    End Property

    Public Property BG As PaperBackground Implements IDrawingPaper.BG
        Get
            Return _bg
        End Get
        Set(value As PaperBackground)
            _bg = If(value, New PaperBackground())
            Dim brush As Brush = If(_bg.IsImage(), CreateImageBrush(_bg), Nothing)
            If brush Is Nothing Then
                Dim c As Color = Colors.White
                Try
                    c = CType(ColorConverter.ConvertFromString(_bg.ColorString), Color)
                Catch
                End Try
                brush = New SolidColorBrush(c)
            End If
            brush.Opacity = _bg.Opacity
            Background = brush
            ' A change of background is an undo step of its own.
            Commit()
        End Set
    End Property

    ''' <summary>
    ''' The image of an image background, placed by its PicturePosition; Nothing when it can't be read.
    ''' </summary>
    Private Function CreateImageBrush(bg As PaperBackground) As Brush
        Try
            Dim image As New BitmapImage()
            image.BeginInit()
            image.CacheOption = BitmapCacheOption.OnLoad
            If Not String.IsNullOrEmpty(bg.ImageBase64String) Then
                image.StreamSource = New MemoryStream(Convert.FromBase64String(bg.ImageBase64String))
            Else
                Dim path As String = bg.ImageURIString
                If path.StartsWith("$") Then
                    path = _board.LinkingFilesCacheFolder & path.Substring(1)
                End If
                image.UriSource = New Uri(path, UriKind.RelativeOrAbsolute)
            End If
            image.EndInit()
            image.Freeze()
            Dim brush As New ImageBrush(image)
            Select Case If(bg.Type = BgType.PictureTile, PicturePositionEnum.Tile, bg.PicturePosition)
                Case PicturePositionEnum.Tile
                    ' Tiles at the image's own size, from the top left corner.
                    brush.TileMode = TileMode.Tile
                    brush.ViewportUnits = BrushMappingMode.Absolute
                    brush.Viewport = New Rect(0, 0, image.Width, image.Height)
                Case PicturePositionEnum.Center
                    brush.Stretch = Stretch.None
                Case PicturePositionEnum.Uniform, PicturePositionEnum.Contain
                    brush.Stretch = Stretch.Uniform
                Case PicturePositionEnum.UniformToFill, PicturePositionEnum.Fill
                    brush.Stretch = Stretch.UniformToFill
                Case Else
                    brush.Stretch = Stretch.Fill
            End Select
            Return brush
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Removes the page's ink and elements.
    ''' </summary>
    Friend Sub Clear()
        Ink.Strokes.Clear()
        Ink.Children.Clear()
    End Sub
End Class
End Namespace
