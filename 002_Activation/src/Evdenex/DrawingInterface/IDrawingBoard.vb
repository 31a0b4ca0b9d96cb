Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media

Namespace Global.Evdenex.DrawingInterface
''' <summary>
''' The whiteboard: its pages and the tool, colours and eraser that new ink is drawn with. Every
''' property raises PropertyChanged under its own name when it changes.
''' </summary>
Partial Public Interface IDrawingBoard
    Inherits INotifyPropertyChanged

    ReadOnly Property DrawingPapers As IDrawingPapers
    ''' <summary>Setting a tool keeps the one it replaces in PrevTool.</summary>
    Property CurrentTool As ToolType
    ReadOnly Property PrevTool As ToolType
    ''' <summary>Colour of ink and shape outlines; also given to the selected ink.</summary>
    Property StrokeColor As Color
    Property FillColor As Color
    ''' <summary>Colour of ink written with a contact no larger than FinePenSize, while IsFinePenEnabled.</summary>
    Property FinePenColor As Color
    Property IsFinePenEnabled As Boolean
    Property FinePenSize As Size
    Property StrokeThickness As Double
    ''' <summary>Dash pattern of shape outlines; empty for a solid line.</summary>
    Property StrokeStyle As DoubleCollection
    ''' <summary>Opacity (0 to 1) of new ink; also given to the selected ink.</summary>
    Property ElementOpacity As Double
    ''' <summary>True while a colour or opacity is only being previewed, not yet chosen.</summary>
    Property IsPreviewState As Boolean
    Property EraseSize As Size
    Property EraseShape As EnumEraseShape
    ''' <summary>Setting the eraser mode switches the board to the eraser.</summary>
    Property CurrentEraserMode As EraserMode
    Property SelectionLasso As LassoType
    ''' <summary>The background of pages added without one.</summary>
    Property DefaultBackground As PaperBackground
    ''' <summary>The folder that a leading "$" in an image path stands for.</summary>
    Property LinkingFilesCacheFolder As String
End Interface
End Namespace
