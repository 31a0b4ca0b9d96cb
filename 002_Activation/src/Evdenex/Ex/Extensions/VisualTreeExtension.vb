Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media
Namespace Global.Evdenex.Ex.Extensions
Public Module VisualTreeExtension
    ''' <summary>
    ''' The nearest element of type T below parent in the visual tree, level by level; Nothing when there is none.
    ''' </summary>
    <Extension>
    Public Function FindChildOfType(Of T As DependencyObject)(parent As DependencyObject) As T
        Dim queue As New Queue(Of DependencyObject)
        queue.Enqueue(parent)
        While queue.Count > 0
            Dim current As DependencyObject = queue.Dequeue()
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(current) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(current, i)
                If TypeOf child Is T Then Return DirectCast(child, T)
                queue.Enqueue(child)
            Next
        End While
        Return Nothing
    End Function
End Module
End Namespace
