' Names the three operator placements an expression can take.
Namespace Calculate.Expressions
	Public Enum ExpressionFormat
        Infix
        Prefix
        Postfix
    End Enum
End Namespace
