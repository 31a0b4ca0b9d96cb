Imports Evdenex.AppBox
Imports Evdenex.Ex.Commands
Imports Microsoft.Win32
Imports Xunit

Public Class CommandsAndCatalogTests

    <Fact>
    Public Sub DelegateCommandRunsItsActionAndHonoursCanExecute()
        Dim allowed As Boolean = False
        Dim runs As Integer = 0
        ' CanExecute calls the predicate afresh on each check, so flipping the captured allowed
        ' variable from False to True changes the answer without rebuilding the command.
        Dim command As New DelegateCommand(Sub() runs += 1, Function() allowed, True)
        Assert.False(command.CanExecute(Nothing))
        allowed = True
        Assert.True(command.CanExecute(Nothing))
        command.Execute(Nothing)
        Assert.Equal(1, runs)

        Dim page As Integer = -1
        ' The generic form passes its parameter to both delegates: 0 fails i > 0 and is refused,
        ' while 3 passes and is written to page by Execute.
        Dim pageCommand As New DelegateCommand(Of Integer)(Sub(i) page = i, Function(i) i > 0, True)
        Assert.False(pageCommand.CanExecute(0))
        Assert.True(pageCommand.CanExecute(3))
        pageCommand.Execute(3)
        Assert.Equal(3, page)
    End Sub

    <Fact>
    Public Sub DisablingAllCommandsTurnsLiveCommandsOffAndTellsTheirControls()
        ' With a Nothing predicate the command is enabled by default, so only the shared service
        ' switch can turn it off; raised counts each CanExecuteChanged it gets.
        Dim command As New DelegateCommand(Sub() Return, Nothing, True)
        Dim raised As Integer = 0
        AddHandler command.CanExecuteChanged, Sub(s, e) raised += 1
        Try
            DelegateCommandService.DisableAllCommands()
            Assert.False(command.CanExecute(Nothing))
            Assert.Equal(1, raised)
        Finally
            ' DisableAllCommands and EnableAllCommands are Shared calls, so the switch reaches
            ' every live command; re-enabling in Finally keeps a failed assertion from leaving all
            ' later tests' commands off.
            DelegateCommandService.EnableAllCommands()
        End Try
        Assert.True(command.CanExecute(Nothing))
        ' Disabling and enabling each raise CanExecuteChanged once, so the count goes from 1 to 2.
        Assert.Equal(2, raised)
    End Sub

    <Fact>
    Public Sub NotificationListHoldsTheKnownAppsThatAreNotInstalled()
        Dim catalog As New UrlCatalog()
        ' Names match regardless of case (K12 yields the k12 URL), and unknown yields no entry;
        ' with the flag False both known apps are listed.
        catalog.FillFiltered("K12,SEEWO,unknown".Split(","c), False)
        Assert.Equal({"iapp://k12/download/setup?from=accounts", "iapp://seewo/download/setup?from=accounts"},
                     catalog.NotifyList.Select(Function(a) a.Url))

        ' k12 registered as a URL protocol whose program exists counts as installed.
        Using key As RegistryKey = Registry.ClassesRoot.CreateSubKey("k12")
            ' An empty "URL Protocol" value marks the key as a URL scheme for Windows, and the
            ' open command names a file that exists: the one holding UrlCatalog's assembly.
            key.SetValue("URL Protocol", String.Empty)
            key.CreateSubKey("shell\open\command").SetValue(String.Empty, """" & GetType(UrlCatalog).Assembly.Location & """ ""%1""")
        End Using
        Try
            ' With the flag True, the registered k12 now counts as installed and drops out of the
            ' list, while seewo stays.
            catalog.FillFiltered("K12,SEEWO,unknown".Split(","c), True)
            Assert.Equal({"iapp://seewo/download/setup?from=accounts"}, catalog.NotifyList.Select(Function(a) a.Url))
        Finally
            ' Deleting the whole k12 tree in Finally leaves the class registrations as they were,
            ' even when the assertion above fails.
            Registry.ClassesRoot.DeleteSubKeyTree("k12")
        End Try
    End Sub

    <Fact>
    Public Sub AppLinkOfAnInsertedFileCarriesItsTitle()
        Dim url As AppUrlSchema = AppUrlSchema.Create("mindmap", "from=deskpro&filename=" & Uri.EscapeDataString("/lessons/a b.dcmp"))
        ' GetTitle is expected to unescape the filename parameter and keep only the name without
        ' folder or extension: "/lessons/a b.dcmp" gives "a b", escaped to a%20b, and the new
        ' title parameter lands after the existing ones.
        url = url.UpdateParamValue("title", Uri.EscapeDataString(url.GetTitle()))
        Assert.Equal("mindmap://?from=deskpro&filename=%2Flessons%2Fa%20b.dcmp&title=a%20b", url.ToString())
    End Sub

End Class
