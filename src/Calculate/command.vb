' Defines the calculator's colon commands as a fixed set of shared instances, each holding a long
' and a short name, help texts, a parameter list and a handler delegate. The constructor is
' private, so no other instances exist. For that reason equality is reference identity and the
' hash comes from the name. TryParse finds a command by reflecting over the public shared fields
' and matching either name without regard to case. Execute then hands the whole input line to that
' command's handler, which re-reads its own arguments. The shared constructor fills the parameter
' lists that the help output prints.
Imports System.Reflection
Imports dratenex.Calculate.Parser
Imports dratenex.Utility
Imports dratenex.Calculate.Expressions

Namespace Calculate
Public NotInheritable Partial Class Command
  Public ReadOnly Name As String
  Public ReadOnly ShortName As String
  Public ReadOnly Description As String
  Public ReadOnly Syntax As String
  Public ReadOnly HelpText As String
  ''' <summary>
  ''' Filled only in the shared constructor and printed by ToStringBuilder; the handlers do not read
  ''' it and compare against their own literal words instead.
  ''' </summary>
  Private _parameters As New List(Of Parameter)

  ''' <summary>
  ''' Handlers receive the complete input line, command token included, and scan or match it
  ''' themselves from the start.
  ''' </summary>
  Public Delegate Sub ExecutionHandler(ByVal cmd As String)
  ''' <summary>
  ''' Nothing for quit; Execute does nothing for it.
  ''' </summary>
  Private ReadOnly ExecHandler As ExecutionHandler

  Public Shared ReadOnly Quit As New Command( _
      "quit", _
      "q", _
      "Quits the calculator.", _
      "", _
      "", _
      Nothing)

  ''' <summary>
  ''' Info's empty short name leaves its column blank in the general help listing.
  ''' </summary>
  Public Shared ReadOnly Info As New Command( _
      "info", _
      "", _
      "Prints the info message.", _
      "", _
      "", _
      AddressOf DisplayInfo)

  Public Shared ReadOnly Help As New Command( _
      "help", _
      "h", _
      "Displays the help message.", _
      ":help [<cmd>]", _
      "If no <cmd> was specified, a general help message is displayed.", _
      AddressOf DisplayHelp)

  ''' <summary>
  ''' Clear gets no parameters, so ToStringBuilder never prints its syntax string ':clear'.
  ''' </summary>
  Public Shared ReadOnly Clear As New Command( _
      "clear", _
      "c", _
      "Clears the screen.", _
      ":clear", _
      "", _
      AddressOf DoClear)

  Public Shared ReadOnly Save As New Command( _
      "save", _
      "s", _
      "Saves user variables and functions to a file.", _
      ":save [(<fun1> [, <fun2> ...])] [in <file>]", _
      "", _
      AddressOf SaveDefinitions)

  Public Shared ReadOnly Load As New Command( _
      "load", _
      "l", _
      "Loads user variables and functions from a file.", _
      ":load [(<fun1> [, <fun2> ...])] [from <file>]", _
      "", _
      AddressOf LoadDefinitions)

  Public Shared ReadOnly Inspect As New Command( _
      "inspect", _
      "i", _
      "Displays the available variables, constants, functions and operators.", _
      ":inspect [(all, functions, operators, user, variables)]", _
      "", _
      AddressOf DoInspection)

  Public Shared ReadOnly Assign As New Command( _
      "assign", _
      "a", _
      "Assigns a value to a variable.", _
      ":assign <var> = <expression>", _
      "Example:" + ControlChars.NewLine + _
      ControlChars.NewLine + _
      "    > :assign $p2 = 2 * p" + ControlChars.NewLine + _
      "    6.28318530717959", _
      AddressOf AssignVariable)

  Public Shared ReadOnly Def As New Command( _
      "def", _
      "d", _
      "Defines a function.", _
      ":def <f>(<x> [, <y> ...]) = <expression>", _
      "The variables names must follow the convention for variables. " + _
      "For further information read the help for ':assign'." + _
      ControlChars.NewLine + ControlChars.NewLine + _
      "Example:" + ControlChars.NewLine + _
      ControlChars.NewLine + _
      "    > :def log2($x) =lg($x, 2)", _
      AddressOf DefineFunction)

  Public Shared ReadOnly UnDef As New Command( _
      "undef", _
      "u", _
      "Deletes a user-defined function or variable.", _
      ":undef <a> [, <b> ...]", _
      "", _
      AddressOf UnDefine)

  Public Shared ReadOnly Mode As New Command( _
      "mode", _
      "m", _
      "Changes the mode for expressions.", _
      ":mode infix|prefix|postfix", _
      "", _
      AddressOf ChangeMode)

  Public Shared ReadOnly Prec As New Command( _
      "prec", _
      "p", _
      "Changes the display precision of the result values.", _
      ":prec high|low", _
      "Notice that only the display precision will be changed; internally, " + _
      "all values are handled using double precision.", _
      AddressOf ChangePrecision)

  ''' <summary>
  ''' Returns the list itself, not a copy, so additions through this property change the help
  ''' output.
  ''' </summary>
  Public ReadOnly Property Parameters() As List(Of Parameter)
    Get
      Return _parameters
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return Name
  End Function

  ''' <summary>
  ''' Uses the = operator below, so only the very same instance is equal; TryCast turns any
  ''' non-Command argument into Nothing, which compares unequal to Me.
  ''' </summary>
  Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
    Return Me = TryCast(obj, Command)
  End Function

  ''' <summary>
  ''' Hashing the name agrees with reference equality because each of the shared instances has its
  ''' own distinct name.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return Name.GetHashCode()
  End Function

  ''' <summary>
  ''' Builds the text of ':help &lt;cmd&gt;': the name line, the description wrapped at 79 columns,
  ''' then the syntax and each parameter only when the parameter list is non-empty, and finally the
  ''' help text when there is one.
  ''' </summary>
  Public Function ToStringBuilder() As System.Text.StringBuilder
    Dim output As New System.IO.StringWriter

    ' Only commands with a short name get a name line; Info's help starts directly with the
    ' description.
    If ShortName.Length > 0 Then
      output.WriteLine(":{0}, :{1}", Name, ShortName)
    End If
    output.WriteLine()
    output.Write(WrapLongText(Description, 79, 0))
    If Parameters.Count > 0 Then
      output.WriteLine()
      output.WriteLine("Syntax:")
      output.WriteLine()
      output.Write("    ")
      output.WriteLine(Syntax)
      output.WriteLine()
      For Each param As Parameter In Parameters
        output.Write(param)
      Next
    End If
    If HelpText.Length > 0 Then
      output.WriteLine()
      output.Write(WrapLongText(HelpText, 79, 0))
    End If

    Return output.GetStringBuilder()
  End Function

  Public Sub DisplayHelp()
    ' LongTextOut takes a TextWriter, so the finished builder is wrapped in a StringWriter built
    ' around it.
    LongTextOut(New System.IO.StringWriter(Me.ToStringBuilder()))
  End Sub

  ''' <summary>
  ''' Both comparisons ignore case, so 'HELP', 'help' and 'h' all identify Help.
  ''' </summary>
  Public Function IsKnownAs(ByVal id As String) As Boolean
    Return (String.Compare(Name, id, True) = 0) OrElse _
           (String.Compare(ShortName, id, True) = 0)
  End Function

  Public Sub Execute(ByVal cmd As String)
    If Not ExecHandler Is Nothing Then
      ExecHandler(cmd)
      Return
    End If
  End Sub

  ''' <summary>
  ''' Compares references, so two Nothing operands are equal and a Command never equals a different
  ''' instance with the same name.
  ''' </summary>
  <DebuggerHidden()> _
  Public Shared Operator =(ByVal lhs As Command, ByVal rhs As Command) As Boolean
    Return lhs Is rhs
  End Operator

  <DebuggerHidden()> _
  Public Shared Operator <>(ByVal lhs As Command, ByVal rhs As Command) As Boolean
    Return Not lhs Is rhs
  End Operator

  ''' <summary>
  ''' Throws a ParseException at position 0 for any unknown name, so callers that want to report it
  ''' must catch it.
  ''' </summary>
  Public Shared Function Parse(ByVal cmd As String) As Command
    Dim result As Command = Nothing
    If Not TryParse(cmd, result) Then
      Throw New ParseException(0)
    End If
    Return result
  End Function

  ''' <summary>
  ''' Strips at most one leading colon, so ':h' and 'h' both find Help. Leaves ret unchanged and
  ''' returns False when no name matches.
  ''' </summary>
  Public Shared Function TryParse(ByVal cmd As String, ByRef ret As Command) As Boolean
    Dim command_type As Type = GetType(Command)

    If cmd(0) = ":"c Then
      cmd = cmd.Substring(1)
    End If

    ' Enumerates every public shared field and casts its value to Command, so a public shared
    ' field of any other type added to this class would make the cast fail here and in the general
    ' help.
    For Each member As MemberInfo In command_type.FindMembers(MemberTypes.Field, BindingFlags.Public Or BindingFlags.Static, Nothing, Nothing)
      Dim c As Command = DirectCast(command_type.InvokeMember(member.Name, BindingFlags.Public Or BindingFlags.Static Or BindingFlags.GetField, Nothing, Nothing, Nothing), Command)
      If c.IsKnownAs(cmd) Then
        ret = c
        Return True
      End If
    Next

    Return False
  End Function

  ''' <summary>
  ''' Private so that the shared fields are the only commands; a Nothing handler is allowed.
  ''' </summary>
  Private Sub New(ByVal name As String, ByVal short_name As String, ByVal description As String, ByVal syntax As String, ByVal help_text As String, ByVal exec_handler As ExecutionHandler)
    Me.Name = name
    Me.ShortName = short_name
    Me.Description = description
    Me.Syntax = syntax
    Me.HelpText = help_text
    ExecHandler = exec_handler
  End Sub

  ''' <summary>
  ''' Flags so that All, the union of the four bits, switches on every section of DoInspection, each
  ''' of which tests its own bit.
  ''' </summary>
  <Flags()> _
  Private Enum InspectWhat
    Operators = 1 << 0
    Functions = 1 << 1
    UserDef = 1 << 2
    Variables = 1 << 3
    All = Operators Or Functions Or UserDef Or Variables
  End Enum

  ''' <summary>
  ''' Visual Basic runs the shared field initializers before this body, so every command already
  ''' exists when its parameters are added. The words and short forms listed here are only
  ''' documentation; the handlers compare against their own literals, so both must be changed
  ''' together.
  ''' </summary>
  Shared Sub New()
    Help.Parameters.Add(New Parameter("cmd", "Optional. Displays the specific help message for <cmd>."))

    Inspect.Parameters.Add(New Parameter("all", "a", "Display all available predefined functions and operators " + _
                                                     "and all user defined functions and variables (default)."))
    Inspect.Parameters.Add(New Parameter("functions", "f", "Displays only predefined functions."))
    Inspect.Parameters.Add(New Parameter("operators", "o", "Displays only predefined operators."))
    Inspect.Parameters.Add(New Parameter("user", "u", "Displays user defined functions."))
    Inspect.Parameters.Add(New Parameter("variables", "v", "Displays all variables."))

    Assign.Parameters.Add(New Parameter("var", "The variable name consisting of the character '$', " + _
                                               "an alphabetic character and any number of alphabetic " + _
                                               "characters or numbers (e.g. '$n', '$x1', '$pi2'). If " + _
                                               "the name already exists, it will be overwritten."))
    Assign.Parameters.Add(New Parameter("expression", "The assigned value. This may be any valid expression " + _
                                                       "or a list of expressions."))

    Def.Parameters.Add(New Parameter("f", "The name of the function, which must consist of two or three " + _
                                          "letters or digits, preceeded by a letter. The name must be unique."))
    Def.Parameters.Add(New Parameter("x, y, ...", "The function parameters."))
    Def.Parameters.Add(New Parameter("expression", "The assigned expression."))

    UnDef.Parameters.Add(New Parameter("a, b, ...", "The functions or variables to delete."))

    Mode.Parameters.Add(New Parameter("infix", "i", "Sets the expression syntax to infix."))
    Mode.Parameters.Add(New Parameter("prefix", "r", "Sets the expression syntax to prefix."))
    Mode.Parameters.Add(New Parameter("postfix", "o", "Sets the expression syntax to postfix."))

    Prec.Parameters.Add(New Parameter("high", "h", "Sets a high precision (up to 15 decimal places)."))
    Prec.Parameters.Add(New Parameter("low", "l", "Sets a low precision (up to 5 decimal places)."))
  End Sub
End Class
End Namespace
