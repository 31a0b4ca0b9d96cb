' Binds a Color to a Boolean. Convert is true when the bound color equals the color named in the
' converter parameter. ConvertBack turns true into that parameter color and false into Nothing.
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Media

''' <summary>
''' 颜色是否匹配
''' </summary>
Public Class ColorMatchConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' A value that is not a boxed Color makes the unboxing cast throw.
        Return CType(value, Color).Equals(CType(ColorConverter.ConvertFromString(parameter), Color))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim result As Boolean = Boolean.Parse(value)
        Dim matchColor As Color = ColorConverter.ConvertFromString(parameter)
        If result Then
            Return matchColor
        Else
            Return Nothing
        End If
    End Function
End Class
