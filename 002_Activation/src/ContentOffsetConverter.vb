' Turns a ContentPresenter's rendered height into a margin whose right side is that height
' negated, for use in WPF bindings. One shared instance is exposed through Value so that bindings
' reuse it instead of creating their own.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports Evdenex.DrawingInterface

Public NotInheritable Class ContentOffsetConverter
    Implements IValueConverter

    Private Shared ReadOnly convertObj As New ContentOffsetConverter()

    Public Shared ReadOnly Property Value() As ContentOffsetConverter
        Get
            Return convertObj
        End Get
    End Property

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' The bound value must be a ContentPresenter, or DirectCast throws. For example, an
        ' ActualHeight of 24 gives Thickness(0, 0, -24, 0).
        Dim v As Double = DirectCast(value, ContentPresenter).ActualHeight
        Return New Thickness(0, 0, -v, 0)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Converting back is not supported, so only one-way bindings can use this converter.
        Throw New NotImplementedException()
    End Function

End Class
