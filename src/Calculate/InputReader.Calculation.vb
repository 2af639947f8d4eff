Imports dratenex.Calculate.Expressions

Namespace Calculate

    Partial Public Class InputReader
        ''' <summary>
        ''' Parses and executes the expression that starts at start, records the result as the
        ''' latest answer and prints it. A computation cancelled with Ctrl+C gives Nothing and
        ''' records and prints nothing.
        ''' </summary>
        Public Function CalculateValues( _
                ByVal text As String, _
                ByVal start As Integer, _
                ByVal format As ExpressionFormat) As Values
            State = ActionState.Computation
            Dim result As Values = Expression.Parse(text, start, format).Execute()
            If State <> ActionState.Computation Then Return Nothing
            Answers.Add(result)
            FormatResult(result)
            Return result
        End Function

    End Class
End Namespace
