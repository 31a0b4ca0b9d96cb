Imports System.IO
Imports System.Windows
Imports System.Windows.Ink
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' Ink painted with a picture (TextureBrush) or with a XAML drawing (PersonalPen, a .xaml file), tiled along the
''' stroke. The file's path is kept in the stroke's property data, so that it goes with the ink into a file.
''' </summary>
Friend Class BrushStroke
    Inherits Stroke

    Friend Shared ReadOnly BrushKey As New Guid("6f1d2c9e-4b7a-4c1e-9a53-2f8e0d7b1a03")
    Private ReadOnly _brush As Brush

    Friend Sub New(points As StylusPointCollection, attributes As DrawingAttributes, source As String)
        MyBase.New(points, attributes)
        AddPropertyData(BrushKey, source)
        _brush = CreateBrush(source)
    End Sub

    ''' <summary>A stroke read from a file: a BrushStroke again when it was one.</summary>
    Friend Shared Function Wrap(s As Stroke) As Stroke
        If Not s.ContainsPropertyData(BrushKey) Then Return s
        Dim result As New BrushStroke(s.StylusPoints, s.DrawingAttributes, CStr(s.GetPropertyData(BrushKey)))
        For Each id In s.GetPropertyDataIds().Where(Function(k) k <> BrushKey)
            result.AddPropertyData(id, s.GetPropertyData(id))
        Next
        Return result
    End Function

    ''' <summary>Nothing when the file can't be read; the stroke is then drawn as plain ink.</summary>
    Private Shared Function CreateBrush(source As String) As Brush
        Try
            Dim brush As TileBrush
            Dim tile As Size
            If source.EndsWith(".xaml", StringComparison.OrdinalIgnoreCase) Then
                Using stream = File.OpenRead(source)
                    brush = New VisualBrush(CType(XamlReader.Load(stream), Visual))
                End Using
                tile = New Size(32, 32)
            Else
                Dim image = DrawingPaper.LoadBitmap(source)
                If image Is Nothing Then Return Nothing
                brush = New ImageBrush(image)
                tile = New Size(image.Width, image.Height)
            End If
            brush.TileMode = TileMode.Tile
            brush.ViewportUnits = BrushMappingMode.Absolute
            brush.Viewport = New Rect(tile)
            Return brush
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is XamlParseException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is ArgumentException
            Return Nothing
        End Try
    End Function

    Protected Overrides Sub DrawCore(drawingContext As DrawingContext, drawingAttributes As DrawingAttributes)
        If _brush Is Nothing Then
            MyBase.DrawCore(drawingContext, drawingAttributes)
        Else
            drawingContext.DrawGeometry(_brush, Nothing, GetGeometry(drawingAttributes))
        End If
    End Sub
End Class
End Namespace
