Imports System.IO
Imports Xunit

Public Class SaveLoadTests
    <Fact>
    Public Sub SaveThenLoadGivesTheSameValuesAndFunctions()
        Dim file As String = Path.Combine(Path.GetTempPath(), "dratenex-saveload.sav")
        ' After :undef, :load restores $r as 1, 2.5, -3, so sq($r) gives 1 6.25 9; the 5.5511
        ' shows that $r3 reloads with the rounding of 0.1 + 0.2, not as exactly 0.3.
        Dim r() As String = Run(":assign $r = 1; 2.5; -3", ":assign $r3 = 0.1 + 0.2", ":def sq($x) = $x * $x", ":save in " & file,
                                ":undef $r, $r3, sq", ":load from " & file, "sq($r)", "($r3 - 0.3) * 10 ** 17")
        Assert.Equal("1 6.25 9", r(7))
        Assert.Equal("5.5511", r(8))
    End Sub

    <Fact>
    Public Sub NamesChooseWhatIsSavedAndLoaded()
        Dim file As String = Path.Combine(Path.GetTempPath(), "dratenex-names.sav")
        ' ":save (sf1)" with no "in" writes dratenex.sav in the working directory holding only the
        ' :def line, loading just ($sv1) leaves sf1 deleted, and saving an undefined $sv2 is
        ' reported.
        Dim r() As String = Run(":assign $sv1 = 4", ":def sf1($x) = $x + 1", ":save (sf1, $sv1) in " & file, ":save (sf1)",
                                ":undef sf1, $sv1", ":load ($sv1) from " & file, "$sv1", ":inspect user", ":save ($sv2)")
        Assert.Equal(New String() {":def sf1($x) = $x + 1"}, System.IO.File.ReadAllLines("dratenex.sav"))
        Assert.Equal("4", r(7))
        Assert.DoesNotContain("sf1", r(8).Split(" "c))
        Assert.Equal("Variable $sv2 is not defined.", r(9))
    End Sub

    <Fact>
    Public Sub UnreadableFileAndInvalidSyntax()
        ' The load error names the missing file, while square brackets and an unclosed parenthesis
        ' are refused as invalid syntax.
        Dim r() As String = Run(":load (sq) from missing.sav", ":save [sq]", ":load (sq")
        Assert.Contains("missing.sav", r(1))
        Assert.Equal("The input was invalid. Type ':help save' for further information.", r(2))
        Assert.Equal("The input was invalid. Type ':help load' for further information.", r(3))
    End Sub
End Class
