Imports IxviVik

''' <summary>
''' Quotes the identifiers of the generated SQL. The main window sets the two options from its
''' toolbar toggles.
''' </summary>
Friend NotInheritable Class IdentifierQuoter

    Private Sub New()
    End Sub

    ''' <summary>When set, FormatIdentifier quotes only names that contain a space.</summary>
    Public Shared Property QuoteOnlyWhenContainsSpaces As Boolean

    ''' <summary>When set, table names carry their schema name as a prefix.</summary>
    Public Shared Property IncludeSchemaNames As Boolean

    ''' <summary>Always quotes, in the dialect's form.</summary>
    Public Shared Function QuoteIdentifier(dialect As DatabaseDialect, identifier As String) As String
        Return DatabaseHelper.QuoteIdentifier(dialect, identifier)
    End Function

    ''' <summary>Quotes as QuoteIdentifier does, except that with QuoteOnlyWhenContainsSpaces on a name without a space is left bare.</summary>
    Public Shared Function FormatIdentifier(dialect As DatabaseDialect, identifier As String) As String
        If QuoteOnlyWhenContainsSpaces AndAlso Not identifier.Contains(" ") Then Return identifier
        Return QuoteIdentifier(dialect, identifier)
    End Function

End Class
