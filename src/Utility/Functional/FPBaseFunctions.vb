Namespace Utility.Functional

    ''' <summary>
    ''' Operation with two inputs x and y returning a single output.
    ''' </summary>
    ''' <typeparam name="A"></typeparam>
    ''' <typeparam name="B"></typeparam>
    ''' <typeparam name="C"></typeparam>
    ''' <param name="x">The first input variable</param>
    ''' <param name="y">The second input variable</param>
    ''' <remarks>
    ''' Applies:<code>
    ''' Public Delegate Function BinaryOperation(Of A, B, C)(ByVal x As A, ByVal y As B) As C
    ''' </code></remarks>
    Public Delegate Function BinaryOperation(Of A, B, C)(ByVal x As A, ByVal y As B) As C

    ''' <summary>
    ''' Operation with single input and output. Transforms a value from the input domain
    ''' to output domain under the given operation.
    ''' </summary>
    ''' <typeparam name="I"></typeparam>
    ''' <typeparam name="O"></typeparam>
    ''' <param name="x">The input parameter</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Applies:<code>
    ''' Public Delegate Function UnaryOperation(Of I, O)(ByVal x As I) As O
    ''' </code></remarks>
    Public Delegate Function UnaryOperation(Of I, O)(ByVal x As I) As O

End Namespace
