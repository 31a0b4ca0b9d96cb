Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public NotInheritable Class BoolToVisibilityConverter
    Implements IValueConverter


    ''' <summary>
    ''' Works only for Visibility targets. Convert.ToBoolean accepts strings such as "True". False
    ''' maps to Collapsed, not Hidden, so hidden elements take no layout space.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If targetType = GetType(Visibility) Then

            Dim bvalue As Boolean = System.Convert.ToBoolean(value, culture)
            If Inverted Then bvalue = Not bvalue
            Return IIf(bvalue, Visibility.Visible, Visibility.Collapsed)
        Else
            ' Any other target type is rejected with an exception.
            Throw New InvalidOperationException(vbTab & vbTab & vbTab & vbTab)
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object _
     Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function


    ''' <summary>
    ''' When set, the mapping flips and True collapses the element.
    ''' </summary>
    Public Property Inverted As Boolean

End Class
