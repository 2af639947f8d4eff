' Splits input text into command, identifier and error tokens with one regular expression of named
' groups, and drops whitespace. The base Scanner takes its pattern from SearchPattern and turns
' each match into a token through GetTokenFromMatch, which returns Nothing for whitespace.
Namespace Calculate.Parser
    Public Class WordScanner : Inherits Scanner
        Private ReadOnly Tokens As String() = {"Command", "Identifier", "WS", "Error"}

        Public Sub New(input As String, Optional start As Integer = 0)
            MyBase.New(input, start)
        End Sub

        Protected Overrides Function GetTokenFromMatch(match As System.Text.RegularExpressions.Match) As Token
            ' Groups are tested in array order, and the first group that succeeded decides the
            ' token.
            For Each g As String In Tokens
                If match.Groups(g).Success Then
                    Select Case g
                        Case "Command"
                            Return New CommandToken(match.Value)
                        Case "Identifier"
                            Return New IdentifierToken(match.Value)
                        Case "WS"
                            Return Nothing
                        Case "Error"
                            Return New ErrorToken(Me.Position)
                    End Select
                End If
            Next
            
            ' Reached only when a match succeeded in none of the listed groups.
            Return New ErrorToken(Me.Position)
        End Function

        Protected Overrides Function SearchPattern() As String
            ' The ^ anchor ties Command to the start, so ":help" is a command only at the head of
            ' the input. Error's .+ takes the rest of the line.
            Return "(?<Command>^:[a-z]+)(\b|$)|(?<Identifier>[a-z]+)|(?<WS>(\t| )+)|(?<Error>.+)"
        End Function

    End Class
End Namespace
