''' <summary>
''' The tables, views and foreign keys that a schema reader loads from one database.
''' </summary>
Friend NotInheritable Class DatabaseSchema

    Public Property Tables As List(Of TableInfo) = New List(Of TableInfo)()
    Public Property Relations As List(Of ForeignKeyRelation) = New List(Of ForeignKeyRelation)()

    ''' <summary>
    ''' Names match without regard to case, and a Nothing schema matches an empty one. A miss
    ''' gives Nothing.
    ''' </summary>
    Public Function FindTable(schemaName As String, tableName As String) As TableInfo
        Dim schemaText As String = If(schemaName, String.Empty)
        Return Tables.FirstOrDefault(Function(t) String.Equals(If(t.SchemaName, String.Empty), schemaText, StringComparison.OrdinalIgnoreCase) AndAlso
                                                 String.Equals(t.Name, tableName, StringComparison.OrdinalIgnoreCase))
    End Function

End Class

''' <summary>
''' A table or view of the schema with its columns.
''' </summary>
Friend NotInheritable Class TableInfo

    Public Property Name As String = String.Empty
    Public Property SchemaName As String = String.Empty
    Public Property IsView As Boolean
    Public Property Columns As List(Of ColumnInfo) = New List(Of ColumnInfo)()

    ''' <summary>
    ''' "schema.name", or the name alone when the schema is blank.
    ''' </summary>
    Public ReadOnly Property QualifiedName As String
        Get
            If String.IsNullOrWhiteSpace(SchemaName) Then Return Name
            Return SchemaName & "." & Name
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return QualifiedName
    End Function

End Class

''' <summary>
''' A column of a schema table as the readers load it.
''' </summary>
Friend NotInheritable Class ColumnInfo

    Public Property Name As String = String.Empty
    Public Property DataType As String = String.Empty
    Public Property DisplayDataType As String = String.Empty
    Public Property IsPrimaryKey As Boolean
    Public Property IsIndexed As Boolean
    Public Property Ordinal As Integer
    Public Property IsNullable As Boolean
    Public Property IsIdentity As Boolean
    Public Property IsComputed As Boolean
    Public Property IsRowVersion As Boolean
    Public Property IsGenerated As Boolean
    Public Property CharacterMaximumLength As Integer?

    ''' <summary>
    ''' The tree's text: the name and the type shown for it, e.g. "Id (int)".
    ''' </summary>
    Public ReadOnly Property NameAndType As String
        Get
            Return Name & " (" & If(String.IsNullOrWhiteSpace(DisplayDataType), DataType, DisplayDataType) & ")"
        End Get
    End Property

End Class
