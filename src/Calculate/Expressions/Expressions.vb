' Turns expression text in infix, prefix or postfix notation into a token Stack that can be
' evaluated many times. A caller picks a format through the shared Parse or TryParse, which builds
' the matching Expression subclass. That subclass's TryParse scans the text and pushes tokens in
' the order Stack.Execute must pop them, then wraps the stack in a ParsedExpression. That object
' records each variable name found in the tokens. On each Execute it clones the stack, merges its
' own and the global variable values, and evaluates the clone with per-call parameters. A failure
' is stored in the instance's Error, and the shared TryParse also copies it to LastError.
Imports dratenex.Calculate.Parser
Imports dratenex.Common

Namespace Calculate.Expressions
''' <summary>
''' A parsed expression ready to run. The token stack itself is never evaluated, because each
''' Execute works on a clone, so one instance can be run any number of times.
''' </summary>
Public Class ParsedExpression
#Region " Fields "
	''' <summary>
	''' Maps each variable name to Nothing at construction. A value set here takes precedence over
	''' the global value during Execute, and a name that is still Nothing when evaluated throws
	''' KeyNotFoundException.
	''' </summary>
	Public ReadOnly Variables As New Dictionary(Of String, Values)
	Private ReadOnly Stack As Stack
	Private ReadOnly Expression As String
#End Region

#Region " Constructor "
	Public Sub New(ByVal expression As String, ByVal stack As Stack)
		Me.Stack = stack
		Me.Expression = expression
		' Duplicates are skipped, so a name used twice, as in x * x, gets one entry keyed by the
		' token's ToString.
		For Each token As StackToken In stack
			If TypeOf token Is VariableToken AndAlso Not Variables.ContainsKey(token.ToString) Then Variables.Add(token.ToString, Nothing)
		Next
	End Sub
#End Region

#Region " Execution "
	Public Function Execute() As Values
		' A Static local in an instance method, so one empty dictionary is made per instance and
		' reused. ResolveVariable calls ContainsKey on the parameters, so it needs a non-null
		' dictionary even when there are none.
		Static empty_params As New Dictionary(Of String, Values)
		Return Execute(empty_params)
	End Function

	Public Function Execute(ByVal params As Dictionary(Of String, Values)) As Values
		' Stack.Execute pops every token. Evaluating Stack itself would leave it empty, and a
		' second call would then end in the underflow exception.
		Dim st As Stack = Stack.Clone
		' The clone gets a copy of this dictionary, so values set in Variables win, and JoinTo fills
		' the others with the global values as they are now.
		st.Variables = New Dictionary(Of String, Values)(Variables)
		dratenex.Calculate.Variables.JoinTo(st.Variables)
		' params are checked first in ResolveVariable, so a parameter shadows both Variables and
		' the global value of the same name.
		Return st.Execute(params)
	End Function

	Public Overrides Function ToString() As String
		Return Expression
	End Function
#End Region
End Class
#Region " Exceptions "
''' <summary>
''' A parse failure that carries the scanner position where parsing stopped.
''' </summary>
Public Class ParseException
	Inherits Exception

	Private _position As Integer

#Region " Primary Constructor "
	Public Sub New(ByVal position As Integer, ByVal message As String)
		MyBase.New(message)
		Me.Position = position
	End Sub
#End Region
#Region " Redirected Constructors "
	Public Sub New(ByVal position As Integer)
		Me.New(position, "The expression is not formatted correctly.")
	End Sub
#End Region

	Public Property Position As Integer
		Get
			Return _position
		End Get
		Friend Set(value As Integer)
			_position = value
		End Set
	End Property
	''' <summary>
	''' Draws a caret under the failing position, then the message. Two leading spaces are added,
	''' plus one per Position, so Position 3 gives five spaces, then ^, a line break and "Error: "
	''' with the message.
	''' </summary>
	Public Overrides Function ToString() As String
		Dim s As String = "  "
		For i As Integer = 1 To Position
			s &= " "
		Next
		s &= "^"

		Return s & vbCrLf & "Error: " & Message
	End Function
End Class
#End Region
#Region " Expressions "
#Region " Portable "
''' <summary>
''' Base for the three notations. It holds the text and start offset and runs one subclass TryParse.
''' A subclass must set Error before returning False, because Parse throws whatever Error holds.
''' </summary>
Public MustInherit Class Expression
#Region " Fields "
	Private _expression As String
	Private _start As Integer
	Private _scanner As dratenex.Calculate.Parser.Scanner
	Private _stack As Stack
	Private _error As Exception
	''' <summary>
	''' Shared by all instances. Only the shared TryParse writes it, and only on failure, so after a
	''' success it still holds the previous error.
	''' </summary>
	Private Shared _last_error As Exception
#End Region

#Region " Properties "
	Public Property Expression As String
		Get
			Return _expression
		End Get
		Private Set(value As String)
			_expression = value
		End Set
	End Property
	Public Property Start As Integer
		Get
			Return _start
		End Get
		Private Set(value As Integer)
			_start = value
		End Set
	End Property
	Public Shared Property LastError As Exception
		Get
			Return _last_error
		End Get
		Private Set(value As Exception)
			_last_error = value
		End Set
	End Property
#End Region

#Region " Constructor "
	Public Sub New(ByVal expression As String, Optional ByVal start As Integer = 0)
		' Start is handed to each subclass's scanner together with the text.
		Me.Expression = expression
		Me.Start = start
	End Sub
#End Region

	Public Function Parse() As ParsedExpression
		Dim pe As ParsedExpression = Nothing
		' Unlike the shared TryParse, this path leaves LastError unchanged.
		If Not TryParse(pe) Then Throw [Error]
		Return pe
	End Function
	Public Shared Function Parse(ByVal expression As String, Optional ByVal start As Integer = 0, Optional format As ExpressionFormat = ExpressionFormat.Infix) As ParsedExpression
		Return ExpressionFromFormat(expression, start, format).Parse()
	End Function

	Public Shared Function TryParse(ByVal expression As String, ByVal format As ExpressionFormat, ByRef ret As ParsedExpression, Optional ByVal start As Integer = 0) As Boolean
		Dim x As Expression = ExpressionFromFormat(expression, start, format)
		If Not x.TryParse(ret) Then
			LastError = x.Error
			Return False
		End If
		Return True
	End Function
	Public Shared Function TryParse(ByVal expression As String, ByRef ret As ParsedExpression) As Boolean
		Return TryParse(expression, ExpressionFormat.Infix, ret)
	End Function

	Public MustOverride Function TryParse(ByRef ret As ParsedExpression) As Boolean

#Region " Protected "
	Protected Property Stack As Stack
		Get
			Return _stack
		End Get
		Set(value As Stack)
			_stack = value
		End Set
	End Property
	Protected Property [Error] As Exception
		Get
			Return _error
		End Get
		Set(ByVal value As Exception)
			_error = value
		End Set
	End Property
	Protected Property Scanner As Scanner
		Get
			Return _scanner
		End Get
		Set(ByVal value As Scanner)
			_scanner = value
		End Set
	End Property
#End Region
#Region " Private "
	Private Shared Function ExpressionFromFormat(ByVal expression As String, ByVal start As Integer,
												 ByVal format As ExpressionFormat) As Expression
		Select Case format
			Case ExpressionFormat.Infix
				Return New InfixExpression(expression, start)
			Case ExpressionFormat.Prefix
				Return New PrefixExpression(expression, start)
			Case ExpressionFormat.Postfix
				Return New PostfixExpression(expression, start)
		End Select
		' Any format value not listed above yields Nothing.
		Return Nothing
	End Function
#End Region
End Class
#End Region
Public Class InfixExpression
	Inherits Expression

#Region " Constructor "
	Public Sub New(ByVal expression As String, Optional ByVal start As Integer = 0)
		MyBase.New(expression, start)
	End Sub
#End Region

	Public Overrides Function TryParse(ByRef ret As ParsedExpression) As Boolean
		Scanner = New InfixScanner(Expression, Start)
		Dim temp_stack As New Stack
		Stack = New Stack
		' The parser fills temp_stack. Stack stays empty until parsing succeeds.
		Dim parser As New InfixParser(Expression, Scanner, temp_stack)
		If Not parser.TryParse() Then
			' A leftover token that the parser records no error for, such as "=", is reported
			' where it stands.
			[Error] = If(parser.[Error], New ParseException(Scanner.Position))
			ret = Nothing
			Return False
		End If
		' Reversing puts the first token the parser pushed on top, so Stack.Execute pops tokens in
		' the order the parser produced them.
		While temp_stack.Count <> 0
			Stack.Push(temp_stack.Pop())
		End While
		ret = New ParsedExpression(Expression, Stack)
		Return True
	End Function
End Class

Public Class PostfixExpression
	Inherits Expression

	Public Sub New(ByVal expression As String, Optional ByVal start As Integer = 0)
		MyBase.New(expression, start)
	End Sub

	''' <summary>
	''' Tokens are pushed in reading order and then reversed, so Execute meets them left to right.
	''' For "3 4 -" it takes 3, then 4, and the operation gets 3 as left operand and 4 as right,
	''' giving 3 - 4.
	''' </summary>
	Public Overrides Function TryParse(ByRef ret As ParsedExpression) As Boolean
		Scanner = New PrefixPostfixScanner(Expression, Start)
		Dim temp_stack As New Stack
		Stack = New Stack
		While Not TypeOf Scanner.Lookahead Is EndOfStreamToken
			Select Case True
				Case TypeOf Scanner.Lookahead Is Parser.OperationToken
					Dim operation As Operation = DirectCast(Scanner.Lookahead, Parser.OperationToken).Operation
					temp_stack.Push(operation)
				Case TypeOf Scanner.Lookahead Is Parser.FunctionToken
					' An unknown function name makes ResolveFunction throw ArgumentException. It
					' is not caught here, so it leaves TryParse instead of making it return False.
					Dim func As [Function] = Functions.ResolveFunction(DirectCast(Scanner.Lookahead, Parser.FunctionToken).Function)
					temp_stack.Push(func)
				Case TypeOf Scanner.Lookahead Is Parser.NumberToken
					temp_stack.Push(DirectCast(Scanner.Lookahead, Parser.NumberToken).Number)
				Case TypeOf Scanner.Lookahead Is Parser.VariableToken
					temp_stack.Push(DirectCast(Scanner.Lookahead, Parser.VariableToken).Variable)
				Case Else
					' Any other token kind ends the parse at the scanner's current position.
					[Error] = New ParseException(Scanner.Position, "An invalid symbol was entered.")
					ret = Nothing
					Return False
			End Select
			' Passing the lookahead to Match is the only step in the loop that can move it past
			' the current token.
			Scanner.Match(Scanner.Lookahead)
		End While
		While temp_stack.Count <> 0
			Stack.Push(temp_stack.Pop())
		End While
		ret = New ParsedExpression(Expression, Stack)
		Return True
	End Function
End Class

Public Class PrefixExpression
	Inherits Expression

	Public Sub New(ByVal expression As String, Optional ByVal start As Integer = 0)
		MyBase.New(expression, start)
	End Sub

	''' <summary>
	''' For "- 5 3" the pushes leave 3 on top. Execute takes 3, then 5, and with RightToLeft the
	''' operation gets (5, 3), giving 5 - 3.
	''' </summary>
	Public Overrides Function TryParse(ByRef ret As ParsedExpression) As Boolean
		Scanner = New PrefixPostfixScanner(Expression, Start)
		Stack = New Stack With {.RightToLeft = True}
		' Tokens go straight onto Stack with no reversal, so the rightmost token is on top and
		' Execute reads prefix input from right to left, taking each operand list leftmost first.
		While Not TypeOf Scanner.Lookahead Is EndOfStreamToken
			Select Case True
				Case TypeOf Scanner.Lookahead Is Parser.OperationToken
					Dim operation As Operation = DirectCast(Scanner.Lookahead, Parser.OperationToken).Operation
					Stack.Push(operation)
				Case TypeOf Scanner.Lookahead Is Parser.FunctionToken
					' As in the postfix case, an unknown name throws ArgumentException out of
					' TryParse.
					Dim func As [Function] = Functions.ResolveFunction(DirectCast(Scanner.Lookahead, Parser.FunctionToken).Function)
					Stack.Push(func)
				Case TypeOf Scanner.Lookahead Is Parser.NumberToken
					Stack.Push(DirectCast(Scanner.Lookahead, Parser.NumberToken).Number)
				Case TypeOf Scanner.Lookahead Is Parser.VariableToken
					Stack.Push(DirectCast(Scanner.Lookahead, Parser.VariableToken).Variable)
				Case Else
					[Error] = New ParseException(Scanner.Position, "An invalid symbol was entered.")
					ret = Nothing
					Return False
			End Select
			Scanner.Match(Scanner.Lookahead)
		End While
		ret = New ParsedExpression(Expression, Stack)
		Return True
	End Function
End Class
#End Region
End Namespace
