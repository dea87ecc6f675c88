Friend NotInheritable Class TableDefinition

    ''' <summary>
    ''' Names default to empty strings, not Nothing.
    ''' </summary>
    Public Property SchemaName As String = String.Empty
    Public Property TableName As String = String.Empty
    ''' <summary>
    ''' Both lists start empty, so callers can add without creating them.
    ''' </summary>
    Public Property Columns As New List(Of ColumnDefinition)
    Public Property Indexes As New List(Of IndexDefinition)

End Class
