' Negates a Boolean in both directions of a WPF binding, so a control can bind to the opposite of
' a flag. Values are coerced with CBool, so Nothing becomes False and inverts to True, while text
' that CBool cannot read throws.
Imports System.Globalization

Public NotInheritable Class InverseBoolConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

        Return Not CBool(value)
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

        Return Not CBool(value)
    End Function
End Class
