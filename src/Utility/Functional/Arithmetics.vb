Namespace Utility.Functional
    ''' <summary>
    ''' Provides utility methods for arithmetic routines.
    ''' </summary>
    ''' <remarks>
    ''' Some primitives here are not as sophisticated as one would hope them, still building in progress.
    ''' </remarks>
    Public Class Arithmetics

#Region "Arithmetic"
        ''' <summary>
        ''' Unary Minus (negation)
        ''' </summary>
        ''' <param name="a"></param>
        ''' <returns></returns>
        Public Shared Function op_UnaryNegation(ByVal a As Double) As Double
            Return -a
        End Function

        ''' <summary>
        ''' Binary Plus and Unary Plus
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_Addition(ByVal a As Double, ByVal b As Double) As Double
            Return a + b
        End Function

        ''' <summary>
        ''' Binary Minus and Unary Minus
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_Subtraction(ByVal a As Double, ByVal b As Double) As Double
            Return a - b
        End Function

        ''' <summary>
        ''' Binary Mutiply
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_Multiply(ByVal a As Double, ByVal b As Double) As Double
            Return a * b
        End Function

        ''' <summary>
        ''' Binary Divide
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_Division(ByVal a As Double, ByVal b As Double) As Double
            ' Division by zero on Double gives Infinity or NaN and does not throw, unlike the
            ' integer operations below.
            Return a / b
        End Function

        ''' <summary>
        ''' Integer division
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_IntegerDivision(ByVal a As Double, ByVal b As Double) As Double
            ' CLng rounds half to even before dividing: 7.5 \ 2 becomes 8 \ 2 = 4. A divisor that
            ' rounds to 0, such as 0.4, throws DivideByZeroException. Values outside the Long
            ' range throw OverflowException.
            Return CLng(a) \ CLng(b)
        End Function

        ''' <summary>
        ''' Modulus
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_Modulus(ByVal a As Double, ByVal b As Double) As Double
            ' The sign follows the dividend: -7 Mod 3 = -1. Operands are rounded first, so 2.5 Mod
            ' 2 becomes 2 Mod 2 = 0.
            Return CLng(a) Mod CLng(b)
        End Function

        ''' <summary>
        ''' Binary Exponent
        ''' </summary>
        ''' <param name="a">An expression of to the power of b.</param>
        ''' <param name="b">An expression of the power.</param>
        ''' <returns>[a] raised to the power of [b].</returns>
        Public Shared Function op_Exponent(ByVal a As Double, ByVal b As Double) As Double
            Return Math.Pow(a, b)
        End Function

#End Region

#Region "Bitwise"
        ''' <summary>
        ''' Shift left
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_LeftShift(ByVal a As Double, ByVal b As Double) As Double
            ' For Long, VB keeps only the low 6 bits of the shift count, so 1 << 65 gives 2.
            Return CLng(a) << CInt(b)
        End Function

        ''' <summary>
        ''' Shift right
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_RightShift(ByVal a As Double, ByVal b As Double) As Double
            Return CLng(a) >> CInt(b)
        End Function

        ''' <summary>
        ''' bitwise complement.
        ''' </summary>
        ''' <param name="a"></param>
        ''' <returns></returns>
        Public Shared Function op_OnesComplement(ByVal a As Double) As Double
            ' Two's complement on the rounded value: Not 5 = -6.
            Return Not CLng(a)
        End Function

        ''' <summary>
        ''' Bitwise and logiv
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_BitwiseAnd(ByVal a As Double, ByVal b As Double) As Double
            Return CLng(a) And CLng(b)
        End Function

        ''' <summary>
        ''' bitwise logical or
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_BitwiseOr(ByVal a As Double, ByVal b As Double) As Double
            Return CLng(a) Or CLng(b)
        End Function

        ''' <summary>
        ''' bitwise logical exclusionary or
        ''' </summary>
        ''' <param name="a"></param>
        ''' <param name="b"></param>
        ''' <returns></returns>
        Public Shared Function op_ExclusiveOr(ByVal a As Double, ByVal b As Double) As Double
            Return CLng(a) Xor CLng(b)
        End Function


        ''' <summary>
        ''' Factorial of a non-negative integral value.
        ''' </summary>
        ''' <param name="a"></param>
        ''' <returns></returns>
        Public Shared Function Factorial(ByVal a As Double) As Double
            Dim r As Double = 1

            ' Zero passes both checks and returns 1, because the loop never runs.
            If a < 0 Then
                Throw New ArithmeticException("Factorial: argument must be > 0.")
            ElseIf Math.IEEERemainder(a, 1) <> 0 Then
                Throw New ArithmeticException("Factorial: argument must be integral.")
            End If

            ' For a = 5 this gives 5 * 4 * 3 * 2 * 1 = 120. Above 170 the Double result becomes
            ' Infinity.
            While a > 0
                r *= a
                a -= 1
            End While

            Return r
        End Function
#End Region
    End Class
End Namespace
