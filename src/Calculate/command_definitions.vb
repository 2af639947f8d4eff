' Implements the handler behind each colon command. Every handler receives the full input line and
' re-reads it after the command token, using a WordScanner, an InfixScanner or a regular
' expression. Bad input is reported through Display.WrapTextOut rather than thrown. The handlers
' read and change shared state: the Functions and Variables stores and the format and precision
' held by AppMain.Reader, whose current format also governs how :assign and :def bodies are
' parsed. Save writes variables as ':assign' lines, and load passes def and assign lines back
' through Execute, so a saved file replays like typed input.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports dratenex.Calculate.Parser
Imports dratenex.Calculate.Expressions
Imports dratenex.Utility

Namespace Calculate
Partial Public NotInheritable Class Command
  ''' <summary>
  ''' Accepts at most one argument word; with none, every section is shown. An unrecognised word or
  ''' a token that is not an identifier prints a hint and returns before any output. Each selected
  ''' section is printed as one tab-separated line.
  ''' </summary>
  Private Shared Sub DoInspection(ByVal cmd As String)
    Dim scanner As New WordScanner(cmd, 0)
    scanner.Match(Of CommandToken)()

    ' Determine which to inspect.
    Dim show As InspectWhat
    If scanner.EndOfStream Then
      show = InspectWhat.All
    Else
      If TypeOf scanner.Lookahead Is IdentifierToken Then
        ' Lower-casing makes the comparison case-insensitive; the short forms are the ones
        ' documented in the shared constructor.
        Select Case DirectCast(scanner.Lookahead, IdentifierToken).Identifier.ToLower()
          Case "all", "a"
            show = InspectWhat.All
          Case "operators", "o"
            show = InspectWhat.Operators
          Case "functions", "f"
            show = InspectWhat.Functions
          Case "user", "u"
            show = InspectWhat.UserDef
          Case "variables", "v"
            show = InspectWhat.Variables
          Case Else
            Display.WrapTextOut("You have entered no valid parameter. Type ':help inspect' for more information.", 79, 0)
            Return
        End Select
      Else
        Display.WrapTextOut("You have entered no valid parameter. Type ':help inspect' for more information.", 79, 0)
        Return
      End If
    End If

    ' Bit test: with All, whose value is 15, 15 And 1 gives 1, so operators print; with Variables,
    ' 8 And 1 gives 0 and this section is skipped.
    If (show And InspectWhat.Operators) = InspectWhat.Operators Then
      Dim op_type As Type = GetType(Operation)
      ' Reads every public shared field of Operation by reflection and writes it with its
      ' ToString, so a new operator field is listed without changes here, provided every such
      ' field holds an Operation.
      For Each member As MemberInfo In op_type.FindMembers(MemberTypes.Field, BindingFlags.Public Or BindingFlags.Static, Nothing, Nothing)
        Dim op As Operation = DirectCast(op_type.InvokeMember(member.Name, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.GetField, Nothing, Nothing, Nothing), Operation)
        Console.Write(op)
        Console.Write(ControlChars.Tab)
      Next
      Console.WriteLine()
    End If
    If (show And InspectWhat.Functions) = InspectWhat.Functions Then
      ' A Static local, created on the first call and kept afterwards. The predefined function
      ' names are a fixed list here, not read from the parser, so a new built-in function must be
      ' added by hand.
      Static function_names() As String = New String() {"sin", "cos", "tan", "exp", "log", "ln", "lg", "sqrt", "fact", "ans"}
      For Each fname As String In function_names
        Console.Write(fname)
        Console.Write(ControlChars.Tab)
      Next
      Console.WriteLine()
    End If
    If (show And InspectWhat.UserDef) = InspectWhat.UserDef Then
      ' Names appear in the store's key enumeration order; an empty store still prints an empty
      ' line.
      Dim func_iter As Dictionary(Of String, [Function]).KeyCollection.Enumerator = Functions.Iterator()
      While func_iter.MoveNext()
        Console.Write(func_iter.Current)
        Console.Write(ControlChars.Tab)
      End While
      Console.WriteLine()
    End If
    If (show And InspectWhat.Variables) = InspectWhat.Variables Then
      Dim var_iter As Dictionary(Of String, Values).KeyCollection.Enumerator = Variables.Iterator()
      While var_iter.MoveNext()
        Console.Write(var_iter.Current)
        Console.Write(ControlChars.Tab)
      End While
      Console.WriteLine()
    End If
  End Sub

  Private Shared Sub DoClear(ByVal cmd As String)
    Console.Clear()
  End Sub

  ''' <summary>
  ''' Sets the notation used for all later input, including the bodies read by :assign and :def and
  ''' the example chosen by the general help. An unknown or missing word leaves the mode unchanged
  ''' and prints a hint.
  ''' </summary>
  Private Shared Sub ChangeMode(ByVal cmd As String)
    Dim scanner As New WordScanner(cmd, 0)
    scanner.Match(Of CommandToken)()

    If TypeOf scanner.Lookahead Is IdentifierToken Then
      Select Case DirectCast(scanner.Lookahead, IdentifierToken).Identifier.ToLower()
        Case "infix", "i"
          AppMain.Reader.ExpressionFormat = ExpressionFormat.Infix
        Case "prefix", "r"
          AppMain.Reader.ExpressionFormat = ExpressionFormat.Prefix
        Case "postfix", "o"
          AppMain.Reader.ExpressionFormat = ExpressionFormat.Postfix
        Case Else
          Display.WrapTextOut("You have entered no valid new mode. Type ':help mode' for more information.", 79, 0)
      End Select
    Else
      Display.WrapTextOut("You have entered no valid new mode. Type ':help mode' for more information.", 79, 0)
    End If
  End Sub

  ''' <summary>
  ''' Changes only how the reader displays results; an unknown or missing word leaves the setting
  ''' unchanged.
  ''' </summary>
  Private Shared Sub ChangePrecision(ByVal cmd As String)
    Dim scanner As New WordScanner(cmd, 0)
    scanner.Match(Of CommandToken)()

    If TypeOf scanner.Lookahead Is IdentifierToken Then
      Select Case DirectCast(scanner.Lookahead, IdentifierToken).Identifier.ToLower()
        Case "high", "h"
          AppMain.Reader.Precision = InputReader.DisplayPrecision.High
        Case "low", "l"
          AppMain.Reader.Precision = InputReader.DisplayPrecision.Low
        Case Else
          Display.WrapTextOut("You have entered no valid new precision. Type ':help prec' for more information.", 79, 0)
      End Select
    Else
      Display.WrapTextOut("You have entered no valid new precision. Type ':help prec' for more information.", 79, 0)
    End If
  End Sub

  Private Shared Sub AssignVariable(ByVal cmd As String)
    ' Created once and compiled; ExplicitCapture keeps only the named groups. The variable must be
    ' '$', a letter, then letters or digits, and the expression must be non-empty, so ':assign $x
    ' =' fails. For ':assign $x1 = 3; 4' the Variable group is '$x1' and the Expression group
    ' starts at index 14.
    Static regex As New Regex("(?<Command>^:[a-z]+)\s+" + _
                              "(?<Variable>\$[a-z][a-z0-9]*)\s*" + _
                              "=\s*(?<Expression>.+)", _
                              RegexOptions.IgnoreCase Or _
                              RegexOptions.ExplicitCapture Or _
                              RegexOptions.Compiled)
    Dim match As Match = regex.Match(cmd)
    If Not match.Success Then
      Display.WrapTextOut("The input was invalid. Type ':help assign' for further information.", 79, 0)
      Return
    End If

    ' The name keeps its '$' and is used as the key, so :undef and :save must be given it with the
    ' '$'.
    Dim variable As String = match.Groups("Variable").Value
    ' The whole line is passed along with the offset of the expression, rather than a substring.
    ' A cancelled computation gives Nothing and leaves the variable as it was.
    Dim value As Values = AppMain.Reader.CalculateValues(cmd, _
                                              match.Groups("Expression").Index, _
                                              AppMain.Reader.ExpressionFormat)
    If value IsNot Nothing Then Variables.Item(variable) = value
  End Sub

  ''' <summary>
  ''' Expects a function token, '(', one or more variable tokens separated by commas, ')', then the
  ''' assign token, and parses the rest of the line as the body. Each check throws a ParseException
  ''' at position 0 so that only its message plus a hint is shown.
  ''' </summary>
  Private Shared Sub DefineFunction(ByVal cmd As String)
    Dim scanner As New InfixScanner(cmd, 0)
    scanner.Match(Of CommandToken)()

    Try
      If Not TypeOf scanner.Lookahead Is Parser.FunctionToken Then
        Throw New ParseException(0, "Function name missing.")
      End If
      Dim name As String = DirectCast(scanner.Lookahead, Parser.FunctionToken).Function
      scanner.Match(Of Parser.FunctionToken)()
      If Not scanner.Match(Of OpenBraceToken)() Then
        Throw New ParseException(0, "Opening bracket missing.")
      End If
      Dim parameters As New List(Of String)
      If Not TypeOf scanner.Lookahead Is Parser.VariableToken Then
        Throw New ParseException(0, "At least one parameter needed.")
      End If
      parameters.Add(DirectCast(scanner.Lookahead, Parser.VariableToken).Variable)
      scanner.Match(Of Parser.VariableToken)()
      While TypeOf scanner.Lookahead Is CommaToken
        scanner.Match(Of CommaToken)()
        If Not TypeOf scanner.Lookahead Is Parser.VariableToken Then
          Throw New ParseException(0, "Unexpected comma or missing parameter.")
        End If
        parameters.Add(DirectCast(scanner.Lookahead, Parser.VariableToken).Variable)
        scanner.Match(Of Parser.VariableToken)()
      End While
      If Not scanner.Match(Of CloseBraceToken)() Then
        Throw New ParseException(0, "Closing bracket missing.")
      End If
      If Not scanner.Match(Of AssignToken)() Then
        Throw New ParseException(0, "The input was invalid.")
      End If

      ' The body is parsed from the scanner's position within the same line and in the current
      ' mode, so it must be written in the notation currently set by :mode.
      Dim parsed As ParsedExpression = Expression.Parse(cmd, scanner.Position, AppMain.Reader.ExpressionFormat)

      ' Any ArgumentException from Add is reported below as an already existing function.
      Functions.Add(name, parameters.ToArray(), parsed)
    Catch e As ParseException
      ' Position 0 marks this method's own checks; an exception with another position, such as one
      ' from Expression.Parse, is shown in full through ToString.
      If e.Position = 0 Then
        Display.WrapTextOut(e.Message + " Type ':help def' for further information.", 79, 0)
      Else
        Display.WrapTextOut(e.ToString(), 79, 0)
      End If
    Catch e As ArgumentException
      Display.WrapTextOut("The function does already exist. If you want to overwrite it, you have to delete it first.", 79, 0)
    End Try
  End Sub

  ''' <summary>
  ''' Removes each listed variable or function in turn. An undefined name prints a message and the
  ''' loop goes on, while a syntax error stops it, and names handled before the error stay removed.
  ''' For ':undef f1, $q' with $q undefined, f1 is removed and the message for $q is shown.
  ''' </summary>
  Private Shared Sub UnDefine(ByVal cmd As String)
    Dim scanner As New InfixScanner(cmd, 0)
    scanner.Match(Of CommandToken)()

    Try
      While True
        If TypeOf scanner.Lookahead Is Parser.VariableToken Then
          Dim variable As String = DirectCast(scanner.Lookahead, Parser.VariableToken).Variable
          If Not Variables.Contains(variable) Then
            Display.WrapTextOut("Variable {0} is not defined.", variable)
          Else
            Variables.Remove(variable)
          End If
        ElseIf TypeOf scanner.Lookahead Is Parser.FunctionToken Then
          Dim func As String = DirectCast(scanner.Lookahead, Parser.FunctionToken).Function
          If Not Functions.Contains(func) Then
            Display.WrapTextOut("Function '{0}' is not defined.", func)
          Else
            Functions.Remove(func)
          End If
        Else
          Throw New ParseException(0)
        End If

        ' Consumes whichever token was just examined, variable or function.
        scanner.Match(scanner.Lookahead)

        ' After each name only the end or a comma may follow. A trailing comma brings the end
        ' token to the top of the loop, where it is neither a variable nor a function, so ':undef
        ' f1,' removes f1 and then reports invalid input.
        If TypeOf scanner.Lookahead Is EndOfStreamToken Then
          Exit While
        ElseIf TypeOf scanner.Lookahead Is CommaToken Then
          scanner.Match(Of CommaToken)()
        Else
          Throw New ParseException(0)
        End If
      End While
    Catch e As ParseException
      Display.WrapTextOut("The input was invalid. Type ':help undef' for further information.", 79, 0)
    End Try
  End Sub

  ''' <summary>
  ''' Matches ':save' and ':load': an optional list of names in brackets, then the keyword and the
  ''' file. A name is a function's, or a variable's with its '$'.
  ''' </summary>
  Private Shared Function MatchFileCommand(ByVal cmd As String, ByVal keyword As String) As Match
    ' Anchored at both ends. The Name group repeats, so every name is kept in its Captures, and
    ' the lazy File group before the trailing \s* drops trailing spaces. For ':save (f1, $x) in
    ' defs.txt' the names are 'f1' and '$x' and the file is 'defs.txt'. The keyword is inserted
    ' into the pattern as it is.
    Return Regex.Match(cmd, "^:[a-z]+\s*(\(\s*(?<Name>\$?[a-z][a-z0-9]*)(\s*,\s*(?<Name>\$?[a-z][a-z0-9]*))*\s*\))?" + _
                            "(\s*" + keyword + "\s+(?<File>.+?))?\s*$", _
                       RegexOptions.IgnoreCase Or RegexOptions.ExplicitCapture)
  End Function

  Private Shared Function FileOf(ByVal match As Match) As String
    ' Without a file, the default file in the current folder.
    If match.Groups("File").Success Then Return match.Groups("File").Value
    Return "dratenex.sav"
  End Function

  Private Shared Function NamesOf(ByVal match As Match) As List(Of String)
    Dim names As New List(Of String)
    ' Every capture of the repeated Name group, in input order; none when no bracketed list was
    ' given.
    For Each c As Capture In match.Groups("Name").Captures
      names.Add(c.Value)
    Next
    Return names
  End Function

  ''' <summary>
  ''' Handles ':save'. Writes one line a function or variable in the calculator's own command
  ''' syntax, so that ':load' replays it; without a list of names, all of them. The file is
  ''' replaced.
  ''' </summary>
  Private Shared Sub SaveDefinitions(ByVal cmd As String)
    Dim match As Match = MatchFileCommand(cmd, "in")
    If Not match.Success Then
      Display.WrapTextOut("The input was invalid. Type ':help save' for further information.", 79, 0)
      Return
    End If

    Dim names As List(Of String) = NamesOf(match)
    If names.Count = 0 Then
      Dim func_iter As Dictionary(Of String, [Function]).KeyCollection.Enumerator = Functions.Iterator()
      While func_iter.MoveNext()
        names.Add(func_iter.Current)
      End While
      Dim var_iter As Dictionary(Of String, Values).KeyCollection.Enumerator = Variables.Iterator()
      While var_iter.MoveNext()
        names.Add(var_iter.Current)
      End While
    End If

    Dim lines As New List(Of String)
    For Each name As String In names
      ' An undefined name returns before anything is written, leaving an existing file as it was.
      ' Variable values are joined by '; ', so the values 1.5 and 2 become ':assign $x = 1.5; 2',
      ' which AssignVariable reads back as a semicolon list.
      If name.StartsWith("$") Then
        If Not Variables.Contains(name) Then
          Display.WrapTextOut("Variable {0} is not defined.", name)
          Return
        End If
        ' Round-trip form in the invariant culture, so that loading gives the same numbers.
        lines.Add(String.Format(":assign {0} = {1}", name, String.Join("; ", Variables.Item(name).ConvertAll( _
            Function(d As Double) d.ToString("R", Globalization.CultureInfo.InvariantCulture)))))
      ElseIf Not Functions.Contains(name) Then
        Display.WrapTextOut("Function '{0}' is not defined.", name)
        Return
      Else
        ' The function line is whatever the stored expression's ToString gives; load replays it
        ' only if it starts with a def or assign command word.
        lines.Add(Functions.Expression(name).ToString())
      End If
    Next
    ' WriteAllLines replaces the file, and its I/O errors are not caught here.
    System.IO.File.WriteAllLines(FileOf(match), lines.ToArray())
  End Sub

  ''' <summary>
  ''' Handles ':load'. Runs each ':def' and ':assign' line of the file, or only those of the listed
  ''' names, through the same handlers as typed input; other lines are ignored.
  ''' </summary>
  Private Shared Sub LoadDefinitions(ByVal cmd As String)
    ' Each line is matched for its command word and first name. The command is looked up with
    ' TryParse, so short forms such as ':d' also work, and only Def and Assign lines are executed,
    ' in file order. The name filter compares exactly, '$' included: ':load (f1) from defs.txt'
    ' runs a ':def f1(...)' line but skips ':assign $x = 2'.
    Dim match As Match = MatchFileCommand(cmd, "from")
    If Not match.Success Then
      Display.WrapTextOut("The input was invalid. Type ':help load' for further information.", 79, 0)
      Return
    End If

    Dim names As List(Of String) = NamesOf(match)
    For Each line As String In System.IO.File.ReadAllLines(FileOf(match))
      ' The Name pattern stops at the first character that is neither a letter nor a digit, so for
      ' a ':def' line it captures the function name before '('.
      Dim entry As Match = Regex.Match(line, "^:(?<Command>[a-z]+)\s+(?<Name>\$?[a-z][a-z0-9]*)", RegexOptions.IgnoreCase)
      Dim c As Command = Nothing
      If entry.Success AndAlso TryParse(entry.Groups("Command").Value, c) AndAlso (c = Def OrElse c = Assign) AndAlso _
          (names.Count = 0 OrElse names.Contains(entry.Groups("Name").Value)) Then
        ' Goes through the same handler as typed input, so a function already defined gets the
        ' duplicate message and is not replaced.
        c.Execute(line)
      End If
    Next
  End Sub

  ''' <summary>
  ''' With an argument, shows that command's help. Any failure, whether an unknown name or an
  ''' argument that is not an identifier, ends in the same message.
  ''' </summary>
  Private Shared Sub DisplayHelp(ByVal cmd As String)
    Dim scanner As New WordScanner(cmd, 0)
    scanner.Match(Of CommandToken)()

    If Not scanner.EndOfStream Then
      ' Command-specific help.
      Try
        Dim c As Command = Command.Parse(DirectCast(scanner.Lookahead, IdentifierToken).Identifier)
        c.DisplayHelp()
      Catch
        Display.WrapTextOut("The command you entered does not exist.", 79, 0)
      End Try
    Else
      ' General help.
      Dim output As New System.IO.StringWriter()

      Dim infix_example As String = Nothing
      ' All three examples express the same calculation in the current notation, so the shown
      ' result 2 fits each.
      Select Case AppMain.Reader.ExpressionFormat
        Case ExpressionFormat.Infix
          infix_example = "(2 ** 3 + 6) / 7"
        Case ExpressionFormat.Postfix
          infix_example = "2 3 ** 6 + 7 /"
        Case ExpressionFormat.Prefix
          infix_example = "/ + ** 2 3 6 7"
      End Select

      output.WriteLine("Enter any valid expression in the command line and hit <Return> to solve it.")
      output.WriteLine()
      output.WriteLine("Example:")
      output.WriteLine()
      output.WriteLine("    > {0}", infix_example)
      output.WriteLine("    2")
      output.WriteLine()
      output.WriteLine("The application supports lists of expressions. There are two types of lists:")
      output.WriteLine("    - Semicolon-separated lists, where expressions are separated by semicola.")
      output.WriteLine("    - Ranges, specified in the format <from> .. <to> [: <step>].")
      output.WriteLine("      A semicolon-separated list may contain ranges.")
      output.WriteLine()
      output.WriteLine("        from     The start value of the range.")
      output.WriteLine("        to       The end value of the range.")
      output.WriteLine("        step     The increment (or decrement) step.")
      output.WriteLine("                 Optional (default value is 1).")
      output.WriteLine()
      output.WriteLine("Lists of values are only supported in infix expressions.")
      output.WriteLine()
      output.WriteLine("Example:")
      output.WriteLine()
      output.WriteLine("    > 2 .. 1 : -0.2; exp(1); ln(e)")
      output.WriteLine("    2")
      output.WriteLine("    1.8")
      output.WriteLine("    1.6")
      output.WriteLine("    1.4")
      output.WriteLine("    1.2")
      output.WriteLine("    1")
      output.WriteLine("    2.78128182845905")
      output.WriteLine("    1")
      output.WriteLine()
      output.WriteLine("Commands are preceded by a colon ("":""). Valid commands are:")
      output.WriteLine()
      Dim command_type As Type = GetType(Command)
      ' Lists every public shared Command field by reflection. Four spaces, a ten-wide name, a
      ' space, a two-wide short name and a space make 18 columns, so the description is wrapped
      ' with an indent of 18 and then trimmed to drop the first line's indent.
      For Each member As MemberInfo In command_type.FindMembers(MemberTypes.Field, BindingFlags.Public Or BindingFlags.Static, Nothing, Nothing)
        Dim cmd_obj As Command = DirectCast(command_type.InvokeMember(member.Name, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.GetField, Nothing, Nothing, Nothing), Command)
        output.WriteLine("    {0,-10} {1,-2} {2}", cmd_obj.Name, cmd_obj.ShortName, WrapLongText(cmd_obj.Description, 79, 18).Trim())
      Next
      output.WriteLine()
      output.WriteLine("Enter ':help <cmd>' to get more information on a specific command.")

      LongTextOut(output)
    End If
  End Sub

  Private Shared Sub DisplayInfo(ByVal cmd As String)
    Console.WriteLine("{0} v{1}", My.Application.Info.ProductName, My.Application.Info.Version)
    Console.WriteLine(My.Application.Info.Copyright)
  End Sub
End Class
End Namespace
