Imports Evdenex.Utilities.Calculator
Imports Xunit

Public Class UtilitiesTests

    Private Shared Function Keys(ParamArray pressed As String()) As String
        ' Each key is pressed in order on one new engine, and the display is returned.
        Dim calculator As New CalculatorEngine()
        For Each key As String In pressed
            calculator.Press(key)
        Next
        Return calculator.Display
    End Function

    <Fact>
    Public Sub CalculatorWorksEachOperatorOnTheResultSoFar()
        ' Operators apply left to right with no precedence: (2 + 3) × 4 = 20, not 14.
        Assert.Equal("20", Keys("2", "+", "3", "×", "4", "="))
        ' A leading "." starts 0.x, and 0.1 + 0.2 must show exactly 0.3.
        Assert.Equal("0.3", Keys("0", ".", "1", "+", ".", "2", "="))
        Assert.Equal("-1.5", Keys("3", "-", "9", "÷", "4", "="))
    End Sub

    <Fact>
    Public Sub CalculatorEditsTheNumberShownAndTakesTheLastOperator()
        ' The second "." is ignored, giving 1.25; ← deletes the 5, and ± negates the 1.2 left.
        Assert.Equal("-1.2", Keys("1", ".", ".", "2", "5", "←", "±"))
        ' A later operator replaces the earlier one, so this computes 5 × 3.
        Assert.Equal("15", Keys("5", "+", "×", "3", "="))
        ' ← does not edit a shown result, while a digit after = starts a new number, as the next
        ' line shows.
        Assert.Equal("7", Keys("4", "+", "3", "=", "←"))
        Assert.Equal("9", Keys("4", "+", "3", "=", "9"))
        Assert.Equal("0", Keys("8", "+", "2", "C"))
    End Sub

    <Fact>
    Public Sub CalculatorShowsDivisionByZeroAsAnErrorUntilTheNextKey()
        ' Division by zero shows E, whether = or another operator completes it.
        Assert.Equal("E", Keys("1", "÷", "0", "="))
        Assert.Equal("E", Keys("0", "÷", "0", "+"))
        ' Any key after E continues without the error: a digit replaces it, and "+ 3 =" gives 3.
        Assert.Equal("7", Keys("1", "÷", "0", "=", "7"))
        Assert.Equal("3", Keys("1", "÷", "0", "=", "+", "3", "="))
    End Sub
End Class
