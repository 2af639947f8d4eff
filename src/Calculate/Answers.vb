Imports dratenex.Calculate.Expressions

Namespace Calculate
Public Class Answers
        ''' <summary>
        ''' A single shared store for the whole process; the latest result comes first.
        ''' </summary>
        Private Shared _answers As New List(Of Values)

        Private Shared ReadOnly Property Store As List(Of Values)
            Get
                Return _answers
            End Get
        End Property

        ''' <summary>
        ''' ans(1) is the latest result, ans(2) the one before. Each number of the list gives its
        ''' result, one after another.
        ''' </summary>
        Public Shared ReadOnly Property Item(ByVal numbers As Values) As Values
            Get
                Dim result As New Values
                For Each n As Double In numbers
                    If n < 1 OrElse n > Store.Count Then
                        Throw New ArgumentException(String.Format("There is no answer {0}.", n))
                    End If
                    result.AddRange(Store(CInt(n) - 1))
                Next
                Return result
            End Get
        End Property

        Public Shared Sub Add(ByVal value As Values)
            Store.Insert(0, value)
        End Sub

    End Class
End Namespace
