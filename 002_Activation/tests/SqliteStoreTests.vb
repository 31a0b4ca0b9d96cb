Imports System.IO
Imports Xunit

Public Class SqliteStoreTests

    <Fact>
    Public Sub AWriteThatFailsReachesTheCaller()
        ' The GUID folder in the path is never created, so the write cannot succeed and must reach
        ' the caller as an exception.
        Dim database As New SqliteDatabase(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "missing.db"))
        Assert.ThrowsAny(Of Exception)(Sub() database.SetValue("name", "value"))
    End Sub

End Class
