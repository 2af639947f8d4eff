' Keeps one process-wide table from variable name to Values, reached only through shared members,
' so every caller sees the same entries. The indexer and Add behave differently on names: reading
' an unknown name throws KeyNotFoundException, so check Contains first. Writing through the
' indexer adds or overwrites.
Imports dratenex.Calculate.Expressions

Namespace Calculate
Public Class Variables
        ''' <summary>
        ''' Shared, so values persist for the life of the process.
        ''' </summary>
        Private Shared _variables As New Dictionary(Of String, Values)

        Private Shared ReadOnly Property Store As Dictionary(Of String, Values)
            Get
                Return _variables
            End Get
        End Property

        Public Shared Property Item(ByVal name As String) As Values
            Get
                Return Store(name)
            End Get
            Set(value As Values)
                Store(name) = value
            End Set
        End Property

        Public Shared Function Contains(ByVal name As String) As Boolean
            Return Store.ContainsKey(name)
        End Function

		''' <summary>
		''' Copies the variables that the dictionary lacks or holds as Nothing into it.
		''' </summary>
		''' <param name="dict">The dict.</param>
		Public Shared Sub JoinTo(ByVal dict As Dictionary(Of String, Values))
            For Each p As KeyValuePair(Of String, Values) In Store
                ' The dictionary's own non-Nothing entries win. With dict {x: v1, y: Nothing} and
                ' store {x: s1, y: s2, z: s3}, x stays v1 while y and z take s2 and s3.
                If dict.ContainsKey(p.Key) AndAlso dict(p.Key) IsNot Nothing Then
                    Continue For
                Else
                    dict(p.Key) = p.Value
                End If
            Next
        End Sub

        Public Shared Sub Add(ByVal name As String, ByVal value As Values)
            ' Throws ArgumentException if the name already exists. Use Item to overwrite instead.
            Store.Add(name, value)
        End Sub

        Public Shared Sub Remove(ByVal name As String)
            ' A missing name is a silent no-op.
            If Not _variables.ContainsKey(name) Then Return
            Store.Remove(name)
        End Sub

		''' <summary>
		''' Returns an enumerator over the variable names.
		''' </summary>
		''' <returns></returns>
		Public Shared Function [Iterator]() As Dictionary(Of String, Values).KeyCollection.Enumerator
            ' Enumerates the live keys, so changing the store during enumeration invalidates the
            ' enumerator.
            Return Store.Keys.GetEnumerator
        End Function

    End Class
End Namespace
