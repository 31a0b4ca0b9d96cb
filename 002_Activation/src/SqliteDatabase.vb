' Looks up keyed values and lists of ResourceInfo records in a SQLite file, formatting the
' instance's version number into each key lookup. QueryScalar finds a value by name. GetItems and
' LoadItems first fetch a key through QueryScalar, then list the rows matching that key. Reads go
' through ExecuteQueryOn, which swallows errors and returns an empty table, so read failures show
' up as empty strings or empty arrays rather than exceptions. Writes through SetValue are not
' caught. Both constructors set the version to 0, so SetVersion must be called before any lookup
' that needs another version.
Imports System.Data.SQLite
Imports System.IO

Public NotInheritable Class SqliteDatabase
    ''' <summary>
    ''' 数据库连接字符串
    ''' </summary>
    Private _connectionString As String = String.Empty
    ''' <summary>
    ''' 数据库路径
    ''' </summary>
    Private _databasePath As String = String.Empty
    ''' <summary>
    ''' Formatted into every QueryScalar query. Both constructors start it at 0.
    ''' </summary>
    Private _version As Integer

    Public Sub New()
        SetVersion(0)
        ' The default database file lives in the application's base directory.
        SetDatabasePath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, StringDecoder.GetString(-2143488802)))
    End Sub

    Public Sub New(ByVal databasePath As String)
        SetVersion(0)
        SetDatabasePath(databasePath)
    End Sub

    Public Function GetVersion() As Integer
        Return _version
    End Function

    Public Sub SetVersion(ByVal value As Integer)
        _version = value
    End Sub

    Public Function GetDatabasePath() As String
        Return _databasePath
    End Function

    Public Sub SetDatabasePath(ByVal value As String)
        _databasePath = value
        ' The same connection-string format is used as in SettingsStore, with a different second
        ' fragment.
        _connectionString = String.Format(StringDecoder.GetString(-2143488788), _databasePath, StringDecoder.GetString(-2143488866))
    End Sub

    Public Function GetItems() As ResourceInfo()
        Dim row As DataRow
        Dim list As New ArrayList()
        ' If the lookup finds nothing or the query fails, the key is empty and an empty array is
        ' returned without running a second query.
        Dim key As String = QueryScalar(StringDecoder.GetString(-2143488852))
        If key.Length > 0 Then
            Dim table As DataTable = ExecuteQuery(String.Format(StringDecoder.GetString(-2143488957), EscapeSql(key)))
            For Each row In table.Rows
                Dim item As New ResourceInfo()
                ' CInt throws on a NULL or non-numeric id, and nothing here catches it, so one bad
                ' row aborts the whole call.
                item.Id = CInt(row(StringDecoder.GetString(-2143488912)))
                item.Name = row(StringDecoder.GetString(-2143488899)).ToString()
                item.Path = row(StringDecoder.GetString(-2143489009)).ToString()
                item.Extension = row(StringDecoder.GetString(-2143488999)).ToString()
                list.Add(item)
            Next
        End If
        ' ArrayList.ToArray with the element type builds a typed array, and the cast turns it from
        ' Array back into ResourceInfo().
        Return CType(list.ToArray(GetType(ResourceInfo)), ResourceInfo())
    End Function

    Public Function LoadItems() As ResourceInfo()
        Dim row As DataRow
        Dim list As New ArrayList()
        ' Same two-step lookup as GetItems, but with its own key name, query and column names.
        Dim key As String = QueryScalar(StringDecoder.GetString(-2143488983))
        If key.Length > 0 Then
            Dim table As DataTable = ExecuteQuery(String.Format(StringDecoder.GetString(-2143488961), EscapeSql(key)))
            For Each row In table.Rows
                Dim item As New ResourceInfo()
                item.Id = CInt(row(StringDecoder.GetString(-2143488530)))
                item.Name = row(StringDecoder.GetString(-2143488518)).ToString()
                item.Path = row(StringDecoder.GetString(-2143488633)).ToString()
                item.Extension = row(StringDecoder.GetString(-2143488624)).ToString()
                list.Add(item)
            Next
        End If
        Return CType(list.ToArray(GetType(ResourceInfo)), ResourceInfo())
    End Function

    Public Function GetDefaultKey() As String
        Return QueryScalar(StringDecoder.GetString(-2143488605))
    End Function

    ''' <summary>
    ''' 按键名读取值
    ''' </summary>
    ''' <param name="name">键名</param>
    ''' <returns></returns>
    Public Function QueryScalar(ByVal name As String) As String
        Dim value As String = String.Empty
        ' Both the escaped name and the current version are formatted into the query, so the same
        ' name can give different results after SetVersion.
        Dim table As DataTable = ExecuteQuery(String.Format(StringDecoder.GetString(-2143488586), EscapeSql(name), GetVersion()))
        If table.Rows.Count > 0 Then
            ' Only the first column of the first row is read. ToString turns a NULL there into an
            ' empty string, so a NULL value and a missing row look the same.
            value = table.Rows(0)(0).ToString()
        End If
        Return value
    End Function

    ''' <summary>
    ''' 写入数据库
    ''' </summary>
    ''' <param name="name">键名</param>
    ''' <param name="value">键值</param>
    Public Sub SetValue(ByVal name As String, ByVal value As String)
        ' Has no existence check and no handler. Whatever the fixed statement does with the name
        ' and value, an SQL error propagates to the caller.
        Dim sql As String = String.Format(StringDecoder.GetString(-2143488658), EscapeSql(name), EscapeSql(value))
        ExecuteNonQuery(_connectionString, sql)
    End Sub

    Private Sub ExecuteNonQuery(ByVal connectionString As String, ByVal sql As String)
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
        ' Any error, including a missing database file or invalid SQL, is swallowed here, and the
        ' table is returned as it stands, which callers then treat as "no rows".
        Try
            Using connection As New SQLiteConnection(connectionString)
                connection.Open()
                Using command As New SQLiteCommand(sql, connection), adapter As New SQLiteDataAdapter() With {.SelectCommand = command}
                    adapter.Fill(table)
                End Using
                connection.Close()
            End Using
        Catch ex As Exception

        End Try
        Return table
    End Function

    ''' <summary>
    ''' Doubles single quotes for use inside SQL literals, for example it'' for it'. Nothing is
    ''' returned unchanged.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function
End Class
