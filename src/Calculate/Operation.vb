' Defines the operators as shared instances, each holding its printed symbol and operand count,
' and evaluates them on Values. A token gets an instance by its symbol through Parse, which
' searches the shared fields by reflection. The parser pushes these instances in postfix order,
' and Perform later applies one to as many operands as NumberOfOperands says. The constructor is
' private, so the shared fields are the only instances. That lets equality be reference identity
' and lets Select Case Me dispatch on them.
Option Strict On
Imports dratenex.Calculate.Expressions

Namespace Calculate

    Public NotInheritable Class Operation
        ' .. Static fields indicating the different operations

        Public Shared ReadOnly Add As New Operation("+", 2)
        Public Shared ReadOnly Subtract As New Operation("-", 2)
        Public Shared ReadOnly BitwiseOr As New Operation("|", 2)
        Public Shared ReadOnly BitwiseXor As New Operation("^", 2)
        ''' <summary>
        ''' How many Values Perform reads from its array. The infix parser accepts an operator in
        ''' front of an operand only when this is 1.
        ''' </summary>
        Public ReadOnly NumberOfOperands As Integer
        Public Shared ReadOnly Multiply As New Operation("*", 2)
        Public Shared ReadOnly Divide As New Operation("/", 2)
        Public Shared ReadOnly IntegerDivide As New Operation("\", 2)
        Public Shared ReadOnly Modulus As New Operation("%", 2)
        Public Shared ReadOnly BitwiseAnd As New Operation("&", 2)
        Public Shared ReadOnly Power As New Operation("**", 2)
        Public Shared ReadOnly Root As New Operation("?", 2)
        Public Shared ReadOnly BitShiftLeft As New Operation("<<", 2)
        Public Shared ReadOnly BitShiftRight As New Operation(">>", 2)

        ''' <summary>
        ''' The leading space keeps these symbols distinct from binary '+' and '-', so parsing "+"
        ''' always yields Add and the parser swaps in the sign itself. ToString trims the space, so
        ''' both print alike.
        ''' </summary>
        Public Shared ReadOnly PositiveSign As New Operation(" +", 1)
        Public Shared ReadOnly NegativeSign As New Operation(" -", 1)
        Public Shared ReadOnly Negate As New Operation("!", 1)

        Public Shared ReadOnly Semicolon As New Operation(";", 2)
        Public Shared ReadOnly DotDot As New Operation("..", 3)
        Public Shared ReadOnly Colon As New Operation(":", 0)

        Private ReadOnly Representation As String

        Public Overrides Function ToString() As String
            Return Representation.Trim()
        End Function
        ' .. Equals, arguably too defined (just the two override methods
        '     should inherently make `==` work, this is for C#-knowhow a tradition).
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return Me = TryCast(obj, Operation)
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return Representation.GetHashCode()
        End Function

        Public Function Perform(ByVal ParamArray values() As Values) As Values
            ' Each Case compares through the Operation-to-Operation = operator, that is by
            ' reference. The caller must pass at least NumberOfOperands values, because no branch
            ' checks the array length.
            Select Case Me
                Case Add
                    Return values(0) + values(1)
                Case Subtract
                    Return values(0) - values(1)
                Case BitwiseOr
                    Return values(0) Or values(1)
                Case BitwiseXor
                    Return values(0) Xor values(1)

                Case Multiply
                    Return values(0) * values(1)
                Case Divide
                    Return values(0) / values(1)
                Case IntegerDivide
                    Return values(0) \ values(1)
                Case Modulus
                    Return values(0) Mod values(1)
                Case BitwiseAnd
                    Return values(0) And values(1)

                Case Power
                    Return values(0) ^ values(1)
                Case Root
                    ' A root is a power with the reciprocal exponent: 27 ? 3 becomes 27 ^ (1/3),
                    ' which is 3.
                    Return values(0) ^ (1 / values(1))
                Case BitShiftLeft
                    Return Expressions.Values.op_LeftShift(values(0), values(1))
                Case BitShiftRight
                    Return Expressions.Values.op_RightShift(values(0), values(1))

                Case PositiveSign
                    Return values(0)
                Case NegativeSign
                    Return -values(0)
                Case Negate
                    Return Not values(0)

                Case DotDot
                    Dim v As Double, i As New Values(), start, _
                        [step], [end] As Double
                    ' Only the first element of each operand is used. For "1..10:3" the start is
                    ' 1, the end 10 and the step 3, giving 1, 4, 7, 10. The infix parser supplies
                    ' a step of 1 when ':' is absent.
                    start = values(0)(0)
                    [end] = values(1)(0)
                    [step] = values(2)(0)
                    ' A zero step would never get past the end.
                    If [step] = 0 AndAlso start <= [end] Then _
                        Throw New ArithmeticException("Range: step must not be 0.")
                    ' VB's For counts down with a negative step, so 5..1:-1 yields 5, 4, 3, 2, 1.
                    ' When the end already lies behind the start in the step's direction, the loop
                    ' yields an empty Values.
                    For v = start To [end] Step [step]
                        i.Add(v)
                    Next
                    Return i
                Case Colon
                    Return Nothing
                Case Semicolon
                    ' A new Values is built from the first operand and gets the second operand's
                    ' elements appended, so "1;2;3" gives 1, 2, 3.
                    Dim s As New Values(values(0))
                    s.AddRange(values(1))
                    Return s
                Case Else
                    Return New Values()
            End Select
        End Function

        ' .. Operators for equals and not equals with strings work as expected

        <System.Diagnostics.DebuggerHidden()> _
        Public Shared Operator =(ByVal lhs As Operation, ByVal rhs As Operation) As Boolean
            ' A non-Operation argument reaches here as Nothing through the TryCast in Equals, so
            ' Equals returns False for it.
            Return lhs Is rhs
        End Operator
        <System.Diagnostics.DebuggerHidden()> _
        Public Shared Operator <>(ByVal lhs As Operation, ByVal rhs As Operation) As Boolean
            Return Not lhs Is rhs
        End Operator
        <System.Diagnostics.DebuggerHidden()> _
        Public Shared Operator =(ByVal lhs As Operation, ByVal rhs As String) As Boolean
            ' Symbol comparisons ignore case and use the untrimmed representation, so NegativeSign
            ' equals " -" but not "-".
            Return String.Compare(lhs.Representation, rhs, True) = 0
        End Operator
        <System.Diagnostics.DebuggerHidden()> _
        Public Shared Operator <>(ByVal lhs As Operation, ByVal rhs As String) As Boolean
            Return Not String.Compare(lhs.Representation, rhs, True) = 0
        End Operator
        <System.Diagnostics.DebuggerHidden()> _
        Public Shared Operator =(ByVal lhs As String, ByVal rhs As Operation) As Boolean
            Return String.Compare(lhs, rhs.Representation, True) = 0
        End Operator
        <System.Diagnostics.DebuggerHidden()> _
        Public Shared Operator <>(ByVal lhs As String, ByVal rhs As Operation) As Boolean
            Return Not String.Compare(lhs, rhs.Representation, True) = 0
        End Operator

        ''' <summary>
        ''' Throws a ParseException at position 0 when no operation has the given symbol, for
        ''' example "=".
        ''' </summary>
        Public Shared Function Parse(ByVal op As String) As Operation
            Dim ret As Operation = Nothing
            If Not TryParse(op, ret) Then _
                Throw New ParseException(0)
            Return ret
        End Function

        Public Shared Function TryParse( _
                ByVal op As String, ByRef ret As Operation) _
                As Boolean
            ' Enumerates the public shared fields, all of which hold Operation instances, and
            ' returns the first whose symbol equals op ignoring case. No two symbols are the same,
            ' so the order in which reflection lists the fields does not change the result.
            With GetType(Operation)
                Dim m() As System.Reflection.MemberInfo = .FindMembers( _
                        System.Reflection.MemberTypes.Field, _
                        System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public, _
                        Nothing, Nothing), var As System.Reflection.MemberInfo, _
                        tmp As Operation
                For Each var In m
                    tmp = DirectCast(.InvokeMember(var.Name, _
                            System.Reflection.BindingFlags.Static Or System.Reflection.BindingFlags.Public Or _
                            System.Reflection.BindingFlags.GetField, Nothing, Nothing, Nothing), Operation)
                    If String.Compare(op, tmp.Representation, True) = 0 Then
                        ret = tmp
                        Return True
                    End If
                Next
            End With
            Return False
        End Function

        Private Sub New(ByVal representation As String, ByVal number_of_operands As Integer)
            Me.Representation = representation
            Me.NumberOfOperands = number_of_operands
        End Sub

    End Class
End Namespace
