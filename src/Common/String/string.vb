Namespace Common.String
Friend Module [String]
  ''' <summary>
  ''' Splits a string at the specified separator. The separator has the
  ''' same meaning as in the <c>String.Split</c>-function.
  ''' </summary>
  ''' <param name="str">The input string.</param>
  ''' <param name="separator">The separator.</param>
  ''' <returns>Returns an array with the substrings.</returns>
  Public Function Split(ByVal str As String, ByVal separator As String) As String()
    ' StringSplitOptions.None keeps empty entries, so "a,,b" split at "," gives "a", "", "b".
    Return str.Split(New String() {separator}, StringSplitOptions.None)
  End Function

  ''' <summary>
  ''' Splits a string into substrings of the specified length.
  ''' </summary>
  ''' <param name="str">The input string.</param>
  ''' <param name="cluster_size">The length of the substrings.</param>
  ''' <returns>Returns an array with the substrings.</returns>
  Public Function Split(ByVal str As String, ByVal cluster_size As Integer) As String()
    Dim substrings As New List(Of String)

    ' The last piece holds what is left and may be shorter or empty. "abcdefg" with size 3 gives
    ' "abc", "def", "g", and "abcdef" gives "abc", "def", "". An empty input gives a single empty
    ' string.
    Dim index As Integer = 0
    While True
      If index + cluster_size > str.Length Then
        substrings.Add(str.Substring(index))
        Exit While
      Else
        substrings.Add(str.Substring(index, cluster_size))
        index += cluster_size
      End If
    End While

    Return substrings.ToArray()
  End Function

  ''' <summary>
  ''' Splits a string into lines with a maximum line length of  the specified
  ''' length without splitting words.
  ''' </summary>
  ''' <param name="str">The input string.</param>
  ''' <param name="length">The maximum length of a substring.</param>
  ''' <returns>Returns an array with the lines.</returns>
  Public Function SplitLines(ByVal str As String, ByVal length As Integer) As String()
    ' Words are separated by single spaces only. Each word added to a line is followed by a space,
    ' so lines keep a trailing space.
    Dim words As String() = str.Split(" "c)
    Dim substrings As New List(Of String)
    Dim sb As New System.Text.StringBuilder
    Dim i As Integer = 0

    Do
      ' The strict comparison lets a line reach length characters, counting its trailing space.
      ' "ab cd ef" at length 6 gives "ab cd " and "ef ".
      Do While sb.Length + words(i).Length < length
        sb.Append(words(i))
        sb.Append(" "c)
        i += 1
        If i = words.Length Then
          Exit Do
        End If
      Loop
      ' A word that does not fit into an empty line goes on a line of its own, unsplit. This way
      ' every pass consumes at least one word.
      If sb.Length = 0 Then
        sb.Append(words(i))
        i += 1
      End If
      substrings.Add(sb.ToString())
      sb.Remove(0, sb.Length)
    Loop While i <> words.Length

    Return substrings.ToArray()
  End Function

  ''' <summary>
  ''' Replaces every occurance of the old value with the new one in the
  ''' given string.
  ''' </summary>
  ''' <param name="str">The input string.</param>
  ''' <param name="old_value">The value to replace.</param>
  ''' <param name="new_value">The new value.</param>
  ''' <returns>Returns the resulting string.</returns>
  Public Function ReplaceAll(ByVal str As String, ByVal old_value As String, ByVal new_value As String) As String
    ' Repeats until no occurrence remains, so it also catches occurrences that a replacement
    ' creates. "aaa" with "aa" replaced by "a" becomes "aa", then "a". A new value that holds the
    ' old one is replaced once, as repeating would never end.
    If new_value.Contains(old_value) Then Return str.Replace(old_value, new_value)
    Do While str.IndexOf(old_value) > -1
      str = str.Replace(old_value, new_value)
    Loop
    Return str
  End Function

  ''' <summary>
  ''' Converts an array of strings into an array of chars.
  ''' </summary>
  ''' <param name="strings">The input array.</param>
  ''' <returns>Returns an array of chars.</returns>
  Public Function ArrayToChars(ByVal strings() As String) As Char()
    Dim chars As New List(Of Char)

    For Each s As String In strings
      ' CChar keeps only the first character, so "ab" becomes "a".
      chars.Add(CChar(s))
    Next

    Return chars.ToArray()
  End Function

  ''' <summary>
  ''' Reverses the string.
  ''' </summary>
  ''' <param name="str">The input string.</param>
  ''' <returns>Returns the reversed string.</returns>
  Public Function Reverse(ByVal str As String) As String
    Dim reversed As New System.Text.StringBuilder

    ' Reverses UTF-16 code units one by one, not combined characters.
    For i As Integer = str.Length - 1 To 0 Step -1
      reversed.Append(str(i))
    Next

    Return reversed.ToString()
  End Function
End Module
End Namespace
