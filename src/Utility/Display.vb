Imports System.Text
Imports System.IO
Imports System.Collections
Imports dratenex.Common.String
Imports dratenex.Calculate
Imports dratenex.Calculate.Expressions

Namespace Utility
Friend Class Display
    Public Shared Sub FormatResult(ByVal vs As Values)
        ' Printing stops once the reader state turns back to Input, so long output can be cut
        ' short.
        AppMain.Reader.State = InputReader.ActionState.Output
        For Each v As Double In vs
            If AppMain.Reader.State = InputReader.ActionState.Input Then Exit For
            ' A precision other than Low or High prints nothing for that value.
            Select Case AppMain.Reader.Precision
                Case InputReader.DisplayPrecision.Low
                    ' Left-aligned in 8 columns with at most 4 decimals: 3.14159 prints as "3.1416
                    ' ".
                    Console.Write("{0,-8:0.####}", v, vbTab)
                Case InputReader.DisplayPrecision.High
                    Console.Write("{0,-20:G}", v, vbTab)
            End Select
        Next
        Console.WriteLine()
    End Sub

	''' <summary>
	''' Display a single line long text.
	''' </summary>
	''' <param name="text"></param>
	''' <param name="length"></param>
	''' <param name="indent"></param>
	Public Shared Sub WrapTextOut(ByVal text As String, Optional ByVal length As Integer = 79, Optional ByVal indent As Integer = 0)
        ' Each piece gets length minus indent characters, so indent plus text stays within length.
        ' With 79 and an indent of 4, pieces are 75 characters long.
        Dim ls() As String = [String].SplitLines(text, length - indent)

        Dim l As String = New String(" "c, indent)

        Dim lines As New Generic.List(Of String)
        For Each t As String In ls
            lines.Add(l & t)
        Next

        LongTextOut(lines.ToArray)

    End Sub

    ''' <summary>
    ''' Display a single line long text.
    ''' </summary>
    ''' <param name="text"></param>
    ''' <param name="obj"></param>
    Public Shared Sub WrapTextOut(ByVal text As String, ByVal ParamArray obj As Object())
        ' Formats first, then wraps at the default width of 79 with no indent.
        WrapTextOut(String.Format(text, obj))
    End Sub

    ''' <summary>
    ''' Display multiple lines of long text. Automatically page up after each printed
    ''' whole screen is full.
    ''' </summary>
    ''' <param name="text"></param>
    Public Shared Sub LongTextOut(ByVal text As String)
        LongTextOut([String].SplitLines(text, 79))
    End Sub

    Public Shared Sub LongTextOut(ByVal text As StringWriter)
        LongTextOut([String].Split(text.ToString, text.NewLine))
    End Sub

	''' <summary>
	''' Display multiple lines of long text
    ''' (selected by pre-split line breaks)
    ''' Automatically page up after each printed whole screen is full.
	''' </summary>
	''' <param name="text">Text to display</param>
	Public Shared Sub LongTextOut(ByVal text() As String)
        ' Reversing puts the first line on top of the stack. This also reverses the caller's array
        ' in place.
        Array.Reverse(text)
        Dim stack As Stack(Of String) = New Stack(Of String)(text)

		While stack.Count > 0
            ' Each page shows the window height minus 2 lines, leaving room for the prompt. A
            ' 25-row window shows 23 lines. A console of fewer than 3 rows (output that is not a
            ' terminal, under Mono) gets all lines on one page.
            For j As Integer = 1 To If(Console.WindowHeight < 3, stack.Count, Console.WindowHeight - 2)
                If stack.Count = 0 Then Exit While
                Console.WriteLine(stack.Pop())
            Next

            ' No prompt follows the last page.
            If stack.Count = 0 Then Exit While
			Console.Write("Please press a key to continue ...")
            Console.ReadKey()
            Console.WriteLine()
        End While
    End Sub

	''' <summary>
	''' Wraps the long text.
	''' </summary>
	''' <param name="text">The text.</param>
	''' <param name="length">The length.</param>
	''' <param name="indent">The indent.</param>
	''' <returns></returns>
	Public Shared Function WrapLongText(ByVal text As String, Optional ByVal length As Integer = 79, Optional ByVal indent As Integer = 0) As String
        Dim sb As New StringBuilder
        Dim l As String
		' Only CRLF breaks paragraphs. Each paragraph is wrapped on its own, and every output line
		' ends with a line break.
		For Each s As String In [String].Split(text, vbCrLf)
            Dim ls() As String = [String].SplitLines(s, length - indent)

            l = New String(" "c, indent)

            For Each t As String In ls
                sb.Append(l)
                sb.AppendLine(t)
            Next
        Next
        Return sb.ToString
    End Function
End Class
End Namespace
