Imports System.Runtime.CompilerServices
Imports System.Windows
Namespace Global.Evdenex.Ex.Extensions
Public Module SizeExtension
    ''' <summary>
    ''' True when size fits within bounds: neither wider nor taller.
    ''' </summary>
    <Extension>
    Public Function [In](size As Size, bounds As Size) As Boolean
        Return size.Width <= bounds.Width AndAlso size.Height <= bounds.Height
    End Function
End Module
End Namespace
