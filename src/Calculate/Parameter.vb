' Holds a named option with an optional short name and a description, and renders it as one
' aligned help line.
Option Strict On
Imports dratenex.Utility.Display

Namespace Calculate
    Public Class Parameter
        Public ReadOnly Name As String
        Public ReadOnly ShortName As String
        Public ReadOnly Description As String

        ''' <summary>
        ''' This constructor leaves ShortName as Nothing, which the format prints as two blanks.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal description As String)
            Me.Name = name
            Me.Description = description
        End Sub
        Public Sub New(ByVal name As String, ByVal short_name As String, ByVal description As String)
            Me.New(name, description)
            Me.ShortName = short_name
        End Sub
        Public Overrides Function ToString() As String
            Return Me.ToStringBuilder().ToString()
        End Function
        ' .. Called by `ToString()`
        Public Overridable Function ToStringBuilder() As System.Text.StringBuilder
            ' After a four-space indent, the name is padded to 10 characters and the short name to
            ' 2. With the separating spaces, the description starts at column 18, the same indent
            ' passed to WrapLongText for continuation lines.
            Dim s As New System.IO.StringWriter()
            '            1         2         3         4         5         6         7 
            '01234567890123456789012345678901234567890123456789012345678901234567890123456789
            '    <name>     <short name> <Comment-Wrapped Description>
            '                            <Comment-Wrapped Description>
            s.WriteLine("    {0,-10} {1,-2} {2}", Me.Name, ShortName, WrapLongText(Description, 79, 18).Trim())
            Return s.GetStringBuilder()
        End Function
    End Class
End Namespace
