Imports QueryDesigner
Namespace Global.IxviVik
    ''' <summary>
    ''' Numbers are explicit, so reordering members keeps each dialect's value, while changing a
    ''' number changes what stored values mean.
    ''' </summary>
    Friend Enum DatabaseDialect
        SqlServer = 0
        MicrosoftAccess = 1
        MySql = 2
        PostgreSql = 3
        SQLite = 4
        Odbc = 5
    End Enum
End Namespace

Friend Interface ISqlBuilder

    Function BuildSql(ByVal queryModel As QueryDefinition) As String
End Interface


Friend Interface IKeyValueStore
    Function ReadSchema(ByVal connectionString As String) As DatabaseSchema
    Function DescribeConnection(ByVal connectionString As String) As String
    Sub CheckQuery(ByVal connectionString As String, ByVal sql As String)
End Interface
