Imports System.IO
Imports System.Text.RegularExpressions
Imports Evdenex.UI.Buttons
Imports Xunit

Public Class MenuCatalogTests

    Private Shared Function Load(name As String) As XDocument
        ' The XAML files are read from the test run's base folder, so the build has to place them
        ' there.
        Return XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name))
    End Function

    Private Shared Function AttributeValues(doc As XDocument, attribute As String, pattern As String) As IEnumerable(Of String)
        ' For each attribute of that name anywhere in the document, yields the pattern's first
        ' group and skips values that do not match; with the Command pattern, "{Binding
        ' Commands[a]}" gives "a".
        Return doc.Descendants().Attributes(attribute).Select(Function(a) Regex.Match(a.Value, pattern)).
            Where(Function(m) m.Success).Select(Function(m) m.Groups(1).Value)
    End Function

    <Fact>
    Public Sub EveryCommandTheToolbarOrItsButtonsNameIsInTheCatalogue()
        ' ApplyCommand leaves a button whose key is not in Commands without a command, and a binding to a missing key
        ' fails only at run time.
        Dim groups = {ButtonManager.GetStrokesButtonInfo(), ButtonManager.GetDrawingButtonInfo(), ButtonManager.GetUtilitiesButtonInfo(), ButtonManager.GetBackgroundButtonInfo()}
        ' Buttons are gathered two levels deep, each group's children and theirs; anything nested
        ' further is not checked.
        Dim buttons = groups.SelectMany(Function(g) g.Children.Concat(g.Children.SelectMany(Function(c) c.Children))).ToList()
        Dim menuKeys = AttributeValues(Load("PageToolbar.xaml"), "Command", "^\{Binding Commands\[(.+)\]\}$")
        Assert.NotEmpty(menuKeys)
        ' Buttons whose Command is Nothing are skipped; each key is also the assertion message, so
        ' a failure names the missing command.
        Assert.All(buttons.Select(Function(b) b.Command).Where(Function(k) k IsNot Nothing).Concat(menuKeys), Sub(k) Assert.True(MainViewModel.Current.Commands.ContainsKey(k), k))
        ' A utility button without a name would pass itself to OpenUtilitiesCommand, which takes a String.
        Assert.All(buttons.Where(Function(b) b.Command = "utility.openutils"), Sub(b) Assert.IsType(Of String)(b.CommandParameter))
    End Sub

    <Fact>
    Public Sub EveryMenuHeaderIsInBothLanguages()
        Dim xaml As XNamespace = "http://schemas.microsoft.com/winfx/2006/xaml"
        ' Takes the x:Key of each top-level element of a resource dictionary; an element without
        ' one yields Nothing.
        Dim keysOf = Function(file As String) Load(file).Root.Elements().Select(Function(e) CStr(e.Attribute(xaml + "Key"))).ToList()
        Dim english = keysOf("Languages/en-US.xaml")
        ' Sorting both lists ordinally makes order irrelevant but keeps case and duplicates
        ' significant, so the two files must hold exactly the same keys.
        Assert.Equal(english.OrderBy(Function(k) k, StringComparer.Ordinal), keysOf("Languages/zh-CN.xaml").OrderBy(Function(k) k, StringComparer.Ordinal))
        Dim headers = AttributeValues(Load("PageToolbar.xaml"), "Header", "^\{DynamicResource (.+)\}$")
        Assert.NotEmpty(headers)
        ' Checking the headers against English alone is enough, because the previous assertion
        ' made both languages' key sets equal.
        Assert.All(headers, Sub(k) Assert.Contains(k, english))
    End Sub

    <Fact>
    Public Sub EveryBindingOfTheToolbarAndTheBoardWindowNamesAViewModelProperty()
        ' The views' DataContext is MainViewModel.Current; a path it lacks fails only at run time. Indexes are dropped.
        Dim docs = {Load("PageToolbar.xaml"), Load("ToolbarWindow.xaml")}
        ' The pattern keeps only the binding's path, up to the first comma or brace: "{Binding
        ' A.B, Mode=TwoWay}" yields "A.B".
        Dim paths = docs.SelectMany(Function(d) {"IsChecked", "Command", "CommandParameter", "Text"}.SelectMany(Function(a) AttributeValues(d, a, "^\{Binding ([^,}]+)"))).ToList()
        ' These two known paths prove the patterns matched something, so the loop below cannot
        ' pass on an empty list.
        Assert.Contains("ToolbarScale", paths)
        Assert.Contains("WaterMark", paths)
        For Each bindingPath In paths
            Dim type = GetType(MainViewModel)
            ' Indexers are stripped and each dotted part is looked up on the previous property's
            ' type, starting at MainViewModel: "Commands[x].Count" checks Commands, then Count on
            ' its type.
            For Each part In Regex.Replace(bindingPath, "\[[^\]]*\]", "").Split("."c)
                Dim [property] = type.GetProperty(part)
                ' A missing property fails with the whole binding path as the message, before the
                ' next line would dereference Nothing.
                Assert.True([property] IsNot Nothing, bindingPath)
                type = [property].PropertyType
            Next
        Next
    End Sub

End Class
