Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real program: the typed lines and ':quit' go to its standard input, and what it
''' printed comes back split at its prompts.
''' </summary>
Public Module Harness
    ''' <summary>
    ''' Item 0 is what was printed before the first prompt; item n is what line n printed, trimmed
    ''' and with each run of white space made one space.
    ''' </summary>
    Public Function Run(ByVal ParamArray lines() As String) As String()
        Dim output As New StringWriter()
        Console.SetIn(New StringReader(String.Join(vbLf, lines) & vbLf & ":quit" & vbLf))
        Console.SetOut(output)
        AppMain.Main()
        ' A prompt stands at the start of a line or right after another prompt.
        Dim parts() As String = Regex.Split(output.ToString(), "(?<=(?:^|\n)(?:> )*)> ")
        Return Array.ConvertAll(parts, Function(p) Regex.Replace(p.Trim(), "\s+", " "))
    End Function
End Module
