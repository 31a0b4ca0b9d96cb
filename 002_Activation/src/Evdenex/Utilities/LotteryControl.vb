Imports System.Windows
Imports System.Windows.Controls
Namespace Global.Evdenex.Utilities
''' <summary>
''' Draws a name at random from TextList and shows it as SelectText in FontEmSize. The pencil button opens the list
''' for editing, one name a line.
''' </summary>
Public Class LotteryControl
    Inherits UserControl

    Private ReadOnly _shown As New TextBlock With {.HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly _editor As New TextBox With {.AcceptsReturn = True, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto, .Visibility = Visibility.Collapsed}
    Private ReadOnly _random As New Random()
    Private _names As New NameList()
    Private _fontEmSize As Integer

    Public Sub New()
        Dim drawButton As New Button With {.Content = ChrW(&H25B6), .Width = 40, .Height = 28, .Margin = New Thickness(4)}
        Dim edit As New Button With {.Content = ChrW(&H270E), .Width = 40, .Height = 28, .Margin = New Thickness(4)}
        AddHandler drawButton.Click, Sub() Draw()
        AddHandler edit.Click, Sub() _editor.Visibility = If(_editor.IsVisible, Visibility.Collapsed, Visibility.Visible)
        AddHandler _editor.TextChanged, Sub() _names = _editor.Text
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Center}
        buttons.Children.Add(drawButton)
        buttons.Children.Add(edit)
        DockPanel.SetDock(buttons, Dock.Bottom)
        Dim panel As New DockPanel()
        panel.Children.Add(buttons)
        Dim shownOrEdited As New Grid()
        shownOrEdited.Children.Add(_shown)
        shownOrEdited.Children.Add(_editor)
        panel.Children.Add(shownOrEdited)
        Content = panel
    End Sub

    ''' <summary>
    ''' The names to draw from.
    ''' </summary>
    Public Property TextList As NameList
        Get
            Return _names
        End Get
        Set(value As NameList)
            _editor.Text = value
        End Set
    End Property

    ''' <summary>
    ''' The name drawn last, or Nothing before the first draw.
    ''' </summary>
    Public Property SelectText As String

    Public Property FontEmSize As Integer
        Get
            Return _fontEmSize
        End Get
        Set(value As Integer)
            _fontEmSize = value
            If value > 0 Then _shown.FontSize = value
        End Set
    End Property

    Private Sub Draw()
        _editor.Visibility = Visibility.Collapsed
        If _names.Count = 0 Then Return
        SelectText = _names(_random.Next(_names.Count))
        _shown.Text = SelectText
    End Sub
End Class

''' <summary>
''' A list of names, read from and written to text one name a line, as the settings keep it.
''' </summary>
Public Class NameList
    Inherits List(Of String)

    Public Shared Widening Operator CType(text As String) As NameList
        Dim names As New NameList()
        If text IsNot Nothing Then names.AddRange(text.Split({vbCr, vbLf}, StringSplitOptions.None).Select(Function(line) line.Trim()).Where(Function(line) line.Length > 0))
        Return names
    End Operator

    Public Shared Widening Operator CType(names As NameList) As String
        Return String.Join(vbCrLf, names.ToArray())
    End Operator
End Class
End Namespace
