Namespace Global.Evdenex.DrawingInterface
''' <summary>
''' The board's tools. The order is part of the contract: value 1 is the finger (pointer) tool, and
''' Brush through value 16 are the pen types that the toolbar shows on its pen button.
''' </summary>
Public Enum ToolType
    Pen
    Pointer
    Brush
    HighLighter
    PaintBrush
    BallopoinPen
    ChalkBrush
    WhiteBoardBrush
    AirPen
    LaserPen
    TextureBrush
    ShapeBrush
    PersonalPen
    Stamp
    InkAnalysis
    Icaros_GeoMagic
    Icaros_Lineament
    Stroke
    Eraser
    RoundEraser
    DetailEraser
    [Select]
    ''' <summary>The select tool under the name SetDrawingTool maps.</summary>
    Selector = [Select]
    Fill
    Rectangle
    RectangleOpacity
    Ellipse
    Circle
    CircleQuarant
    Line
    Bezier
    Triangle
    RegularPolygon
    Text
    Ruler
    Measurer
    Compass
    Protractor
    Wand
    ImageSnipper
    ColorSuck
    ColorPot
    Screenshot
    ColorFilterShot
    PasteFromClipboard
    TemporaryBoard
    Shuttle
    ToolType_Normal
    WebBrowser_Sidebar
End Enum

''' <summary>
''' Kinds of page background. Colour kinds paint ColorString; image kinds paint ImageURIString
''' (or ImageBase64String) placed by PicturePosition.
''' </summary>
Public Enum BgType
    SolidColor
    ''' <summary>The page-background picker's names for a colour and a picture: the toolbar's SolidColor and Image.</summary>
    Color = SolidColor
    SingleColor
    DarkColor
    Whiteboard
    NoBg
    None
    Normal
    ExtendNormalLine
    Image
    ImgUri
    ImgFile
    ''' <summary>The screen capture of the session; PageAddCommand points it at AppState.ScreenCaptureFile.</summary>
    ImageFileBase
    ''' <summary>The page that MainController2 adds over a fresh screen capture: the same kind.</summary>
    Automaric = ImageFileBase
    UserDefinedImage
    Picture = Image
    PictureTile
    Video
End Enum

''' <summary>
''' How an image background is placed. The values run from 0 without gaps, because the background
''' picker uses them as list indexes.
''' </summary>
Public Enum PicturePositionEnum
    Tile
    Center
    Fit
    Stretch
    Uniform
    Contain
    UniformToFill
    Fill
End Enum

Public Enum LassoType
    Freeform
    Rectangle
End Enum

''' <summary>None erases the ink under the eraser shape; Object erases whole strokes.</summary>
Public Enum EraserMode
    None
    [Object]
End Enum

Public Enum EnumEraseShape
    Elipse
    Rectangle
End Enum

''' <summary>
''' Receives one annotation element of a page: its place and size and the picture file made of it.
''' </summary>
Public Delegate Sub AnnotationToPPFCallback(pageIndex As Integer, itemIndex As Integer, itemCount As Integer, location As System.Windows.Point, width As Double, height As Double, imagePath As String)
End Namespace
