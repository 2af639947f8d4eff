Option Strict On
Imports System.Console
Imports dratenex.Calculate.Expressions
Imports dratenex.Calculate.Parser
Imports dratenex.Utility.Display

Namespace Calculate

    Partial Public Class InputReader
        Public Enum ActionState
            Input
            Output
            Computation
        End Enum
        Public Enum DisplayPrecision
            Low
            High
        End Enum

        Public Property ExpressionFormat As ExpressionFormat
        Public Property State As ActionState
        Public Property Precision As DisplayPrecision

        Public Sub New( _
                Optional ByVal expression_format As ExpressionFormat =
                    ExpressionFormat.Infix)
            ExpressionFormat = expression_format
            ' .. Do not forward Ctrl+C to standard input
            TreatControlCAsInput = False
            ' .. Capture Ctrl+C for clean program exit
            AddHandler CancelKeyPress, AddressOf CancelHandler
        End Sub

        Public Sub Execute()
            Command.Info.Execute("")
            WrapTextOut("Type ':help' for a help message!", 79, 0)
            ReadInputLoop()
        End Sub

        ''' <summary>
        ''' Every branch sets args.Cancel so Ctrl+C never ends the process; during Computation or
        ''' Output it also prints a notice and sets State back to Input, so the running work can see
        ''' that it was cancelled.
        ''' </summary>
        Private Sub CancelHandler( _
                ByVal sender As Object, _
                ByVal args As ConsoleCancelEventArgs)
            Select Case State
                Case ActionState.Input
                    args.Cancel = True
                Case ActionState.Computation
                    WriteLine("... cancelled.")
                    args.Cancel = True
                    State = ActionState.Input
                Case ActionState.Output
                    WriteLine("... cancelled.")
                    args.Cancel = True
                    State = ActionState.Input
            End Select
        End Sub

        Private Sub ReadInputLoop()
            Dim s As String, cmd as Command, input_scanner As WordScanner
            Do
                ' Reset to Input before each prompt, so a Ctrl+C while typing only discards the
                ' key press.
                State = ActionState.Input
                ' .. Prompt
                Write("> ")
                ' .. Input
                ' ReadLine returns Nothing at the end of input, which ends the program.
                s = ReadLine()
                If s Is Nothing Then Exit Do
                ' .. Tokenize and parse
                input_scanner = New WordScanner(s, 0)
                ' A ParseException at position 0 is reported as an invalid command, and one at any
                ' other position as an invalid expression. Any other exception prints its message.
                Try
                    ' .. Try parsing command
                    If TypeOf input_scanner.Lookahead Is CommandToken Then
                        cmd = DirectCast( _
                            input_scanner.Lookahead, _
                            CommandToken _
                            ).Command
                        ' Only the command token is consumed here; the whole line goes to Execute,
                        ' so the command parses its own arguments.
                        input_scanner.Match(Of CommandToken)()
                        ' .. Execute
                        cmd.Execute(s)
                        ' .. Check here for exit command
                        If cmd = Command.Quit Then Exit Do

                    ' .. It is not a command - it is an expression
                    Else
                        ' Blank or whitespace-only lines are not evaluated and simply get a new
                        ' prompt.
                        If s.Trim().Length > 0 Then
                            CalculateValues(s, 0, ExpressionFormat)
                        End If
                    End If
                Catch e As ParseException
                    ' .. Inspect exception to determine error cause
                    If e.Position = 0 Then
                        ' ... Invalid command
                        WrapTextOut( _
                            "Invalid command. " & _
                                "Enter ':help' for an overview over the commands. ", _
                            79, 0)
                        WrapTextOut( _
                            "Type ':help <cmd>' " & _
                                "for detailed information about 'cmd'.", _
                            79, 0)
                    Else
                        ' .. Invalid expression
                        WrapTextOut( _
                            "The input was invalid. " & _
                                "Enter ':help' for information about valid statements.", _
                            79, 0)
                    End If
                Catch e As Exception
                    ' .. Unknown variable or function, or failing arithmetic
                    WrapTextOut(e.Message, 79, 0)
                End Try
            Loop
        End Sub

    End Class
End Namespace
