' Small working replacement for DataURI, an outside parser of "data:" URIs (RFC 2397) that no registry serves.
' Only what the board reads: Parse, the decoded bytes (Bin) and the content type. The board builds a cache file's
' extension from ContentType, so it holds the media subtype ("png" of "image/png").
Public Class DataURI

    Public Property Bin As Byte()
    Public Property ContentType As String

    ''' <summary>
    ''' Parses "data:[type/subtype][;parameter...][;base64],data". The data is percent-decoded, and then
    ''' base64-decoded when the header says base64.
    ''' </summary>
    Public Shared Function Parse(uri As String) As DataURI
        Dim comma As Integer = uri.IndexOf(","c)
        Dim header As String() = uri.Substring(5, comma - 5).Split(";"c)
        Dim isBase64 As Boolean = header.Length > 1 AndAlso header(header.Length - 1).Trim().Equals("base64", StringComparison.OrdinalIgnoreCase)
        Dim mediaType As String = header(0).Trim()
        Dim slash As Integer = mediaType.IndexOf("/"c)

        Dim data As Byte() = PercentDecode(uri.Substring(comma + 1))
        If isBase64 Then data = Convert.FromBase64String(Encoding.ASCII.GetString(data))
        Return New DataURI With {.Bin = data, .ContentType = mediaType.Substring(slash + 1).ToLowerInvariant()}
    End Function

    Private Shared Function PercentDecode(text As String) As Byte()
        Dim result As New List(Of Byte)(text.Length)
        Dim i As Integer = 0
        While i < text.Length
            If text(i) = "%"c AndAlso i + 2 < text.Length AndAlso Uri.IsHexDigit(text(i + 1)) AndAlso Uri.IsHexDigit(text(i + 2)) Then
                result.Add(Convert.ToByte(text.Substring(i + 1, 2), 16))
                i += 3
            Else
                result.AddRange(Encoding.UTF8.GetBytes(text(i).ToString()))
                i += 1
            End If
        End While
        Return result.ToArray()
    End Function

End Class
