Imports System.IO
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32
Namespace Global.Evdenex.AppBox
''' <summary>
''' A link that opens content in another app: "scheme://?name=value&amp;...", where the scheme names the app and is
''' registered with Windows as a URL protocol once the app is installed. Values are kept as given (escaped by the caller).
''' </summary>
Public NotInheritable Class AppUrlSchema
    Private ReadOnly _params As New List(Of KeyValuePair(Of String, String))

    Private Sub New(scheme As String)
        Me.Scheme = scheme
    End Sub

    Public ReadOnly Property Scheme As String

    Public Shared Function Create(scheme As String) As AppUrlSchema
        Return Create(scheme, Nothing)
    End Function

    ''' <summary>
    ''' query is "name=value" pairs joined by "&amp;".
    ''' </summary>
    Public Shared Function Create(scheme As String, query As String) As AppUrlSchema
        Dim url As New AppUrlSchema(scheme)
        If Not String.IsNullOrEmpty(query) Then
            For Each pair In query.Split("&"c)
                Dim pos As Integer = pair.IndexOf("="c)
                If pos < 0 Then
                    url._params.Add(New KeyValuePair(Of String, String)(pair, String.Empty))
                Else
                    url._params.Add(New KeyValuePair(Of String, String)(pair.Substring(0, pos), pair.Substring(pos + 1)))
                End If
            Next
        End If
        Return url
    End Function

    Private Function GetParamValue(name As String) As String
        For Each p In _params
            If String.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase) Then Return Uri.UnescapeDataString(p.Value)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The "title" parameter; without one, the name of the "filename" parameter's file without its extension; without
    ''' either, the scheme.
    ''' </summary>
    Public Function GetTitle() As String
        Dim title As String = GetParamValue("title")
        If Not String.IsNullOrEmpty(title) Then Return title
        Dim fileName As String = GetParamValue("filename")
        If Not String.IsNullOrEmpty(fileName) Then Return Path.GetFileNameWithoutExtension(fileName)
        Return Scheme
    End Function

    ''' <summary>
    ''' A copy with the parameter set to value: replaced where it is, else appended.
    ''' </summary>
    Public Function UpdateParamValue(name As String, value As String) As AppUrlSchema
        Dim url As New AppUrlSchema(Scheme)
        Dim found As Boolean = False
        For Each p In _params
            If String.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase) Then
                url._params.Add(New KeyValuePair(Of String, String)(p.Key, value))
                found = True
            Else
                url._params.Add(p)
            End If
        Next
        If Not found Then url._params.Add(New KeyValuePair(Of String, String)(name, value))
        Return url
    End Function

    Public Overrides Function ToString() As String
        If _params.Count = 0 Then Return Scheme & "://"
        Return Scheme & "://?" & String.Join("&", _params.Select(Function(p) p.Key & "=" & p.Value))
    End Function
End Class

Public Module AppUrlSchemaExtension
    ''' <summary>
    ''' True when the app of the URL is installed: its scheme is registered as a URL protocol and, when
    ''' checkProgram is True, the program of its open command exists.
    ''' </summary>
    <Extension>
    Public Function IsInstalled(url As AppUrlSchema, checkProgram As Boolean) As Boolean
        Using key As RegistryKey = Registry.ClassesRoot.OpenSubKey(url.Scheme)
            If key Is Nothing OrElse key.GetValue("URL Protocol") Is Nothing Then Return False
            If Not checkProgram Then Return True
            Using command As RegistryKey = key.OpenSubKey("shell\open\command")
                Dim line As String = TryCast(command?.GetValue(String.Empty), String)
                If String.IsNullOrWhiteSpace(line) Then Return False
                line = line.Trim()
                Dim program As String
                If line.StartsWith("""") Then
                    program = line.Substring(1).Split(""""c)(0)
                Else
                    program = line.Split(" "c)(0)
                End If
                Return File.Exists(program)
            End Using
        End Using
    End Function
End Module
End Namespace
