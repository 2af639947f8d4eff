' Turns input text into tokens with one-token lookahead, using a regular expression and a token
' factory supplied by a subclass. Lookahead fetches and caches the next token. Match consumes it
' and at once caches the following one, so Position and EndOfStream describe the token the parser
' sees next. Matches are found one after another from Start, and a failed match marks the end of
' input.
Option Strict On
Imports System.Text.RegularExpressions

Namespace Calculate.Parser
    Public MustInherit Class Scanner
        Private _input As String, _start As Integer, _
            _current_match As Match, _look_ahead_token As Token, _
            _token_types As Dictionary(Of String, Token)
        Protected ReadOnly Search As Regex

        Protected MustOverride Function SearchPattern() As String
        Protected MustOverride Function GetTokenFromMatch( _
            ByVal match As Match _
            ) As Token

        <Global.System.Diagnostics.DebuggerHidden()> _
        Public Sub New(ByVal input As String, _
                Optional ByVal start As Integer = 0)
            Me.Input = input
            Me.Start = start
            ' SearchPattern is an overridable call made from this constructor, before a subclass's
            ' constructor body runs, so overrides must not rely on subclass instance fields.
            ' IgnoreCase lets [a-z] in patterns match capitals as well, and ExplicitCapture leaves
            ' only named groups captured.
            Search = New Regex( _
                        SearchPattern(), _
                        RegexOptions.IgnoreCase Or _
                        RegexOptions.ExplicitCapture Or _
                        RegexOptions.Compiled _
                    )
        End Sub
        <Global.System.Diagnostics.DebuggerHidden()> _
        Public Property Input As String
            Get
                Return _input
            End Get
            Private Set(ByVal value As String)
                _input = value
            End Set
        End Property
        <Global.System.Diagnostics.DebuggerHidden()> _
        Public Property Start As Integer
            Get
                Return _start
            End Get
            Private Set(ByVal value As Integer)
                _start = value
            End Set
        End Property
        <Global.System.Diagnostics.DebuggerHidden()> _
        Public ReadOnly Property Lookahead As Token
            Get
                If LookAheadToken Is Nothing Then _
                    LookAheadToken = GetNextToken()
                Return LookAheadToken
            End Get
        End Property
        <Global.System.Diagnostics.DebuggerHidden()> _
        Public ReadOnly Property Position As Integer
            Get
                ' This is 0 before scanning begins and the input length after the end; otherwise
                ' it is the index where the latest match starts.
                If CurrentMatch Is Nothing Then _
                    Return 0
                If Not CurrentMatch.Success Then _
                    Return Input.Length
                Return CurrentMatch.Index
            End Get
        End Property
        <Global.System.Diagnostics.DebuggerHidden()> _
        Public ReadOnly Property EndOfStream As Boolean
            Get
                If CurrentMatch Is Nothing OrElse CurrentMatch.Success Then _
                    Return False
                Return True
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerHidden()> _
        Public Function Match(Of T As Token)() As Boolean
            ' The token is consumed even when it has the wrong type. Match(Of CloseBraceToken) on
            ' input "2" consumes the NumberToken and returns False.
            Dim tok As Token = GetNextToken()
            Dim next_token As Token = Lookahead
            Return TypeOf tok Is T
        End Function
        <Global.System.Diagnostics.DebuggerHidden()> _
        Public Function Match(Of T As Token)(ByVal tok As T) As Boolean
            Dim matched As Token = GetNextToken()
            Dim next_token As Token = Me.Lookahead
            Return TypeOf matched Is T
        End Function

        Private Property CurrentMatch As Match
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return _current_match
            End Get
            <Global.System.Diagnostics.DebuggerHidden()> _
            Set(ByVal value As Match)
                _current_match = value
            End Set
        End Property
        Private Property LookAheadToken As Token
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                Return _look_ahead_token
            End Get
            <Global.System.Diagnostics.DebuggerHidden()> _
            Set(ByVal value As Token)
                _look_ahead_token = value
            End Set
        End Property

        Private Function GetNextToken() As Token
            ' A cached lookahead is handed out first, so each token is read from the regex only
            ' once.
            If LookAheadToken IsNot Nothing Then
                Dim old As Token = LookAheadToken
                LookAheadToken = Nothing
                Return old
            End If

            If CurrentMatch Is Nothing Then
                ' The first call starts matching at Start, and later calls continue after the
                ' previous match.
                CurrentMatch = Search.Match(Input, Start)
            Else
                CurrentMatch = CurrentMatch.NextMatch()
            End If

            If EndOfStream Then _
                Return New EndOfStreamToken()

            Dim tok As Token = GetTokenFromMatch(CurrentMatch)
            ' Tokens the subclass maps to Nothing, such as whitespace, are skipped by reading on.
            Return If(tok Is Nothing, GetNextToken(), tok)
        End Function
    End Class
End Namespace
