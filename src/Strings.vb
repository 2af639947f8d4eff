''' <summary>
''' Counts matches by searching again from one past each match start, so overlapping matches count:
''' "aaa" holds "aa" twice. The loop ends when IndexOf returns -1, which makes pos 0.
''' </summary>
Public Class Strings
    Public Shared Function Count(ByVal str As String, ByVal search As Char) As Integer
        Dim pos As Integer = 0
        Dim found As Integer = 0
        Do
            pos = str.IndexOf(search, pos) + 1
            If pos <> 0 Then found += 1
        Loop While pos <> 0
        Return found
    End Function

    Public Shared Function Count(ByVal str As String, ByVal search As String) As Integer
        Dim pos As Integer = 0
        Dim found As Integer = 0
        Do
            pos = str.IndexOf(search, pos) + 1
            If Not pos = 0 Then found += 1
        Loop Until pos = 0
        Return found
    End Function

End Class
