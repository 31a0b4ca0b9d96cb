Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Activation
Namespace Global.Evdenex.Carbon
''' <summary>
''' The carbon-paper window on the second screen: Copy screen asks its host (CarbonPaperAction "GetScreen") for a
''' picture of the board's screen and shows it; the user writes over it; Insert to page saves the ink to a file and
''' hands it on with the page background (InsertToPage): the copied picture, or white when none was copied.
''' </summary>
Public Class CarbonPaperWindow
    Inherits Window

    Public Event InsertToPage(pageContent As String, pageTitle As String)
    Public Event CarbonPaperAction(sender As Object, actionType As String, ByRef returnContent As Object)

    Private ReadOnly _screen As New Image With {.Stretch = Stretch.Fill}
    Private ReadOnly _ink As New InkCanvas With {.Background = Brushes.Transparent}
    Private _screenFile As String

    Public Sub New()
        WindowStyle = WindowStyle.None
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        Background = Brushes.White
        Dim bar As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Center, .VerticalAlignment = VerticalAlignment.Bottom, .Margin = New Thickness(12)}
        bar.Children.Add(CreateButton("Copy screen", AddressOf CopyScreen))
        bar.Children.Add(CreateButton("Clear", Sub() _ink.Strokes.Clear()))
        bar.Children.Add(CreateButton("Insert to page", AddressOf InsertInk))
        Dim layout As New Grid()
        layout.Children.Add(_screen)
        layout.Children.Add(_ink)
        layout.Children.Add(bar)
        Content = layout
    End Sub

    Private Shared Function CreateButton(text As String, action As Action) As Button
        Dim button As New Button With {.Content = text, .Padding = New Thickness(16, 8, 16, 8), .Margin = New Thickness(4)}
        AddHandler button.Click, Sub() action()
        Return button
    End Function

    Private Sub CopyScreen()
        Dim result As Object = Nothing
        RaiseEvent CarbonPaperAction(Me, "GetScreen", result)
        Dim file As String = TryCast(result, String)
        If String.IsNullOrEmpty(file) OrElse Not IO.File.Exists(file) Then Return
        Dim picture As New BitmapImage()
        picture.BeginInit()
        picture.CacheOption = BitmapCacheOption.OnLoad
        picture.UriSource = New Uri(file)
        picture.EndInit()
        _screen.Source = picture
        _screenFile = file
        _ink.Strokes.Clear()
    End Sub

    ''' <summary>
    ''' The background goes in the form the board reads (kind, separator, value), whose words are among the program's
    ''' hidden strings.
    ''' </summary>
    Private Sub InsertInk()
        Dim inkFile As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".isf")
        Using stream = File.Create(inkFile)
            _ink.Strokes.Save(stream)
        End Using
        Dim separator As String = Strings.Left(StringDecoder.GetString(-2143495053), 1)
        Dim background As String
        If _screenFile Is Nothing Then
            background = StringDecoder.GetString(-2143495045) & separator & Colors.White.ToString()
        Else
            background = StringDecoder.GetString(-2143495149) & separator & Uri.EscapeDataString(_screenFile)
        End If
        _ink.Strokes.Clear()
        RaiseEvent InsertToPage(inkFile, background)
    End Sub
End Class
End Namespace
