' Tokenizes infix input with a single regular expression of named alternatives. For each match,
' GetTokenFromMatch finds the group that succeeded, checking names in the order of Tokens, and
' builds the matching token. Whitespace yields Nothing, which the base Scanner skips.
Imports dratenex.Calculate.Expressions

Namespace Calculate.Parser
    Public Class InfixScanner : Inherits Scanner

        Private ReadOnly Tokens() As String = New String() { _
            "Command", _
            "Const", _
            "Variable", _
            "Function", _
            "Number", _
            "WS", _
            "Op", _
            "OBR", _
            "CBR", _
            "Comma", _
            "Assign", _
            "Error" _
        }

        Public Sub New(ByVal input As String, _
                Optional ByVal start As Integer = 0)
            MyBase.New(input, start)
        End Sub

        Protected Overrides Function GetTokenFromMatch( _
                ByVal match As System.Text.RegularExpressions.Match _
                ) As Token
            For Each s As String In Tokens
                If match.Groups(s).Success() Then
                    Select Case s
                        Case "Command"
                            Return New CommandToken(match.Value)
                        Case "Const"
                            Return New NumberToken(ResolveConstant(match.Value))
                        Case "Variable"
                            Return New VariableToken(match.Value)
                        Case "Function"
                            Return New FunctionToken(match.Value)
                        Case "Number"
                            Return New NumberToken(match.Value)
                        Case "WS"
                            Return Nothing
                        Case "Op"
                            Return New OperationToken(match.Value)
                        Case "OBR"
                            Return New OpenBraceToken()
                        Case "CBR"
                            Return New CloseBraceToken()
                        Case "Comma"
                            Return New CommaToken()
                        Case "Assign"
                            Return New AssignToken()
                        Case "Error"
                            ' Position is the start of the unreadable text, and the Error group
                            ' takes the rest of the input, so scanning ends with this token.
                            Return New ErrorToken(Position)
                    End Select
                End If
            Next
            ' .. This should never happen. If a token occurred that does not
            '     exist, we have an error in `SearchPattern`
            Return New ErrorToken(Position)
        End Function

        Protected Overrides Function SearchPattern() As String
            ' Alternatives are tried left to right at each position, so their order settles
            ' conflicts. A lone "e" or "p" is a constant, while \b stops these from matching the
            ' start of a word such as "exp", which becomes a function. Multi-character operators
            ' come before the character class, so "**" is not two '*'. "1..3" gives Number 1, Op
            ' "..", Number 3, because a decimal point needs a digit after it. "2e3" is one Number
            ' worth 2000. Only a colon word at the start of the input is a command.
            Return "(?<Command>^:[a-z]+)(\b|$)" + _
                "|(?<Const>p|e|\u03C0|\u212F)\b" + _
                "|(?<Variable>\$[a-z][a-z0-9]*)" + _
                "|(?<Function>[a-z][a-z0-9]*)" + _
                "|(?<Number>\d+(\.\d+)?(E[-+]?\d+)?)" + _
                "|(?<WS>(\t| )+)" + _
                "|(?<Op>\*\*|<<|>>|\.\.|[-+|^*/\\%&?\!;:])" + _
                "|(?<OBR>\()" + _
                "|(?<CBR>\))" + _
                "|(?<Comma>,)" + _
                "|(?<Assign>=)" + _
                "|(?<Error>.+)"
        End Function

        <Global.System.Diagnostics.DebuggerHidden()> _
        Private Function ResolveConstant(ByVal input As String) As Double
            ' The input is lowercased first, so "P" and "E" resolve too; only texts the Const
            ' group matched arrive here.
            Select Case input.ToLower()
                Case "p", "π"
                    Return Math.PI

                Case "e", "ℯ"
                    Return Math.E
            End Select
            Return Double.NaN
        End Function
    End Class
End Namespace
