Namespace Common
	''' <summary>
	''' Implementers supply both this typed Clone and the untyped ICloneable.Clone.
	''' </summary>
	Public Interface Cloneable(Of T)
		Inherits ICloneable

        ''' <summary>
        ''' Create a copy of current instance
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>
        ''' For strongly typed flavor of the inherited ICloneable interface.
        ''' </remarks>
        Shadows Function Clone() As T
	End Interface
End Namespace
