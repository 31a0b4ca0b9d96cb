Imports System.IO
Imports Evdenex.Res.FileLocationHelper
Imports Evdenex.UI.Buttons
Imports Xunit

Public Class ToolbarDataTests

    <Fact>
    Public Sub CatalogueIsReadNestedAndSavedBack()
        Dim file As String = Path.GetTempFileName()
        ' Nested Catalog elements become CatalogList entries and Frame elements
        ' FrameDefinitionList entries, with attributes read into same-named properties.
        IO.File.WriteAllText(file,
            "<Catalog Text='Pens'><Catalog Text='Chalk' Folder='chalk' Hidden='true'>" &
            "<Frame Uri='chalk/a.xaml' Title='A' Width='320' WindowState='Max' /></Catalog>" &
            "<Frame Uri='b.xaml' Title='B' FastInput='x' /></Catalog>")

        Dim catalog = LoadFiles.LoadXML(file)
        Dim group = catalog.CatalogList.Single()
        Assert.Equal("Pens", catalog.Text)
        ' A missing Icon attribute reads as an empty string, not Nothing.
        Assert.Equal(String.Empty, catalog.Icon)
        Assert.True(group.Hidden)
        Assert.Equal("chalk", group.Folder)
        Dim frame = group.FrameDefinitionList.Single()
        Assert.Equal(320.0, frame.Width)
        ' Size attributes left out read as NaN, WPF's automatic size, while Width='320' becomes
        ' 320.0.
        Assert.True(Double.IsNaN(frame.Height))
        Assert.Equal("Max", frame.WindowState)
        Assert.Equal("x", catalog.FrameDefinitionList.Single().FastInput)

        group.Text = "Chalks"
        frame.MaxHeight = 600
        ' The edits must survive SaveXML and a fresh LoadXML, and the unset MinWidth must come
        ' back as NaN rather than as a written number.
        LoadFiles.SaveXML(file, catalog)
        Dim reread = LoadFiles.LoadXML(file)
        Assert.Equal("Chalks", reread.CatalogList.Single().Text)
        Assert.Equal(600.0, reread.CatalogList.Single().FrameDefinitionList.Single().MaxHeight)
        Assert.True(Double.IsNaN(reread.CatalogList.Single().FrameDefinitionList.Single().MinWidth))

        IO.File.WriteAllText(file, "<Settings />")
        ' A root other than Catalog gives Nothing instead of an exception.
        Assert.Null(LoadFiles.LoadXML(file))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub ToolbarGroupsEndWithTheGroupThatTakesLibraryPictures()
        ' Strokes, drawing and background groups must each end with a SplitButton that has child
        ' entries; the utilities group is not held to this.
        For Each group In {ButtonManager.GetStrokesButtonInfo(), ButtonManager.GetDrawingButtonInfo(), ButtonManager.GetBackgroundButtonInfo()}
            Assert.Equal("Evdenex.Controls.SplitButton", group.Children.Last().TypeName)
            Assert.NotEmpty(group.Children.Last().Children)
        Next
        ' The toolbar drops utilities without an ID, and removes entries from what it gets.
        Dim utilities = ButtonManager.GetUtilitiesButtonInfo()
        Assert.All(utilities.Children, Sub(b) Assert.False(String.IsNullOrEmpty(b.ID)))
        utilities.Children.RemoveAt(0)
        ' Removing a child from the returned list must not change what a later call returns, so
        ' each call has to build a fresh list.
        Assert.Equal(utilities.Children.Count + 1, ButtonManager.GetUtilitiesButtonInfo().Children.Count)
    End Sub
End Class
