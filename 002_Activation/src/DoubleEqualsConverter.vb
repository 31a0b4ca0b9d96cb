' Binds a Double to a Boolean that is true only on exact equality with the parameter, which is
' parsed with the invariant culture, so "0.5" matches 0.5 in any locale. Converting back gives the
' parameter's number for true and NaN for false.
Imports System.Globalization
Imports System.Windows.Data

Public Class DoubleEqualsConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim d As Double = CDbl(value)
        Dim p As Double = Double.Parse(parameter, CultureInfo.InvariantCulture)
        Return d = p
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim result As Boolean = Boolean.Parse(value)
        Dim d As Double = Double.Parse(parameter, CultureInfo.InvariantCulture)
        If result Then
            Return d
        Else
            Return Double.NaN
        End If
    End Function
End Class
