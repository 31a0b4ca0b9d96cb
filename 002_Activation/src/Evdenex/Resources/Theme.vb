Imports System.Windows
Imports System.Windows.Media
Namespace Global.Evdenex.Resources
''' <summary>
''' A look of the program: the resource key of its name, and the colour sets it may be shown in.
''' </summary>
Public NotInheritable Class Theme
    Public Sub New(nameKey As String, ParamArray optionalColors As ThemeColor())
        Me.NameKey = nameKey
        Me.OptionalColors = New List(Of ThemeColor)(optionalColors)
    End Sub

    ''' <summary>The key of the theme's name in the language dictionaries.</summary>
    Public ReadOnly Property NameKey As String

    Public ReadOnly Property OptionalColors As List(Of ThemeColor)
End Class

''' <summary>
''' One colour set of a theme.
''' </summary>
Public NotInheritable Class ThemeColor
    Public Sub New(foreground As Color, background As Color, borderBrush As Color, borderThickness As Double)
        Me.Foreground = Frozen(foreground)
        Me.Background = Frozen(background)
        Me.BorderBrush = Frozen(borderBrush)
        Me.BorderThickness = New Thickness(borderThickness)
    End Sub

    Private Shared Function Frozen(color As Color) As Brush
        Dim brush As New SolidColorBrush(color)
        brush.Freeze()
        Return brush
    End Function

    Public ReadOnly Property Foreground As Brush
    Public ReadOnly Property Background As Brush
    Public ReadOnly Property BorderBrush As Brush
    Public ReadOnly Property BorderThickness As Thickness
End Class
End Namespace
