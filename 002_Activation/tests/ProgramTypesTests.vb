Imports System.IO
Imports Evdenex.Ex.Extensions
Imports Xunit

Public Class ProgramTypesTests

    <Fact>
    Public Sub RestartEndsTheRunningInstanceOfTheFileAndStartsANewOne()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim program As String = Path.Combine(folder, "restartsleep")
        ' sleep is copied to a file in a fresh folder, so the processes started here are the only
        ' ones running from it; the test needs /usr/bin/sleep on the machine.
        File.Copy("/usr/bin/sleep", program)
        Dim info As New ProcessStartInfo(program, "30") With {.UseShellExecute = False}
        Dim first As Process = ProcessExtension.ReStartOneInstance(info)
        Dim second As Process = Nothing
        Try
            ' The pause gives the first process time to start before the second call looks for it.
            Threading.Thread.Sleep(300)
            second = ProcessExtension.ReStartOneInstance(info)
            Assert.True(first.HasExited)
            Assert.False(second.HasExited)
            Assert.NotEqual(first.Id, second.Id)
        Finally
            For Each started As Process In {first, second}
                If started IsNot Nothing AndAlso Not started.HasExited Then started.Kill()
            Next
            ' Both processes are killed if still alive, and the short wait lets them exit before
            ' their program's folder is deleted.
            Threading.Thread.Sleep(100)
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
