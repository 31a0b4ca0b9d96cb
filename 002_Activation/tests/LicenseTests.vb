Imports System.IO
Imports Xunit

Public Class LicenseTests

    Private Shared Function NewSnFile() As String
        ' Each call makes a path under a fresh GUID folder, so no two tests share a file; the
        ' folders are not created here, so SaveSn has to create them.
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"), "UserCenter", "sn.xml")
    End Function

    <Fact>
    Public Sub PanelKeyAndGateKeyAreStoredApartAndAStoredKeyDoesNotLicense()
        Dim snFile As String = NewSnFile()
        ' The panel key and the gate key, saved under TokenElement, share one file: the second
        ' panel save replaces the first without touching the gate key.
        LicenseChecker.SaveSn(snFile, "panel-first")
        LicenseChecker.SaveSn(snFile, "gate", LicenseChecker.TokenElement)
        LicenseChecker.SaveSn(snFile, "panel-second")
        Assert.Equal("panel-second", LicenseChecker.ReadSavedSn(snFile))

        Dim checker As New LicenseChecker With {.SnFilePath = snFile}
        ' LoadSection brings the stored gate key into Token, yet buv stays False, so a key merely
        ' present in the file is not treated as a licence.
        checker.LoadSection(1000)
        Assert.Equal("gate", checker.Token)
        Assert.False(checker.buv())
        ' Going two folders up from sn.xml reaches the GUID folder, which is removed with its
        ' UserCenter subfolder.
        Directory.Delete(Path.GetDirectoryName(Path.GetDirectoryName(snFile)), True)
    End Sub

    <Fact>
    Public Sub EmptyOrMalformedKeyIsRefusedAndNothingIsStored()
        Dim snFile As String = NewSnFile()
        Dim checker As New LicenseChecker With {.SnFilePath = snFile}
        checker.LoadSection(1000)
        Assert.Equal(String.Empty, checker.Token)
        Assert.False(checker.buv())

        ' An empty key and one in grouped digit form are both refused, and a refused key must
        ' leave no sn.xml behind.
        Assert.False(checker.CheckToken(String.Empty))
        Assert.False(checker.CheckToken("12345-67890-12345-67890"))
        Assert.False(File.Exists(snFile))
    End Sub

End Class
