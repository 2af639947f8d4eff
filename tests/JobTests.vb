Imports Xunit

''' <summary>
''' One test a job of the calculator, typed at its prompt.
''' </summary>
Public Class JobTests
    <Fact>
    Public Sub StartShowsBannerHintAndPrompt()
        ' With no typed lines Run still sends ":quit", so r(0) holds only the start text printed
        ' before the first prompt.
        Dim r() As String = Run()
        Assert.StartsWith("dratenex v1.0.0", r(0))
        Assert.Contains("Copyright", r(0))
        Assert.EndsWith("Type ':help' for a help message!", r(0))
    End Sub

    <Fact>
    Public Sub InfixExpressionsListsAndRanges()
        Dim r() As String = Run("1+2*3", "(2 ** 3 + 6) / 7", "2 .. 1 : -0.2; exp(1); ln(e)", "1 .. 2 : 0")
        Assert.Equal("7", r(1))
        Assert.Equal("2", r(2))
        Assert.Equal("2 1.8 1.6 1.4 1.2 1 2.7183 1", r(3))
        Assert.Equal("Range: step must not be 0.", r(4))
    End Sub

    <Fact>
    Public Sub InfixOperatorsSignsAndConstants()
        ' Worked values: 7 \ 2 = 3, 8 - 3 - 2 = 3 and 8 / -2 * 4 = -16 evaluate left to right, -2
        ' ** 2 = -4 applies the power before the sign, and 2 ** -1 * 4 = 2.
        Dim r() As String = Run("7 \ 2; 7 % 3; 6 & 3; 6 | 3; 6 ^ 3; 1 << 3; 16 >> 2; 27 ? 3; !5; -2 ** 2; +4; 8 - 3 - 2; 8 / -2 * 4; 2 ** -1 * 4",
                                "π; ℯ; p * 0; e ** 0")
        Assert.Equal("3 1 2 7 5 8 4 3 -6 -4 4 3 -16 2", r(1))
        ' The single letters p and e give the same values as π and ℯ.
        Assert.Equal("3.1416 2.7183 0 1", r(2))
    End Sub

    <Fact>
    Public Sub BuiltInFunctions()
        ' lg takes the base as its second argument, so lg(8, 2) gives 3, while log(100) gives 2.
        Dim r() As String = Run("sin(0); cos(0); tan(0); exp(0); log(100); ln(e); lg(8, 2); sqrt(16); fact(5); fact(0)")
        Assert.Equal("0 1 0 1 2 1 3 4 120 1", r(1))
    End Sub

    <Fact>
    Public Sub PrefixModeTakesOperandsInOrder()
        ' "/ + ** 2 3 6 7" reads as (2 ** 3 + 6) / 7 = 2, and "- 5 2" gives 3, so the first
        ' operand comes first; the user function pf takes its arguments in the same order.
        Dim r() As String = Run(":def pf($a, $b) = $a - $b", ":mode prefix", "/ + ** 2 3 6 7", "- 5 2", "lg 8 2", "pf 10 3", ":mode infix")
        Assert.Equal("2 3 3 7", String.Join(" ", r(3), r(4), r(5), r(6)))
    End Sub

    <Fact>
    Public Sub PostfixModeTakesOperandsInOrder()
        ' ":m o" is a short form that switches to postfix; the unknown mode "sideways" prints
        ' r(7), and ":m i" switches back.
        Dim r() As String = Run(":def qf($a, $b) = $a - $b", ":m o", "2 3 ** 6 + 7 /", "5 2 -", "8 2 lg", "10 3 qf", ":mode sideways", ":m i")
        Assert.Equal("2 3 3 7", String.Join(" ", r(3), r(4), r(5), r(6)))
        Assert.Equal("You have entered no valid new mode. Type ':help mode' for more information.", r(7))
    End Sub

    <Fact>
    Public Sub UserFunctionSeesGlobalsAsTheyAreNow()
        ' h reads $k when it is called, not when it is defined: 3 * 2 = 6, then 3 * 10 = 30 after
        ' the reassignment.
        Dim r() As String = Run(":assign $k = 2", ":def h($x) = $x * $k", "h(3)", ":assign $k = 10", "h(3)")
        Assert.Equal("6", r(3))
        Assert.Equal("30", r(5))
    End Sub

    <Fact>
    Public Sub PrecisionChangesTheDisplay()
        ' r(5) belongs to ":prec middle", which is refused.
        Dim r() As String = Run(":prec high", "p", ":prec low", "p", ":prec middle")
        Assert.Equal("3.14159265358979", r(2))
        Assert.Equal("3.1416", r(4))
        Assert.Equal("You have entered no valid new precision. Type ':help prec' for more information.", r(5))
    End Sub

    <Fact>
    Public Sub AssignedVariableIsUsedInExpressions()
        ' $p2 is stored at full precision, so halving it gives p again at the high display
        ' precision.
        Dim r() As String = Run(":prec high", ":assign $p2 = 2 * p", "$p2 / 2; $p2", ":prec low")
        Assert.Equal("6.28318530717959", r(2))
        Assert.Equal("3.14159265358979 6.28318530717959", r(3))
    End Sub

    <Fact>
    Public Sub DefinedFunctionIsCalled()
        ' A successful :def prints nothing, a list argument gives one result per element (lg(8, 2)
        ' = 3, lg(16, 2) = 4), and defining an existing name a second time is refused.
        Dim r() As String = Run(":def log2($x) = lg($x, 2)", "log2(8; 16)", ":def log2($y) = $y")
        Assert.Equal("", r(1))
        Assert.Equal("3 4", r(2))
        Assert.Equal("The function does already exist. If you want to overwrite it, you have to delete it first.", r(3))
    End Sub

    <Fact>
    Public Sub UndefDeletesFunctionsAndVariables()
        ' After the first :undef, repeating it reports both names in the order they were typed,
        ' ":inspect user" no longer lists uf, and "3" is not a valid name.
        Dim r() As String = Run(":assign $u1 = 1", ":def uf($x) = $x", ":undef uf, $u1", "$u1", ":undef $u1, uf", ":inspect user", ":undef 3")
        Assert.Equal("Variable $u1 is not defined.", r(4))
        Assert.Equal("Variable $u1 is not defined. Function 'uf' is not defined.", r(5))
        Assert.DoesNotContain("uf", r(6).Split(" "c))
        Assert.Equal("The input was invalid. Type ':help undef' for further information.", r(7))
    End Sub

    <Fact>
    Public Sub InspectListsEachSection()
        ' Bare :inspect contains the whole function list of r(2) as well as the user variable
        ' $in1.
        Dim r() As String = Run(":assign $in1 = 1", ":inspect functions", ":inspect operators", ":inspect v", ":inspect", ":inspect nothing")
        Assert.Equal("sin cos tan exp log ln lg sqrt fact ans", r(2))
        Assert.StartsWith("+ - | ^ * / \ % & ** ? << >> + - ! ; .. :", r(3))
        Assert.Contains("$in1", r(4).Split(" "c))
        Assert.Contains(r(2), r(5))
        Assert.Contains("$in1", r(5).Split(" "c))
        Assert.Equal("You have entered no valid parameter. Type ':help inspect' for more information.", r(6))
    End Sub

    <Fact>
    Public Sub HelpForAllAndForOneCommand()
        ' The pieces are rejoined with "> " so the checks hold wherever the help text was split at
        ' that sequence.
        Dim all As String = String.Join("> ", Run(":help"))
        Assert.Contains("Valid commands are:", all)
        Assert.Contains("save s Saves user variables and functions to a file.", all)
        Dim r() As String = Run(":help mode", ":h nothing")
        Assert.StartsWith(":mode, :m", r(1))
        Assert.Contains(":mode infix|prefix|postfix", r(1))
        Assert.Equal("The command you entered does not exist.", r(2))
    End Sub

    <Fact>
    Public Sub ClearGivesThePromptBack()
        ' :clear leaves nothing in its piece, and the next line still evaluates.
        Dim r() As String = Run(":clear", "1")
        Assert.Equal("", r(1))
        Assert.Equal("1", r(2))
    End Sub

    <Fact>
    Public Sub QuitEndsTheProgram()
        ' Nothing after ":q" runs, so there are only three pieces: the start text, the output of
        ' "1", and an empty piece after the final prompt.
        Dim r() As String = Run("1", ":q", "2")
        Assert.Equal(3, r.Length)
        Assert.Equal("", r(2))
        ' The end of input ends it too.
        Console.SetIn(New IO.StringReader("1"))
        ' This input has no ":quit"; Main must return within 10 seconds once the input ends.
        Assert.True(Task.Run(AddressOf AppMain.Main).Wait(10000))
    End Sub

    <Fact>
    Public Sub AnsGivesEarlierResults()
        ' After 11 and 22 the answer ans(2) is 11 and is itself stored, so the answers, newest
        ' first, are 11, 22, 11 and ans(1; 3) gives 11 11.
        Dim r() As String = Run("11", "22", "ans(2)", "ans(1; 3)")
        Assert.Equal("11", r(3))
        Assert.Equal("11 11", r(4))
    End Sub
End Class
