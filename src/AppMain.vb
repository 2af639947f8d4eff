''' <summary>
''' The program's start: one InputReader, which the commands and Display reach as Reader.
''' </summary>
Public Module AppMain
    Public Reader As Calculate.InputReader

    Public Sub Main()
        Reader = New Calculate.InputReader()
        Reader.Execute()
    End Sub
End Module
