Imports Xunit

''' <summary>
''' Mistakes print one line and the prompt comes back.
''' </summary>
Public Class ErrorTests
    ''' <summary>
    ''' The five outputs r(1) to r(5) follow the typed lines in order, and "1 +" and "1 = 2" print
    ''' the same invalid-input line, so r(3) is checked against r(2).
    ''' </summary>
    <Fact>
    Public Sub UnknownCommandAndInvalidExpression()
        Dim r() As String = Run(":foo", "1 +", "1 = 2", ":def bad($x) = 1 = 2", "bad(1)")
        Assert.StartsWith("Invalid command.", r(1))
        Assert.Equal("The input was invalid. Enter ':help' for information about valid statements.", r(2))
        Assert.Equal(r(2), r(3))
        Assert.EndsWith("Error: The expression is not formatted correctly.", r(4))
        Assert.StartsWith("Invalid command.", r(5))
    End Sub

    <Fact>
    Public Sub UnknownVariableIsReportedAndNothingIsStored()
        ' The failed ":assign $na = $nope" prints the same message as the plain expression, and
        ' r(3) shows that it created no $na.
        Dim r() As String = Run("$nope + 1", ":assign $na = $nope", "$na")
        Assert.Equal("Variable $nope is not defined.", r(1))
        Assert.Equal("Variable $nope is not defined.", r(2))
        Assert.Equal("Variable $na is not defined.", r(3))
    End Sub

    <Fact>
    Public Sub FailingArithmeticKeepsTheVariable()
        ' r(5) prints 5 from the first line because the failing reassignment leaves $k9 unchanged,
        ' and ans(100000) lies past the stored answers, so Answers.Item throws with that number in
        ' its message.
        Dim r() As String = Run(":assign $k9 = 5", ":assign $k9 = fact(-1)", "5 \ 0", "ans(100000)", "$k9")
        Assert.Equal("Factorial: argument must be > 0.", r(2))
        Assert.Equal("Attempted to divide by zero.", r(3))
        Assert.Equal("There is no answer 100000.", r(4))
        Assert.Equal("5", r(5))
    End Sub

    <Fact>
    Public Sub PostfixMistakes()
        ' In postfix, "1 +" lacks an operand, "1 2" leaves two values with no operator and "3
        ' nofun" names no function; the last line switches back to infix.
        Dim r() As String = Run(":mode postfix", "1 +", "1 2", "3 nofun", ":mode infix")
        Assert.Equal("Stack empty.", r(2))
        Assert.Equal("Account stack overflow", r(3))
        Assert.Equal("The function does not exist.", r(4))
    End Sub
End Class
