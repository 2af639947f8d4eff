' Parses an infix expression by recursive descent and writes it to the given Stack in postfix
' order: operands are pushed as they are read, and each operator is pushed after its right
' operand. Each Prod_ function implements the grammar rule noted above it and returns False on
' failure. The rules nest so that ';' binds loosest, then '..', then + - | ^, then * / % \ &, then
' ** ? << >>, with signs, functions and brackets binding tightest. The first failure is recorded
' in Error through SetError, and TryParse succeeds only when the input has been consumed up to the
' end-of-stream token.
Option Strict On
Imports dratenex.Calculate.Expressions

Namespace Calculate.Parser
    Public Class InfixParser
        Private ReadOnly Expression As String, Scanner As Scanner, _
            Stack As Stack
        Private _error As ParseException

        <Global.System.Diagnostics.DebuggerHidden()> _
        Public Sub New(ByVal expression As String, _
                ByVal scanner As Scanner, ByVal stack As Stack)
            Me.Expression = expression
            Me.Scanner = scanner
            Me.Stack = stack
        End Sub
        <Global.System.Diagnostics.DebuggerHidden()> _
        Public Property [Error] As ParseException
            Get
                ' Reading Error may fetch the scanner's lookahead. If that token is an ErrorToken
                ' and nothing has been recorded yet, the getter records a ParseException at the
                ' token's start, taken from Position.Key.
                If _error Is Nothing AndAlso _
                        TypeOf Scanner.Lookahead Is ErrorToken Then
                    Dim ex As ErrorToken = DirectCast(Scanner.Lookahead, ErrorToken)
                    _error = New ParseException(ex.Position.Key, "Invalid symbol entered.")
                End If
                Return _error
            End Get
            Private Set(ByVal value As ParseException)
                _error = value
            End Set
        End Property

        ''' <summary>
        ''' Succeeds when a complete expression is followed by the end of input. Otherwise, unless
        ''' an error is already recorded, the leftover lookahead token names the cause. For "2 3"
        ''' the expression "2" parses and the NumberToken for 3 gives "Unexpected operand.". For
        ''' empty input the lookahead is end-of-stream, no case matches, and False is returned with
        ''' Error still Nothing.
        ''' </summary>
        Public Function TryParse() As Boolean
            If Prod_Expression() AndAlso TypeOf Scanner.Lookahead Is EndOfStreamToken Then _
                Return True
            If Me.Error IsNot Nothing Then _
                Return False

            ' .. Determine the cause of the parse error
            Select Case True
                Case TypeOf Scanner.Lookahead Is ErrorToken
                    Return SetError("Invalid symbol entered.")
                Case TypeOf Scanner.Lookahead Is NumberToken, _
                        TypeOf Scanner.Lookahead Is VariableToken
                    Return SetError("Unexpected operand.")
                Case TypeOf Scanner.Lookahead Is OpenBraceToken
                    Return SetError("Unexpected opening bracket.")
                Case TypeOf Scanner.Lookahead Is CloseBraceToken
                    Return SetError("Unexpected closing bracket.")
                Case TypeOf Scanner.Lookahead Is CommaToken
                    Return SetError("Unexpected comma.")
                Case TypeOf Scanner.Lookahead Is FunctionToken
                    Return SetError("Unexpected function call.")
                Case TypeOf Scanner.Lookahead Is OperationToken
                    Return SetError("Unexpected operator.")
            End Select

            Return False
        End Function

        ' .. Expression -> OuterExpression RExpression
        Private Function Prod_Expression() As Boolean
            If Not Prod_OuterExpression() OrElse Not Prod_RExpression() Then
                Return False ' .. Parse Error
            End If

            Return True ' .. Parse Successful
        End Function

        ' .. OuterExpression -> InnerExpression ROuterExpression
        Private Function Prod_OuterExpression() As Boolean
            If Not Prod_InnerExpression() OrElse Not Prod_ROuterExpression() Then
                Return False ' .. Parse Error
            End If

            Return True ' .. Parse Successful
        End Function

        ' .. InnerExpression -> Term RInnerExpression
        Private Function Prod_InnerExpression() As Boolean
            If Not Prod_Term() OrElse Not Prod_RInnerExpression() Then
                Return False ' .. Parse Error
            End If

            Return True ' .. Parse Successful
        End Function

        ' .. Term -> Factor RTerm
        Private Function Prod_Term() As Boolean
            ' .. If lookahead does not match a token of the fist set
            '    abort the parsing because of a parse error
            If Not Prod_Factor() OrElse Not Prod_RTerm() Then
                Return False
            End If

            Return True ' .. Test successful
        End Function

        ' .. Factor -> Token RFactor
        Private Function Prod_Factor() As Boolean
            If Not Prod_Token() OrElse Not Prod_RFactor() Then
                Return False ' .. Parse Error
            End If

            Return True ' .. Parse successful
        End Function

        ' .. RExpression -> ';' Expression
        '   | EMPTY
        Private Function Prod_RExpression() As Boolean
            Dim lookahead As OperationToken = TryCast(Scanner.Lookahead, OperationToken)

            If lookahead Is Nothing Then _
                Return True

            Select Case lookahead.Operation
                Case Operation.Semicolon
                    ' .. Match ';' and proceed, then push ';'
                    Scanner.Match(Of OperationToken)(lookahead)
                    If Not Prod_OuterExpression() Then _
                        Return SetError("Missing value in field enumeration.")
                    ' Each ';' is pushed after its right-hand part, so "1;2;3" pushes 1 2 ; 3 ;
                    ' and the lists are joined left to right.
                    Stack.Push(lookahead.Operation)
                    Return Prod_RExpression()
            End Select

            ' .. EMPTY
            Return True
        End Function

        ' .. ROuterExpression -> '..' InnerExpression ':' InnerExpression
        '   | '..' InnerExpression
        '   | EMPTY
        Private Function Prod_ROuterExpression() As Boolean
            Dim lookahead As OperationToken = TryCast(Scanner.Lookahead, OperationToken)

            If lookahead Is Nothing Then _
                Return True

            Select Case lookahead.Operation
                ' Unlike the other R-rules, this one does not repeat. The start was pushed by the
                ' caller's InnerExpression and the end and step follow, so "1..3" pushes 1 3 1 ..
                ' and DotDot receives start, end and step in that order.
                Case Operation.DotDot
                    '  .. Match `..` token and proceed
                    Scanner.Match(Of OperationToken)(lookahead)
                    If Not Prod_InnerExpression() Then _
                        Return SetError("Missing term.")
                    Dim t As OperationToken = TryCast(Scanner.Lookahead, OperationToken)

                    ' .. Match `:` then proceed
                    If t IsNot Nothing AndAlso t.Operation = Operation.Colon Then
                        Scanner.Match(Of OperationToken)(t)
                        If Not Prod_InnerExpression() Then _
                            Return SetError("Missing term.")

                    ' .. Push possible missing term
                    Else
                        ' A missing step defaults to 1, so DotDot always has three operands on the
                        ' stack.
                        Stack.Push(1.0R)
                    End If

                    Stack.Push(lookahead.Operation)
            End Select

            ' .. EMPTY
            Return True
        End Function

        ' .. RInnerExpression -> '+' InnerExpression
        '   | '-' InnerExpression
        '   | '|' InnerExpression
        '   | '^' InnerExpression
        '   | EMPTY
        Private Function Prod_RInnerExpression() As Boolean
            Dim lookahead As OperationToken = TryCast(Scanner.Lookahead, OperationToken)

            If lookahead Is Nothing Then _
                Return True

            Select Case lookahead.Operation
                Case Operation.Add, Operation.Subtract, _
                        Operation.BitwiseOr, Operation.BitwiseXor
                    ' .. Match operator and proceed, then push candidate
                    Scanner.Match(Of OperationToken)(lookahead)
                    ' The right operand is a whole Term, so "1+2*3" pushes 1 2 3 * + and the
                    ' product is formed first.
                    If Not Prod_Term() _
                        Then Return SetError("Missing operand.")
                    ' Pushing the operator after its right operand and then recursing makes these
                    ' operators left-associative: "8-3-2" pushes 8 3 - 2 -, which is (8-3)-2 = 3.
                    Stack.Push(lookahead.Operation)
                    Return Prod_RInnerExpression()
            End Select

            ' .. EMPTY
            Return True
        End Function

        ' .. RTerm -> '*' Factor
        '   | '/' Factor
        '   | '%' Factor
        '   | '\' Factor
        '   | '&' Factor
        '   | EMPTY
        Private Function Prod_RTerm() As Boolean
            Dim lookahead As OperationToken = TryCast(Scanner.Lookahead, OperationToken)

            If lookahead Is Nothing Then _
                Return True

            Select Case lookahead.Operation
                Case Operation.Multiply, Operation.Divide, _
                        Operation.IntegerDivide, _
                        Operation.Modulus, Operation.BitwiseAnd
                    ' .. Match valid operand if possible
                    Scanner.Match(Of OperationToken)(lookahead)
                    ' Only a Factor is parsed as the right operand, which keeps ** ? << >> binding
                    ' tighter than these operators.
                    If Not Prod_Factor() _
                        Then Return SetError("Missing operand.")
                    Stack.Push(lookahead.Operation)

                    ' .. Proceed
                    Return Prod_RTerm()
            End Select

            ' .. EMPTY
            Return True
        End Function

        ' .. RFactor -> '**' Token
        '   | '?' Token
        '   | '<<' Token
        '   | '>>' Token
        '   | EMPTY
        Private Function Prod_RFactor() As Boolean
            Dim lookahead As OperationToken = TryCast(Scanner.Lookahead, OperationToken)

            If lookahead Is Nothing Then _
                Return True

            Select Case lookahead.Operation
                Case Operation.Power, Operation.Root, _
                        Operation.BitShiftLeft, Operation.BitShiftRight
                    ' .. Match valid operand if possible
                    Scanner.Match(Of OperationToken)(lookahead)
                    ' The right operand is a single Token, so these operators are left-associative
                    ' too: "2**3**2" pushes 2 3 ** 2 ** and evaluates as (2**3)**2 = 64.
                    If Not Prod_Token() _
                        Then Return SetError("Missing operand.")
                    Stack.Push(lookahead.Operation)

                    ' .. Proceed
                    Return Prod_RFactor()
            End Select

            ' .. EMPTY
            Return True
        End Function

        ' .. Token -> '(' Expression ')'
        '   | '+' Factor
        '   | '-' Factor
        '   | FunctionName '(' ExpressionList ')'
        '   | NUMBER
        '   | VARIABLE
        Private Function Prod_Token() As Boolean
            ' A sign applies to a whole Factor, so "-2**2" becomes -(2**2) = -4, while "-2*3"
            ' negates only the 2.
            Dim current As Token = Scanner.Lookahead
            Select Case True
                       ' .. Opening brace
                Case TypeOf current Is OpenBraceToken
                    ' The Match results are ignored where the lookahead's type has already been
                    ' checked.
                    Scanner.Match(Of OpenBraceToken)()
                    If Not Prod_Expression() _
                        Then Return SetError("Missing expression.")
                    If Not Scanner.Match(Of CloseBraceToken)() _
                        Then Return SetError("Missing closing bracket.")
                       ' .. Unary Operator
                Case TypeOf current Is OperationToken
                    ' The scanner turns '+' and '-' into Add and Subtract, so here they are
                    ' swapped for the sign operations. Any operator that still needs two or three
                    ' operands, such as '*', is rejected before it is consumed, so the error
                    ' position is the operator itself.
                    Dim left As Operation = DirectCast( _
                          current, OperationToken).Operation
                    ' .. Check for plus and minus (may be unary here)
                    If left = Operation.Add Then
                        left = Operation.PositiveSign
                    ElseIf left = Operation.Subtract Then
                        left = Operation.NegativeSign
                    End If
                    ' .. Type check for unary operators
                    If left.NumberOfOperands <> 1 Then _
                        Return SetError("Unexpected binary or ternary operator operator.")
                    Scanner.Match(Of Token)(current)
                    If Not Prod_Factor() _
                        Then Return SetError("Missing expression.")
                    ' The sign is pushed after its Factor, so "-3" becomes 3 followed by
                    ' NegativeSign.
                    Stack.Push(left)
                       ' .. Function
                Case TypeOf current Is FunctionToken
                    Dim op As [Function]
                    Try
                        ' Any exception from ResolveFunction is reported as an unknown function.
                        op = Functions.ResolveFunction( _
                            DirectCast(current, FunctionToken).Function)
                    Catch e As Exception
                        Return SetError("Function '" + DirectCast(current, FunctionToken).Function + "' not found.")
                    End Try
                    Scanner.Match(Of FunctionToken)()
                    If Not Scanner.Match(Of OpenBraceToken)() _
                        Then Return SetError("Missing opening bracket.")
                    ' A function with ArgumentNumber n needs n-1 expressions, each followed by a
                    ' comma, and then a last expression before ')'. With n of 0 or 1, exactly one
                    ' argument is read. The arguments are pushed in order and the function after
                    ' them, so "f(1, 2)" pushes 1 2 f.
                    For i As Integer = 1 To op.ArgumentNumber - 1
                        If Not Prod_Expression() _
                            Then Return SetError("Missing expression.")
                        If Not Scanner.Match(Of CommaToken)() _
                            Then Return SetError("Missing comma (probably missing parameters).")
                    Next
                    If Not Prod_Expression() _
                        Then Return SetError("Missing expression.")
                    If Not Scanner.Match(Of CloseBraceToken)() _
                        Then Return SetError("Missing closing bracket.")
                    Stack.Push(op)
                       ' .. Number
                Case TypeOf current Is NumberToken
                    Scanner.Match(Of NumberToken)()
                    ' Numbers are pushed as their Double value and variables as their name string.
                    Stack.Push(DirectCast(current, NumberToken).Number)
                       ' .. Identifier Token
                Case TypeOf current Is VariableToken
                    Scanner.Match(Of VariableToken)()
                    Stack.Push(DirectCast(current, VariableToken).Variable)
                       ' .. Match none of the above
                Case Else
                    ' Nothing here can start a Token, for example end of input or ')'. No error is
                    ' set, so an enclosing rule or TryParse names the cause.
                    Return False
            End Select

            Return True
        End Function

        ''' <summary>
        ''' Keeps only the first error. When an inner rule fails, each enclosing rule calls SetError
        ''' again while unwinding, and this keeps the innermost, most specific message.
        ''' Scanner.Position is the index of the lookahead token, or the input length at the end.
        ''' </summary>
        <Global.System.Diagnostics.DebuggerHidden()> _
        Private Function SetError(ByVal message As String) As Boolean
            If Me.Error Is Nothing Then _
                Me.Error = New ParseException(Scanner.Position, message)
            Return False
        End Function
    End Class
End Namespace
