Imports IxviVik

''' <summary>
''' Hands out the SELECT generator for a dialect.
''' </summary>
Friend NotInheritable Class SelectSqlGenerators

    ''' <summary>
    ''' The private constructor leaves ForDialect as the only way to get a builder.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each call returns a new builder bound to the dialect, and every dialect gets the same
    ''' builder class, which branches on that value.
    ''' </summary>
    Public Shared Function ForDialect(dialect As DatabaseDialect) As QuerySqlBuilderBase
        Return New DialectSelectSqlBuilder(dialect)
    End Function

    ''' <summary>
    ''' SQL Server and Access limit the rows with TOP n after SELECT; the other dialects with a
    ''' closing LIMIT n.
    ''' </summary>
    Private NotInheritable Class DialectSelectSqlBuilder
        Inherits QuerySqlBuilderBase

        Private ReadOnly _dialect As DatabaseDialect

        Public Sub New(dialect As DatabaseDialect)
            _dialect = dialect
        End Sub

        Protected Overrides ReadOnly Property Dialect As DatabaseDialect
            Get
                Return _dialect
            End Get
        End Property

        ''' <summary>
        ''' Picks between GetSelectModifiers and GetSuffix, so for a set TopCount only one of them
        ''' writes the row limit.
        ''' </summary>
        Private ReadOnly Property UsesTop As Boolean
            Get
                Return _dialect = DatabaseDialect.SqlServer OrElse _dialect = DatabaseDialect.MicrosoftAccess
            End Get
        End Property

        Protected Overrides Function QuoteIdentifier(value As String) As String
            Return IdentifierQuoter.FormatIdentifier(_dialect, value)
        End Function

        Protected Overrides Function FormatTable(table As QueryTable) As String
            ' An unaliased table is written as its qualified name alone. An aliased one adds AS
            ' and the alias, quoted for the dialect.
            If Not IsAliasedTable(table) Then Return GetQualifiedTableName(table)
            Return $"{GetQualifiedTableName(table)} AS {QuoteIdentifier(table.AliasName)}"
        End Function

        Protected Overrides Function GetSelectModifiers(query As QueryDefinition) As String
            If Not UsesTop OrElse Not query.TopCount.HasValue Then Return String.Empty
            ' The leading space separates TOP from the words before it. With TopCount 10 on SQL
            ' Server this gives " TOP 10", while GetSuffix returns empty.
            Return $" TOP {query.TopCount.Value}"
        End Function

        Protected Overrides Function GetSuffix(query As QueryDefinition) As String
            ' With no TopCount, both methods return empty, so the statement has no row limit.
            If UsesTop OrElse Not query.TopCount.HasValue Then Return String.Empty
            Return $"LIMIT {query.TopCount.Value}"
        End Function

    End Class

End Class
