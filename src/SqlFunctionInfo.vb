Imports IxviVik

Friend NotInheritable Class SqlFunctionInfo
    Public Property Name As String = String.Empty
    Public Property Syntax As String = String.Empty
    Public Property Description As String = String.Empty
    Public Property Category As String = String.Empty
    ''' <summary>
    ''' Nothing means the function is not tied to a single dialect.
    ''' </summary>
    Public Property Dialect As DatabaseDialect?

    ''' <summary>
    ''' List controls display items through ToString, so this text is what users see.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name & StringTable.ReadString(2105) & Description
    End Function
End Class
