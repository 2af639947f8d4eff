Namespace Utility.Functional
''' <summary>
''' List operations in functional style.
''' See also http://www.haskell.org/ghc/docs/latest/html/libraries/base/Prelude.html
''' </summary>
Public Module FirstClassFunctions
    ''' <summary>
    ''' Wrapped in a named function so it can be passed through AddressOf as a BinaryOperation.
    ''' Inside a fold both operands are already evaluated, so there is no short-circuit.
    ''' </summary>
    Private Function [AndAlso](ByVal a As Boolean, ByVal b As Boolean) As Boolean
        Return a AndAlso b
    End Function

    Private Function [OrElse](ByVal a As Boolean, ByVal b As Boolean) As Boolean
        Return a OrElse b
    End Function

    #Region "Boolean list operation"
    ''' <summary>
    ''' Conjunction of a Boolean list. True if the list is empty (and).
    ''' </summary>
    ''' <param name="l">A list of Boolean values</param>
    ''' <returns></returns>
    Public Function [And](ByVal l As List(Of Boolean)) As Boolean
        ' True is the seed, so an empty list yields True. Every element is combined; the fold does
        ' not stop at the first False.
        Return FoldRight(l, True, AddressOf [AndAlso])
    End Function

    ''' <summary>
    ''' Disjunction of a Boolean list. False if the list is empty (or).
    ''' </summary>
    ''' <param name="l">A list of Boolean values</param>
    ''' <returns></returns>
    Public Function [Or](ByVal l As List(Of Boolean)) As Boolean
        ' False is the seed, so an empty list yields False.
        Return FoldRight(l, False, AddressOf [OrElse])
    End Function

    ''' <summary>
    ''' Applies the predicate function to all elements in the list,
    ''' returns true if any test yields true.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="l"></param>
    ''' <param name="p"></param>
    ''' <returns></returns>
    Public Function Any(Of T)(ByVal l As List(Of T), ByVal p As Predicate(Of T)) As Boolean
        ' The predicate runs on every element before the results are combined, so there is no
        ' early exit and every side effect happens.
        Return [Or](Map(Of T, Boolean)(l, p))
    End Function

    ''' <summary>
    ''' Applies the predicate function to all elements in the list
    ''' returns true if all tests yield true.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="l"></param>
    ''' <param name="p"></param>
    ''' <returns></returns>
    Public Function All(Of T)(ByVal l As List(Of T), ByVal p As Predicate(Of T)) As Boolean
        ' An empty list yields True, because the result comes from And.
        Return [And](Map(Of T, Boolean)(l, p))
    End Function
    #End Region

    ''' <summary>
    ''' Traverses the list from left to right and applies the binary operation with 
    ''' the accumulator.
    ''' </summary>
    ''' <typeparam name="A">Return (results) type</typeparam>
    ''' <typeparam name="B">Input list type</typeparam>
    ''' <param name="l">The list to be traversed.</param>
    ''' <param name="v">The initial value for accumulator.</param>
    ''' <param name="op">The binary operation</param>
    ''' <returns></returns>
    <System.Runtime.CompilerServices.Extension()> _
    Public Function FoldLeft(Of A, B)(ByVal l As List(Of B), ByVal v As A, ByVal op As BinaryOperation(Of A, B, A)) As A
        ' Starts from v and combines left to right. With subtraction, {1, 2, 3} and v = 10 give
        ' ((10 - 1) - 2) - 3 = 4. An empty list returns v unchanged.
        Dim r As A = v
        For i As Integer = 0 To l.Count - 1
            r = op(r, l(i))
        Next
        Return r
    End Function

    ''' <summary>
    ''' Traverses the list from right to left and applies the binary operation with
    ''' the accumulator.
    ''' </summary>
    ''' <typeparam name="A">The list type</typeparam>
    ''' <typeparam name="B">Return type</typeparam>
    ''' <param name="l">The list to be traversed</param>
    ''' <param name="v">The initial value for accumulator</param>
    ''' <param name="op">The binary operation</param>
    ''' <returns></returns>
    ''' <remarks>(foldr → reduce)</remarks>
    Public Function FoldRight(Of A, B)(ByVal l As List(Of A), ByVal v As B, ByVal op As BinaryOperation(Of A, B, B)) As B
        ' Starts from v and combines right to left. With subtraction, {1, 2, 3} and v = 10 give 1
        ' - (2 - (3 - 10)) = -8. An empty list returns v unchanged.
        Dim r As B = v
        For i As Integer = l.Count - 1 To 0 Step -1
            r = op(l(i), r)
        Next
        Return r
    End Function

    ''' <summary>
    ''' Applies the function to all elements in the list. (see <see cref="List(Of T).ConvertAll(Of TOutput)(Converter(Of T, TOutput))"/>)
    ''' </summary>
    ''' <typeparam name="I">Input</typeparam>
    ''' <typeparam name="O">Output</typeparam>
    ''' <param name="a"></param>
    ''' <param name="op"></param>
    ''' <returns></returns>
    Public Function Map(Of I, O)(ByVal a As List(Of I), ByVal op As UnaryOperation(Of I, O)) As List(Of O)
        Dim r As New List(Of O)
        For Each x As I In a
            r.Add(op(x))
        Next
        Return r
    End Function

    ''' <summary>
    ''' Applies the function to all elements in the list.
    ''' </summary>
    ''' <typeparam name="I">Input</typeparam>
    ''' <typeparam name="O">Output</typeparam>
    ''' <param name="a"></param>
    ''' <param name="op"></param>
    ''' <returns></returns>
    Public Function Map(Of I, O)(ByVal a As List(Of I), ByVal op As [Delegate]) As List(Of O)
        Dim r As New List(Of O)
        For Each x As I In a
            ' The delegate is bound only at run time. It must take exactly one argument that
            ' accepts I, and its result must convert to O; otherwise the call throws.
            r.Add(CType(op.DynamicInvoke(New Object() {x}), O))
        Next
        Return r
    End Function

    ''' <summary>
    ''' Applies the binary operation to each element of the list, with the value
    ''' as the right operand, and collects the results
    ''' </summary>
    ''' <typeparam name="A"></typeparam>
    ''' <typeparam name="B"></typeparam>
    ''' <typeparam name="C"></typeparam>
    ''' <param name="l"></param>
    ''' <param name="v"></param>
    ''' <param name="op"></param>
    ''' <returns></returns>
    Public Function MapValueRight(Of A, B, C)(ByVal l As List(Of A), ByVal v As B, ByVal op As BinaryOperation(Of A, B, C)) As List(Of C)
        Dim r As New List(Of C)
        For Each i As A In l
            r.Add(op(i, v))
        Next
        Return r
    End Function

    ''' <summary>
    ''' Applies the binary operation to each element of the list, with the value
    ''' as the left operand, and collects the results
    ''' </summary>
    ''' <typeparam name="A"></typeparam>
    ''' <typeparam name="B"></typeparam>
    ''' <typeparam name="C"></typeparam>
    ''' <param name="l"></param>
    ''' <param name="v"></param>
    ''' <param name="op"></param>
    ''' <returns></returns>
    Public Function MapValueLeft(Of A, B, C)(ByVal l As List(Of A), ByVal v As B, ByVal op As BinaryOperation(Of B, A, C)) As List(Of C)
        Dim r As New List(Of C)
        For Each i As A In l
            r.Add(op(v, i))
        Next
        Return r
    End Function


    ''' <summary>
    ''' Takes two lists and returns a list of corresponding pairs. (zip)
    ''' </summary>
    ''' <typeparam name="A"></typeparam>
    ''' <typeparam name="B"></typeparam>
    ''' <typeparam name="C"></typeparam>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="op"></param>
    ''' <returns></returns>
    Public Function ZipWith(Of A, B, C)(ByVal x As List(Of A), ByVal y As List(Of B), ByVal op As BinaryOperation(Of A, B, C)) As List(Of C)
        Dim r As New List(Of C)
        Dim xi, yi As Integer
        xi = 0 : yi = 0

        ' The result is as long as the longer list, and the shorter list wraps around. For x = {1,
        ' 2, 3} and y = {10, 20} the pairs are (1, 10), (2, 20), (3, 10). If exactly one list is
        ' empty, the first index throws.
        Dim depth As Integer = If(x.Count > y.Count, x.Count, y.Count)
        For i As Integer = 1 To depth
            r.Add(op(x(xi), y(yi)))
            xi = (xi + 1) Mod x.Count
            yi = (yi + 1) Mod y.Count
        Next

        Return r
    End Function

    ''' <summary>
    ''' Takes n lists and returns a list of corresponding N-pairs. (zip)
    ''' </summary>
    ''' <typeparam name="I"></typeparam>
    ''' <typeparam name="O"></typeparam>
    ''' <param name="ls"></param>
    ''' <param name="op"></param>
    ''' <returns></returns>
    Public Function ZipWithN(Of I, O)(ByVal ls() As List(Of I), ByVal op As [Delegate]) As List(Of O)
        Dim r As New List(Of O)
        ' Each list gets its own cursor, which wraps independently.
        Dim cs(ls.Length - 1) As Integer
        Dim depth As Integer = 0
        For Each l As List(Of I) In ls
            If l.Count > depth Then
                depth = l.Count
            End If
        Next

        Dim xs As I(), k As Integer
        For z As Integer = 1 To depth
            ' A fresh array is built each round, so arrays already passed to op are not
            ' overwritten.
            xs = New I(ls.Length - 1) {}
            For k = 0 To ls.Length - 1
                xs(k) = ls(k)(cs(k))
                ' A shorter list restarts from its first element. An empty list among non-empty
                ' ones throws on indexing.
                cs(k) = (cs(k) + 1) Mod ls(k).Count
            Next
            ' The whole array is passed as one argument, so op must take a single I() parameter.
            r.Add(CType(op.DynamicInvoke(New Object() {xs}), O))
        Next

        Return r
    End Function

End Module
End Namespace
