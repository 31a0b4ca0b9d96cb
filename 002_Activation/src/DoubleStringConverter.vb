' Shows a value as text and parses edited text back to a Double. When parsing fails it returns NaN
' instead of throwing.
Imports System.Globalization
Imports System.Windows.Data

Public Class DoubleStringConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Return value.ToString()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim result As Double
        Try
            ' Parsing uses the current thread culture, not the binding's culture argument.
            result = Double.Parse(value)
        Catch
            Return Double.NaN
        End Try

        Return result
    End Function
End Class
