' Evaluates token sequences by popping them from the top and using a second stack of Values for
' intermediate results. Number, list and variable tokens push a value. Each operation or function
' pops its operands and pushes its result. The Push overloads wrap numbers, lists, operations,
' functions and variable names in StackToken subclasses. Execution consumes the stack, so callers
' run a Clone and must set Variables first. Variables are consulted after the per-call parameters,
' and RightToLeft reverses operand order for prefix input.
Imports dratenex.Common
Imports dratenex.Calculate.Expressions

Namespace Calculate.Expressions
Public Class Stack
	Inherits System.Collections.Generic.Stack(Of StackToken)
	Implements Cloneable(Of Stack)

#Region " Constructors "
	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(ByVal collection As IEnumerable(Of StackToken))
		MyBase.New(collection)
	End Sub
#End Region

	''' <summary>
	''' Fallback variable values, checked after the per-call parameters. Clone leaves this unset, so
	''' it must be assigned before Execute.
	''' </summary>
	Public Property Variables As Dictionary(Of String, Values)
	''' <summary>
	''' Set for prefix input, which Execute reads from right to left: the operands of an operation
	''' or function then come off leftmost first.
	''' </summary>
	Public Property RightToLeft As Boolean
#Region " Inherited "
#Region " Push "
	''' <summary>
	''' A number becomes a one-element Values inside a ListToken, so 5 executes as the list [5]. No
	''' NumberToken is created here.
	''' </summary>
	Public Overloads Sub Push(ByVal number As Double)
		Dim s As New Values
		s.Add(number)
		Push(New ListToken(s))
	End Sub
	Public Overloads Sub Push(ByVal list As Values)
		Push(New ListToken(list))
	End Sub
	Public Overloads Sub Push(ByVal operation As Operation)
		Push(New OperationToken(operation))
	End Sub
	Public Overloads Sub Push(ByVal [function] As [Function])
		Push(New FunctionToken([function]))
	End Sub
	Public Overloads Sub Push(ByVal variable As String)
		Push(New VariableToken(variable))
	End Sub
#End Region
#End Region

#Region " Execution "
	Public Function Execute(ByVal params As Dictionary(Of String, Values)) As Values
		' Holds intermediate results. Only operations and functions take values off it.
		Dim temp As New System.Collections.Generic.Stack(Of Values)
		Me.Params = params
		While Me.Count > 0
			Dim current As StackToken = Pop()
			Select Case True
				Case TypeOf current Is OperationToken
					Dim operation As Operation = CType(current, OperationToken).Operation
					' An operation whose operand count is not 1, 2 or 3 is popped with no effect.
					Select Case operation.NumberOfOperands
						Case 1
							temp.Push(operation.Perform(temp.Pop()))
						Case 2
							Dim operand2 As Values = temp.Pop()
							' operand2 was pushed last, so popping it first keeps the left operand
							' as operand1, as in a - b. Right to left, the left operand comes first.
							Dim operand1 As Values = temp.Pop()
							If RightToLeft Then temp.Push(operation.Perform(operand2, operand1)) Else temp.Push(operation.Perform(operand1, operand2))
						Case 3
							Dim operand3 As Values = temp.Pop()
							Dim operand2 As Values = temp.Pop()
							Dim operand1 As Values = temp.Pop()
							temp.Push(operation.Perform(operand1, operand2, operand3))
					End Select
				Case TypeOf current Is FunctionToken
					Dim func As [Function] = CType(current, FunctionToken).Function
					Dim args As New List(Of Values)
					' Arguments come off in reverse: for lg(8, 2) the pops give 2 then 8, and
					' Reverse restores [8, 2]; right to left they come off in order. Popping an
					' empty temp throws InvalidOperationException.
					For i As Integer = 1 To func.ArgumentNumber
						args.Add(temp.Pop())
					Next
					If Not RightToLeft Then args.Reverse()
					temp.Push(func.Perform(args.ToArray()))
				' A NumberToken adds nothing to temp. Numbers arrive as ListToken through
				' Push(Double).
				Case TypeOf current Is NumberToken
				Case TypeOf current Is ListToken
					temp.Push(CType(current, ListToken).Numbers)
				Case TypeOf current Is VariableToken
					temp.Push(ResolveVariable(current.ToString))
			End Select
		End While
		' Exactly one value must remain. Postfix "3 4" leaves two and throws the overflow
		' exception, and an empty stack leaves none and throws the underflow one.
		If temp.Count < 1 Then Throw New OverflowException("Account stack underflow")
		If temp.Count > 1 Then Throw New OverflowException("Account stack overflow")
		Return temp.Pop()
	End Function
#End Region

#Region " Cloneable "
	''' <summary>
	''' ToArray lists the top first, so reversing and pushing in that order rebuilds the same top.
	''' The clone holds the same token objects, keeps RightToLeft and leaves Variables unset.
	''' </summary>
	Public Function Clone() As Stack Implements Cloneable(Of Stack).Clone
		Dim tokens() As StackToken = ToArray()
		Array.Reverse(tokens)
		Return New Stack(tokens) With {.RightToLeft = RightToLeft}
	End Function
	Public Function UntypedClone() As Object Implements ICloneable.Clone
		Return Clone()
	End Function
#End Region

#Region " Private "
	Private Property Params As Dictionary(Of String, Values)

	Private Function ResolveVariable(ByVal [var] As String) As Values
		' Params must not be Nothing, since ContainsKey is called on it. A parameter wins over a
		' variable of the same name.
		If Params.ContainsKey([var]) Then Return Params([var])
		' A name absent from both dictionaries, or still set to Nothing, was never assigned and
		' throws KeyNotFoundException.
		If Variables([var]) Is Nothing Then Throw New KeyNotFoundException(String.Format("Variable {0} is not defined.", [var]))
		Return Variables([var])
	End Function
#End Region

End Class

Public MustInherit Class StackToken
	Public MustOverride Overrides Function ToString() As String
End Class

Public Class NumberToken
	Inherits StackToken
	Public ReadOnly Number As Double
	Public Sub New(ByVal number As Double)
		Me.Number = number
	End Sub

	Public Overrides Function ToString() As String
		Return Number.ToString
	End Function
End Class
Public Class ListToken
	Inherits StackToken
	Public ReadOnly Numbers As Values
	Public Sub New(ByVal number As Values)
		Me.Numbers = number
	End Sub

	''' <summary>
	''' Writes each number on its own line, including a trailing line break.
	''' </summary>
	Public Overrides Function ToString() As String
		Dim s As New Text.StringBuilder
		For Each d As Double In Numbers
			s.AppendLine(d.ToString())
		Next
		Return s.ToString()
	End Function
End Class
Public Class OperationToken
	Inherits StackToken
	Public ReadOnly Operation As Operation
	Public Sub New(ByVal operation As Operation)
		Me.Operation = operation
	End Sub
	Public Overrides Function ToString() As String
		Return Operation.ToString()
	End Function
End Class
Public Class FunctionToken
	Inherits StackToken
	Public ReadOnly [Function] As [Function]
	Public Sub New(ByVal [function] As [Function])
		Me.Function = [function]
	End Sub

	Public Overrides Function ToString() As String
		Return [Function].ToString
	End Function
End Class
Public Class VariableToken
	Inherits StackToken
	Public ReadOnly Variable As String
	Public Sub New(ByVal variable As String)
		Me.Variable = variable
	End Sub

	''' <summary>
	''' The name is the key used in ParsedExpression.Variables and in ResolveVariable.
	''' </summary>
	Public Overrides Function ToString() As String
		Return Variable
	End Function
End Class
End Namespace
