Imports IxviVik

''' <summary>
''' One database connection as the program keeps it: the dialect, the provider's connection
''' string and the name shown for it. The saved-connections list shows it by ToString.
''' </summary>
Friend NotInheritable Class ConnectionInfo

    Public Property Id As Guid = Guid.NewGuid()
    Public Property Dialect As DatabaseDialect
    Public Property ConnectionString As String = String.Empty
    Public Property DisplayName As String = String.Empty
    Public Property LastUsed As DateTime

    Public Overrides Function ToString() As String
        Return If(String.IsNullOrWhiteSpace(DisplayName), ConnectionString, DisplayName)
    End Function

End Class
