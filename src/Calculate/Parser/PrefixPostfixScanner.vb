' Reuses the infix pattern with two textual edits: a number may carry a leading sign, so "-3" is
' one token, and the ".." and ";" operators are dropped. The edits take effect only while the base
' pattern text matches them exactly.
Imports dratenex.Calculate.Expressions

Namespace Calculate.Parser
    Public Class PrefixPostfixScanner : Inherits InfixScanner
        Public Sub New(ByVal input As String, _
                Optional ByVal start As Integer = 0)
            MyBase.New(input, start)
        End Sub

        Protected Overrides Function SearchPattern() As String
            Return MyBase.SearchPattern().Replace( _
                                "?<Number>", "?<Number>[-+]?" _
                            ).Replace( _
                                "?<Op>\*\*|<<|>>|\.\.|[-+|^*/\\%&?\!;:]", _
                                "?<Op>\*\*|<<|>>|[-+|^*/\\%&?\!:]" _
                            )
        End Function
    End Class
End Namespace
