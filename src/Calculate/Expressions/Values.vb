Imports dratenex.Utility.Functional
Imports dratenex.Utility.Functional.Arithmetics

Namespace Calculate.Expressions
''' <summary>
''' A list of numbers treated as one operand; arithmetic on it works element by element.
''' </summary>
Public Class Values
	Inherits System.Collections.Generic.List(Of Double)

#Region " Constructors "
	''' <summary>
	''' Starts empty; elements are added through the inherited List methods.
	''' </summary>
	Public Sub New()
		MyBase.New()
	End Sub
	''' <summary>
	''' Copies the given sequence into the new list; every operator below builds its result through
	''' this constructor, so the operands themselves are never modified.
	''' </summary>
	Public Sub New(ByVal collection As IEnumerable(Of Double))
		MyBase.New(collection)
	End Sub
#End Region
	Private Function tos(Of T)(ByVal obj As T) As String
		Return obj.ToString
	End Function

	Public Overrides Function ToString() As String
		' Joins elements with ", ", so {1, 2.5} gives "1, 2.5" and an empty list gives "".
		Return Map(Of Double, String)(Me, AddressOf DToS).FoldLeft("", AddressOf CatComma)
	End Function

#Region " Conversions "
	Public Shared Widening Operator CType(ByVal values() As Double) As Values
		' The List constructor copies the array, so later changes to the array do not reach the
		' Values.
		Return New Values(values)
	End Operator
#End Region

#Region " Unary Operators "
#Region " -x "
	''' <summary>
	''' Negates each element into a new list, so {1, -2} gives {-1, 2}.
	''' </summary>
	Public Shared Operator -(ByVal lhs As Values) As Values
		Return New Values(Map(Of Double, Double)(lhs, AddressOf Arithmetics.op_UnaryNegation))
	End Operator
#End Region
#End Region
#Region " Binary Operators "
#Region " Arithmetic operators "
#Region " x + y "
	Public Shared Operator +(ByVal lhs As Values, ByVal rhs As Values) As Values
		' ZipWith pairs elements by index: {1, 2} + {10, 20} gives {11, 22}.
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_Addition))
	End Operator
#End Region
#Region " x - y "
	''' <summary>
	''' Subtracts by index in the same way as +, so {5, 7} - {1, 2} gives {4, 5}.
	''' </summary>
	Public Shared Operator -(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_Subtraction))
	End Operator
#End Region
#Region " x * y "
	''' <summary>
	''' Multiplies by index, so {2, 3} * {4, 5} gives {8, 15}.
	''' </summary>
	Public Shared Operator *(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_Multiply))
	End Operator
#End Region
#Region " x / y "
	''' <summary>
	''' Both sides here are lists paired by index; the overload below covers a plain Double
	''' numerator.
	''' </summary>
	Public Shared Operator /(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_Division))
	End Operator
	Public Shared Operator /(ByVal lhs As Double, ByVal rhs As Values) As Values
		' Lets a plain Double stand on the left of / with a list on the right.
		Return New Values(MapValueLeft(Of Double, Double, Double)(rhs, lhs, AddressOf Arithmetics.op_Division))
	End Operator
#End Region
#Region " x \ y "
	''' <summary>
	''' Pairs elements by index like the other binary operators; the rule for integer division on
	''' doubles is left to Arithmetics.op_IntegerDivision.
	''' </summary>
	Public Shared Operator \(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_IntegerDivision))
	End Operator
#End Region
#Region " x % y "
	''' <summary>
	''' Takes the remainder of each index pair through Arithmetics.op_Modulus.
	''' </summary>
	Public Shared Operator Mod(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_Modulus))
	End Operator
#End Region
#Region " x ^ y "
	''' <summary>
	''' Raises each left element to the right element at the same index through
	''' Arithmetics.op_Exponent.
	''' </summary>
	Public Shared Operator ^(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_Exponent))
	End Operator
#End Region
#End Region
#Region " Bit Operations "
#Region " x << y "
	''' <summary>
	''' These are plain shared functions rather than operators because Visual Basic requires the
	''' right operand of an overloaded &lt;&lt; or &gt;&gt; to be Integer, so a list of shift counts
	''' cannot use operator syntax and callers must invoke op_LeftShift and op_RightShift by name.
	''' </summary>
	Public Shared Function op_LeftShift(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_LeftShift))
	End Function
#End Region
#Region " x >> y "
	Public Shared Function op_RightShift(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_RightShift))
	End Function
#End Region
#Region " ~x "
	''' <summary>
	''' Applies Arithmetics.op_OnesComplement to each element, giving the list form of ~x.
	''' </summary>
	Public Shared Operator Not (ByVal lhs As Values) As Values
		Return New Values(Map(Of Double, Double)(lhs, AddressOf Arithmetics.op_OnesComplement))
	End Operator
#End Region
#Region " x And y "
	''' <summary>
	''' And, Or and Xor pair elements by index and leave the bit logic for each pair to Arithmetics.
	''' </summary>
	Public Shared Operator And(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_BitwiseAnd))
	End Operator
#End Region
#Region " x Or y "
	Public Shared Operator Or(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_BitwiseOr))
	End Operator
#End Region
#Region " x Xor y "
	Public Shared Operator Xor(ByVal lhs As Values, ByVal rhs As Values) As Values
		Return New Values(ZipWith(Of Double, Double, Double)(lhs, rhs, AddressOf Arithmetics.op_ExclusiveOr))
	End Operator
#End Region
#End Region
#End Region

	''' <summary>
	''' Double.ToString with no arguments uses the current culture, so 2.5 may print as "2,5" and
	''' then blur with the ", " separator used by ToString.
	''' </summary>
	Private Function DToS(ByVal d As Double) As String
		Return d.ToString
	End Function
	Private Function CatComma(ByVal a As String, ByVal b As String) As String
		' The fold starts from "", so the first element is taken without a leading separator.
		If (a = "") Then
			Return b
		Else
			Return a & ", " & b
		End If
	End Function
End Class
End Namespace
