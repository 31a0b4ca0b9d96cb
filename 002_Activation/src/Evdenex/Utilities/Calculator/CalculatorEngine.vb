Imports System.Globalization
Namespace Global.Evdenex.Utilities.Calculator
''' <summary>
''' The arithmetic of the calculator, key by key, as a pocket calculator does it: each operator works on the result
''' so far ("2 + 3 × 4 =" is 20). Keys: the digits, ".", "+", "-", "×", "÷", "=", "±", "←" (last digit) and "C".
''' A result that is no number (a division by zero) shows "E" until the next key.
''' </summary>
Friend NotInheritable Class CalculatorEngine
    Private _pending As String
    Private _left As Double
    ' True when the next digit starts a new number rather than adding to the one shown.
    Private _fresh As Boolean = True

    Public Property Display As String = "0"

    Public Sub Press(key As String)
        If Display = "E" Then Clear()
        Select Case key
            Case "C"
                Clear()
            Case "←"
                If Not _fresh Then Display = If(Display.Length > 1, Display.Substring(0, Display.Length - 1), "0")
                If Display = "-" Then Display = "0"
            Case "±"
                Show(0 - Value())
            Case "+", "-", "×", "÷", "="
                ' Pressing one operator after another only changes the operator.
                If _pending IsNot Nothing AndAlso Not _fresh Then Show(Apply(_left, _pending, Value()))
                If Display = "E" Then Return
                _left = Value()
                _pending = If(key = "=", Nothing, key)
                _fresh = True
            Case "."
                If _fresh Then
                    Display = "0."
                    _fresh = False
                ElseIf Not Display.Contains(".") Then
                    Display &= "."
                End If
            Case Else
                If key.Length <> 1 OrElse Not Char.IsDigit(key(0)) Then Return
                Display = If(_fresh OrElse Display = "0", key, Display & key)
                _fresh = False
        End Select
    End Sub

    Private Sub Clear()
        Display = "0"
        _pending = Nothing
        _left = 0
        _fresh = True
    End Sub

    Private Function Value() As Double
        Return Double.Parse(Display, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Apply(left As Double, op As String, right As Double) As Double
        Select Case op
            Case "+" : Return left + right
            Case "-" : Return left - right
            Case "×" : Return left * right
            Case Else : Return left / right
        End Select
    End Function

    Private Sub Show(number As Double)
        ' Fifteen significant digits hide the binary rounding, so 0.1 + 0.2 shows 0.3.
        Display = If(Double.IsNaN(number) OrElse Double.IsInfinity(number), "E", number.ToString("G15", CultureInfo.InvariantCulture))
    End Sub
End Class
End Namespace
