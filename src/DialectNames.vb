Module DialectNames

    ''' <summary>
    ''' Gets the display name of a database dialect
    ''' </summary>
    Public Function GetDialectName(ByVal dialect As IxviVik.DatabaseDialect) As String
        Dim result As String
        Select Case dialect
            Case IxviVik.DatabaseDialect.SqlServer
                result = StringTable.ReadString(1997)
            Case IxviVik.DatabaseDialect.MicrosoftAccess
                result = StringTable.ReadString(2018)
            Case IxviVik.DatabaseDialect.MySql
                result = StringTable.ReadString(2051)
            Case IxviVik.DatabaseDialect.PostgreSql
                result = StringTable.ReadString(2062)
            Case IxviVik.DatabaseDialect.SQLite
                result = StringTable.ReadString(2083)
            Case IxviVik.DatabaseDialect.Odbc
                result = StringTable.ReadString(2096)
            ' Dialects without a table entry fall back to the enum member's name, so newly
            ' added members still get a display name, just not one from the string table.
            Case Else
                result = dialect.ToString()
        End Select
        Return result
    End Function

End Module
