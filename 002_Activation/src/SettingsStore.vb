' Reads and writes named settings and two record lists in a SQLite database whose file path fixes
' the connection string. Public accessors go through ReadSetting or WriteSetting, which build SQL
' from format strings returned by StringDecoder.GetString, double single quotes in inserted text,
' and run it through ExecuteQuery or ExecuteNonQuery. Each query opens and closes its own
' connection. Most getters differ only in the key they pass, and the flag getters convert the
' stored text to Boolean. Both constructors call SetBasePath, so the connection string is set
' before any query runs.
Imports System.Data.SQLite
Imports System.IO

Public NotInheritable Class SettingsStore
    ''' <summary>
    ''' 数据库连接字符串
    ''' </summary>
    Private _connectionString As String = String.Empty
    ''' <summary>
    ''' 数据库路径
    ''' </summary>
    Private _basePath As String = String.Empty

    Public Sub New()
        ' The default database file is placed under the application's base directory, so its
        ' location follows the executable rather than the current working directory.
        SetBasePath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143487824)))
    End Sub

    Public Sub New(ByVal basePath As String)
        SetBasePath(basePath)
    End Sub

    Public Function GetBasePath() As String
        Return _basePath
    End Function

    Public Sub SetBasePath(ByVal value As String)
        _basePath = value
        ' The path and a second fixed fragment are formatted into the connection string, so
        ' changing the path later sends every following query to the new file.
        _connectionString = String.Format(StringDecoder.GetString(-2143488788), _basePath, StringDecoder.GetString(-2143487936))
    End Sub

    Public Function GetPrimaryValue() As String
        Return ReadSetting(StringDecoder.GetString(-2143487914))
    End Function

    ''' <summary>
    ''' Writes the same key that GetPrimaryValue reads. WriteSetting already returns False on
    ''' failure, and this Try also maps any other exception to False.
    ''' </summary>
    Public Function TrySetValue(ByVal value As String) As Boolean
        Dim result As Boolean = False
        Try
            result = WriteSetting(StringDecoder.GetString(-2143487914), value)
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Like the other string getters, this returns an empty string when the key is missing or its
    ''' value is NULL, but a failing query propagates, because ReadSetting does not catch.
    ''' </summary>
    Public Function GetSecondaryValue() As String
        Return ReadSetting(StringDecoder.GetString(-2143487902))
    End Function

    Public Function GetTertiaryValue() As String
        Return ReadSetting(StringDecoder.GetString(-2143487885))
    End Function

    Public Function GetQuaternaryValue() As String
        Return ReadSetting(StringDecoder.GetString(-2143487998))
    End Function

    Public Function GetQuinaryValue() As String
        Return ReadSetting(StringDecoder.GetString(-2143487983))
    End Function

    Public Function GetSenaryValue() As String
        Return ReadSetting(StringDecoder.GetString(-2143487950))
    End Function

    Public Function GetStartPage() As String
        Return ReadSetting(StringDecoder.GetString(-2143487549))
    End Function

    Public Function GetOctonaryValue() As String
        Return ReadSetting(StringDecoder.GetString(-2143487525))
    End Function

    ''' <summary>
    ''' CBool accepts "True"/"False" and numeric text, so a stored "1" reads as True and "0" as
    ''' False. Empty or unparsable text makes CBool throw; that is caught and yields False, and so
    ''' is a failing query.
    ''' </summary>
    Public Function ReadFlagA() As Boolean
        Dim value As Boolean = False
        Try
            value = CBool(ReadSetting(StringDecoder.GetString(-2143487513)))
        Catch ex As Exception

        End Try
        Return value
    End Function

    Public Function GetNonaryValue() As String
        Return ReadSetting(StringDecoder.GetString(-2143487613))
    End Function

    Public Function ReadFlagB() As Boolean
        Dim value As Boolean = False
        Try
            value = CBool(ReadSetting(StringDecoder.GetString(-2143487597)))
        Catch ex As Exception

        End Try
        Return value
    End Function

    Public Function ReadSendPageFlag() As Boolean
        Dim value As Boolean = False
        Try
            value = CBool(ReadSetting(StringDecoder.GetString(-2143487578)))
        Catch ex As Exception

        End Try
        Return value
    End Function

    Public Function ReadFlagD() As Boolean
        Dim value As Boolean = False
        Try
            value = CBool(ReadSetting(StringDecoder.GetString(-2143487562)))
        Catch ex As Exception

        End Try
        Return value
    End Function

    Public Function ReadFlagE() As Boolean
        Dim value As Boolean = False
        Try
            value = CBool(ReadSetting(StringDecoder.GetString(-2143487669)))
        Catch ex As Exception

        End Try
        Return value
    End Function

    Public Function ReadFlagF() As Boolean
        Dim value As Boolean = False
        Try
            value = CBool(ReadSetting(StringDecoder.GetString(-2143487659)))
        Catch ex As Exception

        End Try
        Return value
    End Function

    Public Function ReadFlagG() As Boolean
        Dim value As Boolean = False
        ' Boolean.TryParse accepts only "True" or "False", ignoring case and surrounding
        ' whitespace, so a stored "1" gives False here although ReadFlagA to ReadFlagF read it as
        ' True. A query error is not caught and propagates.
        Boolean.TryParse(ReadSetting(StringDecoder.GetString(-2143487642)), value)
        Return value
    End Function

    ''' <summary>
    ''' 按键名读取设置
    ''' </summary>
    ''' <param name="name">键名</param>
    ''' <returns></returns>
    Public Function ReadSetting(ByVal name As String) As String
        Dim value As String = String.Empty
        ' The key is escaped before formatting, so a name such as O'Brien becomes O''Brien inside
        ' the quoted SQL literal.
        Dim table As DataTable = ExecuteQuery(String.Format(StringDecoder.GetString(-2143487625), EscapeSql(name)))
        ' Only the first returned row is used if several match, and a NULL value is treated the
        ' same as a missing key.
        If table.Rows.Count > 0 AndAlso Not IsDBNull(table.Rows(0)(StringDecoder.GetString(-2143487706))) Then
            value = table.Rows(0)(StringDecoder.GetString(-2143487706)).ToString()
        End If
        Return value
    End Function

    ''' <summary>
    ''' 写入设置,已存在则更新
    ''' </summary>
    ''' <param name="name">键名</param>
    ''' <param name="value">键值</param>
    ''' <returns></returns>
    Public Function WriteSetting(ByVal name As String, ByVal value As String) As Boolean
        Dim result As Boolean
        Try
            Dim sql As String = String.Empty
            ' The existence check and the write run on separate connections. An update is chosen
            ' only if a row for the key was found when the check ran; otherwise an insert is
            ' issued.
            If ExecuteQuery(String.Format(StringDecoder.GetString(-2143487625), EscapeSql(name))).Rows.Count > 0 Then
                sql = String.Format(StringDecoder.GetString(-2143487692), EscapeSql(name), EscapeSql(value))
            Else
                sql = String.Format(StringDecoder.GetString(-2143487243), EscapeSql(name), EscapeSql(value))
            End If
            ' The affected-row count is ignored. True means only that no exception was thrown, so
            ' an update that matched no row still reports success.
            ExecuteNonQuery(_connectionString, sql)
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    Private Sub ExecuteNonQuery(ByVal connectionString As String, ByVal sql As String)
        ' The connection is opened per call and disposed by Using, so nothing stays open between
        ' calls.
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using command As New SQLiteCommand(sql, connection)
                command.ExecuteNonQuery()
            End Using
            connection.Close()
        End Using
    End Sub

    ''' <summary>
    ''' 执行SQL获取DataTable
    ''' </summary>
    ''' <param name="sql">sql</param>
    ''' <returns></returns>
    Private Function ExecuteQuery(ByVal sql As String) As DataTable
        Return ExecuteQueryOn(_connectionString, sql)
    End Function

    Private Function ExecuteQueryOn(ByVal connectionString As String, ByVal sql As String) As DataTable
        Dim table As New DataTable()
        ' No exception handling here. A missing file or invalid SQL reaches the caller, unlike the
        ' SqliteDatabase version, which returns an empty table.
        Using connection As New SQLiteConnection(connectionString)
            connection.Open()
            Using command As New SQLiteCommand(sql, connection), adapter As New SQLiteDataAdapter() With {.SelectCommand = command}
                adapter.Fill(table)
            End Using
            connection.Close()
        End Using
        Return table
    End Function

    Public Function GetDefaultSetting() As String
        Return ReadSetting(StringDecoder.GetString(-2143487303))
    End Function

    Public Sub SetDefaultSetting(ByVal value As String)
        ' The Boolean from WriteSetting is discarded, so the caller cannot tell whether the write
        ' succeeded.
        WriteSetting(StringDecoder.GetString(-2143487303), value)
    End Sub

    Public Function GetEnabled() As Boolean
        Dim value As Boolean = False
        Boolean.TryParse(ReadSetting(StringDecoder.GetString(-2143487415)), value)
        Return value
    End Function

    Public Sub SetEnabled(ByVal value As Boolean)
        ' CStr stores "True" or "False", exactly what Boolean.TryParse in GetEnabled reads back. A
        ' key that was never written reads as False.
        WriteSetting(StringDecoder.GetString(-2143487415), CStr(value))
    End Sub

    Public Function LoadOptions() As List(Of OptionEntry)
        Dim options As New List(Of OptionEntry)()
        Dim table As DataTable
        ' On any failure the loop stops and the entries already added are returned. Examples are a
        ' NULL in a column that CStr cannot convert, or a failing query. The list may therefore be
        ' partial or empty.
        Try
            table = ExecuteQuery(StringDecoder.GetString(-2143487392))
            For Each row As DataRow In table.Rows
                Dim entry As New OptionEntry()
                entry.SetId(CInt(row(StringDecoder.GetString(-2143487361))))
                entry.SetName(CStr(row(StringDecoder.GetString(-2143487484))))
                entry.SetValue(CStr(row(StringDecoder.GetString(-2143487472))))
                entry.SetDescription(CStr(row(StringDecoder.GetString(-2143487458))))
                options.Add(entry)
            Next
        Catch ex As Exception

        End Try
        Return options
    End Function

    Public Function SaveOption(ByVal entry As OptionEntry) As Boolean
        Dim result As Boolean
        Try
            Dim sql As String = String.Empty
            Dim table As DataTable = ExecuteQuery(String.Format(StringDecoder.GetString(-2143487442), entry.GetId()))
            If table.Rows.Count > 0 Then
                ' An existing row is found by id. If its column, read with the same key that
                ' LoadOptions uses for the description, converts to False, the save is refused
                ' with False before anything is written.
                If Not CBool(table.Rows(0)(StringDecoder.GetString(-2143487458))) Then
                    Return False
                End If
                sql = String.Format(StringDecoder.GetString(-2143487020), entry.GetId(), EscapeSql(entry.GetName()), EscapeSql(entry.GetValue()))
            Else
                ' No row has that id, so a new row is inserted. Only the name and value are passed
                ' to this statement; the entry's id and description are not.
                sql = String.Format(StringDecoder.GetString(-2143487081), EscapeSql(entry.GetName()), EscapeSql(entry.GetValue()))
            End If
            ExecuteNonQuery(_connectionString, sql)
            result = True
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function

    Public Function LoadExternalTools() As List(Of TextSet)
        Dim tools As New List(Of TextSet)()
        Dim table As DataTable
        Try
            table = ExecuteQuery(StringDecoder.GetString(-2143487155))
            For Each row As DataRow In table.Rows
                Dim tool As New TextSet()
                ' IIf evaluates both branches, which does no harm here because indexing a NULL
                ' column yields DBNull. NULL columns become empty strings instead of making CStr
                ' throw.
                tool.SetProgramPath(CStr(IIf(row.IsNull(StringDecoder.GetString(-2143487117)), String.Empty, row(StringDecoder.GetString(-2143487117)))))
                tool.SetIconPath(CStr(IIf(row.IsNull(StringDecoder.GetString(-2143487106)), String.Empty, row(StringDecoder.GetString(-2143487106)))))
                tool.SetArguments(CStr(IIf(row.IsNull(StringDecoder.GetString(-2143487227)), String.Empty, row(StringDecoder.GetString(-2143487227)))))
                ' The tool tip is read from the column keyed by the same code that LoadOptions
                ' uses for the option name.
                tool.SetToolTip(CStr(IIf(row.IsNull(StringDecoder.GetString(-2143487484)), String.Empty, row(StringDecoder.GetString(-2143487484)))))
                tools.Add(tool)
            Next
        Catch ex As Exception

        End Try
        Return tools
    End Function

    ''' <summary>
    ''' Doubles single quotes so text can sit inside a quoted SQL literal. Nothing is passed through
    ''' unchanged, and String.Format then inserts it as an empty string.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function
End Class
