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
    Function GetEntry(ByVal key As String) As DatabaseSchema
    Function GetValue(ByVal key As String) As String
    Sub SetValue(ByVal key As String, ByVal value As String)
End Interface
