Imports System.Windows.Data
Imports System.Globalization

Public NotInheritable Class MinimumHeightConverter
    Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CDbl throws for a non-numeric value.
        Dim iValue As Double = CDbl(value)

        iValue = iValue - 40
        Dim min As Double = 30

        ' Subtracts 40 with a floor of 30. For example, 100 gives 60, and 55 gives 15, which is
        ' raised to 30.
        If iValue < min Then iValue = min

        Return iValue
    End Function
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Returning Nothing makes a two-way binding push no usable value back.
        Return Nothing
    End Function
End Class
