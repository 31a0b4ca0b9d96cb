Imports System.Windows.Controls

Namespace Global.Evdenex.DrawingLib.Controls
''' <summary>
''' The ink canvas of a page.
''' </summary>
Public Class InkAnalysisInkCanvas
    Inherits InkCanvas

    ''' <summary>
    ''' Whether ink analysis can run: the shape recogniser that analyses the strokes (IAExtender)
    ''' can be loaded.
    ''' </summary>
    Public Shared Function IsSupportInkAnalysis() As Boolean
        Try
            Return Type.GetType("IAExtender.SimpleShapeRecognition, IAExtender", False) IsNot Nothing
        Catch
            Return False
        End Try
    End Function
End Class
End Namespace
