' Token classes produced by the scanners, each carrying the value its constructor parses from the
' matched text. Only ErrorToken sets Position, to its start index with 0 as Value. The other
' tokens here use the parameterless constructor and keep the default pair.
Imports System.Globalization
Imports dratenex.Calculate.Expressions

Namespace Calculate.Parser
    Public MustInherit Class Token
        Protected Sub New()
        End Sub
        Protected Sub New(ByVal position As KeyValuePair(Of Integer, Integer))
            MyBase.New()
            Me.Position = position
        End Sub
        Public Property Position As KeyValuePair(Of Integer, Integer)
            Get
                Return _position
            End Get
            Private Set(ByVal value As KeyValuePair(Of Integer, Integer))
                _position = value
            End Set
        End Property
        Private _position As KeyValuePair(Of Integer, Integer)
    End Class

    Public Class EndOfStreamToken : Inherits Token : End Class

    Public Class CommandToken : Inherits Token
        Public Command As Command
        Public Sub New(ByVal input As String)
            Me.Command = Command.Parse(input)
        End Sub
    End Class

    Public Class NumberToken : Inherits Token
        Public Number As Double
        Public Sub New(ByVal input As Double)
            Number = input
        End Sub
        Public Sub New(ByVal input As String)
            ' The invariant culture makes '.' the decimal separator whatever the system locale.
            ' The default number styles accept a sign and an exponent, which covers "-3" from the
            ' prefix/postfix scanner and "1.5E-3".
            Me.Number = Double.Parse(input, NumberFormatInfo.InvariantInfo)
        End Sub
    End Class

    Public Class VariableToken : Inherits Token
        Public Variable As String
        Public Sub New(ByVal input As String)
            Variable = input
        End Sub
    End Class

    Public Class OperationToken : Inherits Token
        Public Operation As Operation
        Public Sub New(ByVal input As String)
            ' Operation.Parse throws a ParseException at position 0 for a symbol with no
            ' operation. "+" and "-" always become Add and Subtract here, never the sign
            ' operations.
            Me.Operation = Operation.Parse(input)
        End Sub
    End Class

    Public Class FunctionToken : Inherits Token
        Public [Function] As String
        Public Sub New(ByVal input As String)
            Me.Function = input
        End Sub
    End Class

    Public Class IdentifierToken : Inherits Token
        Public Identifier As String
        Public Sub New(ByVal input As String)
            Identifier = input
        End Sub
    End Class

    Public Class OpenBraceToken : Inherits Token : End Class
    Public Class CloseBraceToken : Inherits Token : End Class
    Public Class CommaToken : Inherits Token : End Class
    Public Class DotDotToken : Inherits Token : End Class
    Public Class SemicolonToken : Inherits Token : End Class
    Public Class AssignToken : Inherits Token : End Class

    Public Class ErrorToken : Inherits Token
        Public Sub New(ByVal position As Integer)
            MyBase.New(New KeyValuePair(Of Integer, Integer)(position, 0))
        End Sub
    End Class

End Namespace
