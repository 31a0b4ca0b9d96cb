Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Namespace Global.Evdenex.Utilities.Calculator.Views
''' <summary>
''' A pocket calculator: a display over a pad of keys, worked by CalculatorEngine; the keyboard's digits, operators,
''' Enter, Backspace and Escape work it too.
''' </summary>
Public Class Calculator
    Inherits UserControl

    ''' <summary>
    ''' The keys are laid out row by row in a four-column grid: "C ← ± ÷", "7 8 9 ×", "4 5 6 -", "1
    ''' 2 3 +", then "0 . =" alone on the last row. Each string is exactly one that
    ''' CalculatorEngine.Press recognises.
    ''' </summary>
    Private Shared ReadOnly Keys As String() = {"C", "←", "±", "÷", "7", "8", "9", "×", "4", "5", "6", "-", "1", "2", "3", "+", "0", ".", "="}
    Private ReadOnly _engine As New CalculatorEngine()
    ''' <summary>
    ''' The text starts at "0" because the engine's Display also starts at "0", so the two agree
    ''' before any key is pressed.
    ''' </summary>
    Private ReadOnly _display As New TextBlock With {.FontSize = 28, .TextAlignment = TextAlignment.Right, .Margin = New Thickness(6), .Text = "0"}

    Public Sub New()
        Dim pad As New Primitives.UniformGrid With {.Columns = 4}
        For Each key As String In Keys
            ' A button that cannot take focus leaves keyboard focus on the control, so typed keys
            ' keep reaching OnTextInput and OnKeyDown after a click.
            Dim button As New Button With {.Content = key, .FontSize = 20, .Width = 56, .Height = 48, .Margin = New Thickness(2), .Focusable = False}
            AddHandler button.Click, Sub() Press(key)
            pad.Children.Add(button)
        Next
        Dim panel As New StackPanel With {.Margin = New Thickness(6)}
        panel.Children.Add(_display)
        panel.Children.Add(pad)
        Content = panel
        ' Its tool window (MainViewModel.CreateToolWindow) is transparent, and shows black with transparency off.
        Background = Media.Brushes.White
        ' The control takes focus once it is loaded, so typing works without clicking it first.
        Focusable = True
        AddHandler Loaded, Sub() Focus()
    End Sub

    ''' <summary>
    ''' Buttons and the keyboard both come through here; the TextBlock only ever mirrors the
    ''' engine's Display after each key.
    ''' </summary>
    Private Sub Press(key As String)
        _engine.Press(key)
        _display.Text = _engine.Display
    End Sub

    ''' <summary>
    ''' Typed characters go to the engine as they are, except "*", "/" and "," which are mapped to
    ''' its "×", "÷" and ".". The engine ignores any string that is neither a digit nor one of its
    ''' keys.
    ''' </summary>
    Protected Overrides Sub OnTextInput(e As TextCompositionEventArgs)
        MyBase.OnTextInput(e)
        Select Case e.Text
            Case "*" : Press("×")
            Case "/" : Press("÷")
            Case "," : Press(".")
            Case Else : Press(e.Text)
        End Select
    End Sub

    ''' <summary>
    ''' Enter, Backspace and Escape are handled here by their key codes, as "=", "←" and "C".
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        Select Case e.Key
            Case Key.Enter : Press("=")
            Case Key.Back : Press("←")
            Case Key.Escape : Press("C")
        End Select
    End Sub
End Class
End Namespace
