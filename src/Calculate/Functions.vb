' Defines callable functions and the shared registry of user-defined ones. A [Function] is either
' a built-in, recognised by its lower-case name in Perform, or a user function whose delegate
' evaluates a stored ParsedExpression. Functions.Add registers a user function under a name.
' ResolveFunction turns a name from the parser into a [Function], checking built-ins first, and
' Stack.Execute later calls Perform with the popped arguments. For a user function, ExecFunction
' binds those arguments to the parameter names and runs the body with them as parameters.
Imports dratenex.Calculate.Expressions
Imports dratenex.Common
Imports dratenex.Utility.Functional

Namespace Calculate
Public Class [Function]
	Public ReadOnly Name As String
	Public ReadOnly ArgumentNumber As Integer
	Public ReadOnly Params() As String
	Private ReadOnly fun As ExecuteFunction
	Private ReadOnly fun1 As ExecuteFunction1

	''' <summary>
	''' Used alone for built-ins, which carry no delegate and are recognised by Name in Perform.
	''' </summary>
	Public Sub New(ByVal name As String, ByVal argument_number As Integer)
		Me.Name = name
		Me.ArgumentNumber = argument_number
	End Sub
	Public Sub New(ByVal name As String, ByVal params() As String, ByVal [function] As ExecuteFunction)
		' ArgumentNumber is the count of parameter names, so Stack.Execute pops one value per
		' name.
		Me.New(name, params.Length)
		fun = [function]
		Me.Params = params
	End Sub
	Public Sub New(ByVal name As String, ByVal [function] As ExecuteFunction1)
		Me.New(name, 1)
		fun1 = [function]
	End Sub

	Public Overrides Function ToString() As String
		Return Name
	End Function

	Public Delegate Function ExecuteFunction(ByVal sender As [Function], ByVal values() As Values) As Values
	Public Delegate Function ExecuteFunction1(ByVal sender As [Function], ByVal value As Values) As Values

#Region " Physical Functions "
	''' <summary>
	''' Built-in names are tested before the delegates, so a [Function] whose Name matches one of
	''' them runs the built-in even if it holds a delegate. With no match and no delegate it returns
	''' an empty Values.
	''' </summary>
	Public Function Perform(ByVal ParamArray values() As Values) As Values
		Select Case Name
			Case "sin"
				Return New Values(FirstClassFunctions.Map(values(0), AddressOf System.Math.Sin))
			Case "cos"
				Return New Values(FirstClassFunctions.Map(values(0), AddressOf System.Math.Cos))
			Case "tan"
				Return New Values(FirstClassFunctions.Map(values(0), AddressOf System.Math.Tan))
			Case "exp"
				Return New Values(FirstClassFunctions.Map(values(0), AddressOf System.Math.Exp))
			Case "log"
				Return New Values(FirstClassFunctions.Map(values(0), AddressOf System.Math.Log10))
			Case "ln"
				Return New Values(FirstClassFunctions.Map(values(0), AddressOf System.Math.Log))
			Case "lg"
				' Divides the natural log of the first argument by that of the second, so the
				' second is the base. For one-number arguments, lg(8, 2) gives ln 8 / ln 2 = 3.
				Return New Values(FirstClassFunctions.Map(values(0), AddressOf System.Math.Log)) /
					   New Values(FirstClassFunctions.Map(values(1), AddressOf System.Math.Log))
			Case "sqrt"
				Return New Values(FirstClassFunctions.Map(values(0), AddressOf System.Math.Sqrt))
			Case "fact"
				Return New Values(FirstClassFunctions.Map(values(0), AddressOf Arithmetics.Factorial))
			Case "ans"
				Return Answers.Item(values(0))
		End Select
		If fun IsNot Nothing Then Return New Values(fun(Me, values))
		If fun1 IsNot Nothing Then Return New Values(fun1(Me, values(0)))
		Return New Values
	End Function
#End Region
#Region " Static Part "
	Public Shared Function KnownFunction(ByVal name As String) As [Function]
		' Lower-casing lets SIN or Sin resolve to the built-in. The new instance gets the
		' lower-case name that Perform matches, and each call builds a new instance.
		Select Case name.ToLower()
			Case "sin", "cos", "tan", "exp", "log", "ln", "sqrt", "fact", "ans"
				Return New [Function](name.ToLower, 1)
			Case "lg"
				Return New [Function](name.ToLower, 2)
		End Select
		Return Nothing
	End Function
#End Region
End Class

''' <summary>
''' Static registry of user functions keyed by name, plus each function's body keyed by its
''' [Function] instance. Both maps are shared, so every expression sees the same set.
''' </summary>
Public Class Functions
	Private Shared _functions As New Dictionary(Of String, [Function])
	Private Shared _user_functions As New Dictionary(Of [Function], ParsedExpression)

#Region " Static "
	Public Shared Function ResolveFunction(ByVal name As String) As [Function]
		Dim f As [Function] = [Function].KnownFunction(name)
		If f IsNot Nothing Then Return f
		' Store lookups are case-sensitive, unlike the built-in check, and a built-in name always
		' wins over a user function of the same name.
		If Not Store.ContainsKey(name) Then Throw New ArgumentException("The function does not exist.")
		Return Store(name)
	End Function
	Public Shared Function Contains(ByVal name As String) As Boolean
		' Covers user functions only, so built-in names return False.
		Return Store.ContainsKey(name)
	End Function
	''' <summary>
	''' The body of the user function; its text is the whole ':def' line.
	''' </summary>
	Public Shared Function Expression(ByVal name As String) As ParsedExpression
		' An unknown name throws KeyNotFoundException from the Store indexer.
		Return UserFunctions(Store(name))
	End Function

	Public Shared Sub Add(ByVal name As String, ByVal [params] As String(), ByVal exp As ParsedExpression)
		Dim func As New [Function](name, [params], AddressOf ExecFunction)
		' A duplicate name makes Dictionary.Add throw before UserFunctions is touched, so neither
		' map changes.
		Store.Add(name, func)
		UserFunctions.Add(func, exp)
	End Sub
	Public Shared Sub Remove(ByVal name As String)
		' Removing an unknown name does nothing.
		If Not Store.ContainsKey(name) Then Exit Sub
		' Uses the Function instance from Store as the key, since UserFunctions is keyed by that
		' instance.
		UserFunctions.Remove(Store(name))
		Store.Remove(name)
	End Sub
	Public Shared Function Iterator() As Dictionary(Of String, [Function]).KeyCollection.Enumerator
		' Enumerates user function names only, not the built-ins.
		Return Store.Keys.GetEnumerator
	End Function

	Public Shared Function ExecFunction(ByVal sender As [Function], ByVal ParamArray values() As Values) As Values
		' A sender no longer in UserFunctions, such as one removed after it was parsed, throws
		' KeyNotFoundException.
		Dim exp As ParsedExpression = UserFunctions(sender)
		Dim params As New Dictionary(Of String, Values)
		' Binds arguments to parameter names by position. For f with params x, y called with [2,
		' 3], x is 2 and y is 3, and these shadow variables of the same names in the body.
		For i As Integer = 0 To sender.ArgumentNumber - 1
			params.Add(sender.Params(i), values(i))
		Next

		Return exp.Execute(params)
	End Function
	Private Shared ReadOnly Property Store As Dictionary(Of String, [Function])
		Get
			Return _functions
		End Get
	End Property
	Private Shared ReadOnly Property UserFunctions As Dictionary(Of [Function], ParsedExpression)
		Get
			Return _user_functions
		End Get
	End Property
#End Region

#Region " Constructors "
	Public Sub New()

	End Sub
#End Region
End Class
End Namespace
