Imports System.IO
Imports System.Security.Cryptography
Imports Evdenex.Ex
Imports Xunit

''' <summary>
''' Each test drives a shared store through its public calls and then removes the files it created.
''' </summary>
Public Class BaseLayerTests

    <Fact>
    Public Sub LicenseFlagIsReadBackThroughSharedMemory()
        ' Writing True and then False checks that CheckLicense follows the latest write in both
        ' directions, rather than staying at one value.
        LicenseGuard.WriteLicenseFlag(True)
        Assert.True(LicenseGuard.CheckLicense())

        LicenseGuard.WriteLicenseFlag(False)
        Assert.False(LicenseGuard.CheckLicense())
    End Sub

    <Fact>
    Public Sub SettingSurvivesReloadAndUnreadableFileIsReplaced()
        Dim file As String = Path.Combine(AppFolders.EnsureDataFolder(), "settings.xml")
        SettingsStore2.GetInstance().SetSetting("Locale", "de-DE")
        ' The Release calls between steps are there so that each following GetInstance starts
        ' again from settings.xml.
        SettingsStore2.GetInstance().Release()
        Assert.Equal("de-DE", SettingsStore2.GetInstance().GetSetting("Locale"))
        SettingsStore2.GetInstance().Release()

        ' Replacing the file with text that is not XML should give an empty value for the key.
        ' After Release, the file should hold a document whose root is Settings.
        IO.File.WriteAllText(file, "not xml")
        Assert.Equal(String.Empty, SettingsStore2.GetInstance().GetSetting("Locale"))
        SettingsStore2.GetInstance().Release()
        Assert.Equal("Settings", XDocument.Load(file).Root.Name.LocalName)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub SameContentIsCachedOnceUnderItsHashName()
        Dim cache As New CacheFilesManager()
        ' The source sits in a sibling folder named after the cache folder plus "-src", so it
        ' stays out of the single-file count.
        Dim source As String = Path.Combine(cache.CacheFolder & "-src", "a.png")
        Directory.CreateDirectory(Path.GetDirectoryName(source))
        IO.File.WriteAllBytes(source, {1, 2, 3})
        Dim warned As Boolean = False
        AddHandler cache.MaxCapacityNow, Sub(size, max) warned = True

        Dim first As String = cache.GetCacheFile(source)
        Dim second As String = CacheFilesManager.SaveFileWithHashName(New MemoryStream(New Byte() {1, 2, 3}), cache.CacheFolder, ".png")

        Assert.Equal(first, second)
        Assert.Single(Directory.GetFiles(cache.CacheFolder))
        ' The expected name is the lower-case MD5 hex of the content, with no dashes, followed by
        ' the extension.
        Dim hash As String = BitConverter.ToString(MD5.Create().ComputeHash(New Byte() {1, 2, 3})).Replace("-", "").ToLowerInvariant()
        Assert.Equal(hash & ".png", Path.GetFileName(first))
        Assert.False(warned)
        ' A capacity of 0 makes any cached size exceed the limit, so caching again raises
        ' MaxCapacityNow. Before this point, three bytes under the default capacity raised
        ' nothing.
        cache.MaxCapacity = 0
        cache.GetCacheFile(source)
        Assert.True(warned)
        Directory.Delete(cache.CacheFolder, True)
        Directory.Delete(Path.GetDirectoryName(source), True)
    End Sub
End Class
