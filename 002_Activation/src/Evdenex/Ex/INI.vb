Imports System.IO
Namespace Global.Evdenex.Ex
''' <summary>
''' Reads "key=value" lines of an INI file; sections are not told apart.
''' </summary>
Public NotInheritable Class INI
    ''' <summary>
    ''' Returns the value of the first line for key in folder\file, or defaultValue when the file or
    ''' the key is missing.
    ''' </summary>
    Public Shared Function GetStringValue(folder As String, file As String, key As String, defaultValue As String) As String
        Dim fileName As String = Path.Combine(folder, file)
        If Not IO.File.Exists(fileName) Then Return defaultValue
        For Each line As String In IO.File.ReadAllLines(fileName)
            Dim pos As Integer = line.IndexOf("="c)
            If pos > 0 AndAlso String.Equals(line.Substring(0, pos).Trim(), key, StringComparison.OrdinalIgnoreCase) Then
                Return line.Substring(pos + 1).Trim()
            End If
        Next
        Return defaultValue
    End Function
End Class
End Namespace
