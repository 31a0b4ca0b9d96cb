Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows

Public NotInheritable Class EnumMatchConverter
    Implements IValueConverter
    ''' <summary>
    '''  根据 PalmRejectionMode 枚举值与参数是否相同返回 Boolean 类型
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="targetType"></param>
    ''' <param name="parameter"></param>
    ''' <param name="culture"></param>
    ''' <returns></returns>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' value must be a PalmRejectionMode, or the cast throws. parameter must be an enum member
        ' name.
        Dim current = CType(value, PalmRejectionMode)
        Dim parsed As PalmRejectionMode
        ' A parameter that does not parse gives False.
        If [Enum].TryParse(CType(parameter, String), parsed) Then
            Return current = parsed
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' An unchecked control leaves the source as it is. A checked one sets the mode its parameter
    ''' names, falling back to Disable when the parameter does not parse.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Dim parsed As PalmRejectionMode
        If Not CBool(value) Then
            Return Binding.DoNothing
        End If
        If [Enum].TryParse(CType(parameter, String), parsed) Then
            Return parsed
        Else
            Return PalmRejectionMode.Disable
        End If
    End Function
End Class
