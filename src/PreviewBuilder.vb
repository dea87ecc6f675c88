''' <summary>
''' Decides whether a result grid can write its edits back: only a result of one schema table,
''' with no joins, grouping or expressions, that holds all of that table's key columns.
''' </summary>
Friend Module PreviewBuilder

    ''' <summary>
    ''' Builds the binding for a result. query is the designed query the SQL came from, or Nothing
    ''' for typed SQL, whose source table is then not known, so the result stays read-only.
    ''' </summary>
    Public Function Build(connection As ConnectionInfo, query As QueryDefinition, data As DataTable, sql As String) As TableBinding
        Dim binding As New TableBinding() With {.Connection = connection}
        If query Is Nothing OrElse query.Tables.Count = 0 Then
            binding.ReadOnlyReason = Localizer.GetString("lblReadOnlyTypedSql", "the source table of typed SQL is not known")
            Return binding
        End If
        If query.Tables.Count > 1 OrElse query.Joins.Count > 0 Then
            binding.ReadOnlyReason = Localizer.GetString("lblReadOnlyJoins", "the result comes from more than one table")
            Return binding
        End If
        If query.Columns.Any(Function(c) c.GroupBy OrElse Not String.IsNullOrWhiteSpace(c.Aggregate)) Then
            binding.ReadOnlyReason = Localizer.GetString("lblReadOnlyAggregates", "the result is grouped or aggregated")
            Return binding
        End If

        Dim table = query.Tables(0).SchemaTable
        ' Expressions and aliases give result columns the table does not have, and the updater
        ' writes each result column under its own name.
        If table Is Nothing OrElse data.Columns.Cast(Of DataColumn)().Any(Function(dc) Not table.Columns.Any(Function(c) String.Equals(c.Name, dc.ColumnName, StringComparison.OrdinalIgnoreCase))) Then
            binding.ReadOnlyReason = Localizer.GetString("lblReadOnlyExpressions", "the result has columns that are not columns of the table")
            Return binding
        End If
        Dim keys = table.Columns.Where(Function(c) c.IsPrimaryKey).Select(Function(c) c.Name).ToList()
        If keys.Count = 0 OrElse Not keys.All(Function(k) data.Columns.Contains(k)) Then
            binding.ReadOnlyReason = Localizer.GetString("lblReadOnlyNoKey", "the result does not hold the table's key columns")
            Return binding
        End If

        ' Columns the database fills are shown read-only and left out of inserts and updates.
        For Each column In table.Columns.Where(Function(c) data.Columns.Contains(c.Name) AndAlso (c.IsIdentity OrElse c.IsComputed OrElse c.IsRowVersion OrElse c.IsGenerated))
            data.Columns(column.Name).ReadOnly = True
        Next
        binding.SourceTable = table
        binding.KeyColumnNames = keys
        binding.CanEdit = True
        Return binding
    End Function

End Module
