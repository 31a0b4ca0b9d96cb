Namespace Global.Evdenex.Controls.ColorPicker2

    ''' <summary>
    ''' A palette of colour swatches. Pointing at a swatch or clicking it raises PreviewColorChanged.
    ''' </summary>
    Public Class ColorPicker
        Inherits UniformGrid

        Public Event PreviewColorChanged(c As Color)
        Friend Event ColorPicked(c As Color)

        Public Sub New()
            Columns = 8
            For Each c In ColorHelper.GenStandardColors(32)
                Dim swatch As New Button With {.Width = 24, .Height = 24, .Margin = New Thickness(1), .Background = New SolidColorBrush(c)}
                AddHandler swatch.MouseEnter, Sub() RaiseEvent PreviewColorChanged(c)
                AddHandler swatch.Click, Sub()
                                             RaiseEvent PreviewColorChanged(c)
                                             RaiseEvent ColorPicked(c)
                                         End Sub
                Children.Add(swatch)
            Next
        End Sub

    End Class

    Public NotInheritable Class ColorHelper

        ''' <summary>
        ''' The first count colours of the standard palette: eight greys from white to black, then eight hues, then
        ''' the same hues darker by half for each further row.
        ''' </summary>
        Public Shared Function GenStandardColors(count As Integer) As List(Of Color)
            Dim hues = {Colors.Red, Colors.Orange, Colors.Yellow, Colors.Lime, Colors.Cyan, Colors.Blue, Colors.Purple, Colors.Magenta}
            Dim result As New List(Of Color)
            For i = 0 To 7
                Dim v = CByte(255 - i * 255 / 7)
                result.Add(Color.FromRgb(v, v, v))
            Next
            Dim factor = 1.0
            While result.Count < count
                For Each h In hues
                    result.Add(Color.FromRgb(CByte(h.R * factor), CByte(h.G * factor), CByte(h.B * factor)))
                Next
                factor /= 2
            End While
            Return result.GetRange(0, count)
        End Function

    End Class

    Public NotInheritable Class ColorPickerResources

        ''' <summary>The style of a context menu that shows colour pickers, in Themes/Generic.xaml.</summary>
        Public Shared ReadOnly ColorPickerContextMenuStyleKey As New ComponentResourceKey(GetType(ColorPickerResources), "ColorPickerContextMenuStyle")

    End Class

    ''' <summary>
    ''' Opens a colour picker below a button when it is clicked. Pointing at colours raises PreviewColorChanged;
    ''' clicking one selects it, closes the picker and raises SelectedColorChanged. Closing the picker without
    ''' a pick previews the selected colour again.
    ''' </summary>
    Public Class AttachColorPickerOnButton

        Private ReadOnly _popup As Popup
        Private _selectedColor As Color
        Private _picked As Boolean

        Public Event PreviewColorChanged(c As Color)
        Public Event SelectedColorChanged(oldColor As Color, newColor As Color)

        Public Sub New(button As ButtonBase)
            Dim picker As New ColorPicker
            _popup = New Popup With {
                .Child = New Border With {.Child = picker, .Background = Brushes.White, .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1)},
                .PlacementTarget = button,
                .StaysOpen = False}
            AddHandler button.Click, Sub()
                                         _picked = False
                                         _popup.Placement = SplitButtonService.Placement
                                         _popup.IsOpen = True
                                     End Sub
            AddHandler picker.PreviewColorChanged, Sub(c) RaiseEvent PreviewColorChanged(c)
            AddHandler picker.ColorPicked, Sub(c)
                                               _picked = True
                                               _popup.IsOpen = False
                                               SelectedColor = c
                                           End Sub
            AddHandler _popup.Closed, Sub()
                                          If Not _picked Then
                                              RaiseEvent PreviewColorChanged(_selectedColor)
                                          End If
                                      End Sub
        End Sub

        ''' <summary>Setting it, also to the same colour, raises SelectedColorChanged.</summary>
        Public Property SelectedColor As Color
            Get
                Return _selectedColor
            End Get
            Set(value As Color)
                Dim oldColor = _selectedColor
                _selectedColor = value
                RaiseEvent SelectedColorChanged(oldColor, value)
            End Set
        End Property

    End Class

End Namespace
