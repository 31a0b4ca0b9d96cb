Imports System.Globalization
Imports System.Windows
Namespace Global.Evdenex.Ex
Public NotInheritable Class ConverterHelper
    ''' <summary>
    ''' A length as XAML writes it, in the current culture: "120", "1.5in", "Auto" (NaN).
    ''' </summary>
    Public Shared Function ConvertDoubleFromString(text As String) As Double
        Return CDbl(New LengthConverter().ConvertFromString(Nothing, CultureInfo.CurrentCulture, text))
    End Function
End Class
End Namespace
