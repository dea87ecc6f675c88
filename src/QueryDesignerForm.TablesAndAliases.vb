Partial Friend NotInheritable Class QueryDesignerForm
    Inherits Form

    ''' <summary>
    ''' Asks, then removes the selected table, view or column and drops its references from the design.
    ''' </summary>
    Private Sub DeleteSelectedItem(sender As Object, e As EventArgs)

        Dim selectedNode As TreeNode = Me.tree.SelectedNode

        If selectedNode Is Nothing Then Return

        If _tableDialogs Is Nothing Then Return

        Dim table As TableInfo = TryCast(selectedNode.Tag, TableInfo)
        Dim column As ColumnInfo = TryCast(selectedNode.Tag, ColumnInfo)

        ' For a column node the table comes from the parent node's Tag. The root Tables and Views
        ' nodes carry no Tag, so they fall through and nothing happens.
        If column IsNot Nothing Then
            If selectedNode.Parent IsNot Nothing Then
                table = TryCast(selectedNode.Parent.Tag, TableInfo)
            End If
        End If

        If table IsNot Nothing Then
            Dim Question As String
            If column IsNot Nothing Then
                Question = String.Format(Localizer.Translate(StringTable.ReadString(71806), StringTable.ReadString(71847)), column.Name, table.QualifiedName)
            Else
                If table.IsView Then
                    Question = String.Format(Localizer.Translate(StringTable.ReadString(71970), StringTable.ReadString(72007)), table.QualifiedName)
                Else
                    Question = String.Format(Localizer.Translate(StringTable.ReadString(72090), StringTable.ReadString(72129)), table.QualifiedName)
                End If
            End If
            ' Yes is the default button.
            If IxviVik.SharedTaskDialog.MsgYesNo(Question, IxviVik.SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes, Localizer.Translate(StringTable.ReadString(42743), StringTable.ReadString(42758)), IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Me) = IxviVik.SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes Then
                Dim Ok As Boolean
                If column IsNot Nothing Then
                    Ok = _tableDialogs.TryDropTable(table, column)
                Else
                    Ok = _tableDialogs.TryDropTable(table)
                End If
                ' References are dropped only when the remover reports success.
                If Ok Then
                    RemoveTableReferences(table, column)
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Executed when user asks to delete a graphical element
    ''' </summary>
    Private Sub RemoveTableReferences(removedTable As TableInfo, removedColumn As ColumnInfo)

        ' Find all tables from this same table and remove them
        Dim tableIds As HashSet(Of Guid) = New HashSet(Of Guid)((From item In _query.Tables Where String.Equals(item.SchemaName, removedTable.SchemaName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(item.TableName, removedTable.Name, StringComparison.OrdinalIgnoreCase)).[Select](Of Guid)(Function(t) t.Id))
        ' Every query table made from this schema table is matched by schema and name, since a
        ' schema reload gives new objects, so each aliased copy is removed. If none match, the
        ' diagram and SQL are not refreshed.
        If tableIds.Count > 0 Then
            If removedColumn IsNot Nothing Then
                ' A dropped column takes only the joins and columns that use it; the table stays.
                _query.Joins.RemoveAll(Function(j) (tableIds.Contains(j.LeftTable.Id) AndAlso String.Equals(j.LeftColumn, removedColumn.Name, StringComparison.OrdinalIgnoreCase)) OrElse (tableIds.Contains(j.RightTable.Id) AndAlso String.Equals(j.RightColumn, removedColumn.Name, StringComparison.OrdinalIgnoreCase)))
                _query.Columns.RemoveAll(Function(c) c.Table IsNot Nothing AndAlso tableIds.Contains(c.Table.Id) AndAlso String.Equals(c.SourceColumn, removedColumn.Name, StringComparison.OrdinalIgnoreCase))
            Else
                ' Joins and columns that point at the removed table ids go first, so no join or
                ' column is left referring to a table that is gone. Expression columns have no
                ' table.
                _query.Joins.RemoveAll(Function(j) tableIds.Contains(j.LeftTable.Id) OrElse tableIds.Contains(j.RightTable.Id))
                _query.Columns.RemoveAll(Function(c) c.Table IsNot Nothing AndAlso tableIds.Contains(c.Table.Id))
                _query.Tables.RemoveAll(Function(t) tableIds.Contains(t.Id))
                ' The target is cleared if it pointed at a removed table.
                If _query.TargetTableId IsNot Nothing Then
                    If tableIds.Contains(_query.TargetTableId.Value) Then
                        _query.TargetTableId = Nothing
                    End If
                End If
            End If
            diagram.LoadQuery(_query)
            ' The target list and the grid rows follow the design, as after any other change.
            RefreshQueryState()
        End If

    End Sub


    ''' <summary>
    ''' The caption of the tree's tables node.
    ''' </summary>
    Private Function GetTablesCaption() As String
        Return Localizer.Translate(StringTable.ReadString(71674), StringTable.ReadString(71674))
    End Function

    ''' <summary>
    ''' Dibuja el árbol de tablas en el control TreeView
    ''' </summary>
    Private Sub RebuildTree()

        ' EndUpdate sits in Finally, so the tree repaints even if building it fails.
        Me.tree.BeginUpdate()
        Try

            Me.tree.Nodes.Clear()

            Dim tablesNode As TreeNode = tree.Nodes.Add(StringTable.ReadString(71674), GetTablesCaption())
            tablesNode.ImageKey = StringTable.ReadString(124)
            tablesNode.SelectedImageKey = StringTable.ReadString(124)
            Dim viewsNode As TreeNode = tree.Nodes.Add(StringTable.ReadString(69152), StringTable.ReadString(69152))
            viewsNode.Text = Localizer.Translate(StringTable.ReadString(69163), StringTable.ReadString(69152))
            viewsNode.ImageKey = StringTable.ReadString(622)
            viewsNode.SelectedImageKey = StringTable.ReadString(622)

            For Each table As TableInfo In _schema.Tables.OrderBy(Function(x) x.QualifiedName)
                Dim tableNode As TreeNode = (If(table.IsView, viewsNode, tablesNode)).Nodes.Add(table.QualifiedName)
                ' DeleteSelectedItem reads this Tag to find the table or column to remove.
                tableNode.Tag = table
                tableNode.ImageKey = StringTable.ReadString(429)
                tableNode.SelectedImageKey = StringTable.ReadString(429)
                For Each Field As ColumnInfo In table.Columns.OrderBy(Function(x) x.Ordinal)
                    Dim fieldNode As TreeNode = tableNode.Nodes.Add(Field.NameAndType)
                    fieldNode.Tag = Field
                    Dim imageKey As String
                    ' Indexed and primary-key columns share one icon.
                    If Not Field.IsIndexed AndAlso Not Field.IsPrimaryKey Then
                        imageKey = StringTable.ReadString(111)
                    Else
                        imageKey = StringTable.ReadString(71647)
                    End If
                    fieldNode.ImageKey = imageKey
                    fieldNode.SelectedImageKey = imageKey
                Next
            Next

            Call tablesNode.Expand()
            Call viewsNode.Expand()

        Finally

            Me.tree.EndUpdate()

        End Try

    End Sub


    Private Sub ShowAddTablesDialog(sender As Object, e As EventArgs) Handles btnAddTables.Click

        If EnsureFormatAllowed(True) = True Then
            If _schema Is Nothing Then
                IxviVik.SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(52460), StringTable.ReadString(52485)), IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Me.Text, Me)
                Return
            End If

            Using SelectTablesDialog As TableSelectionForm = New TableSelectionForm(_schema, _query.Tables)
                If SelectTablesDialog.ShowDialog(Me) <> DialogResult.OK Then Return

                ' Each new table is placed 25 pixels further down and right, starting after the
                ' existing tables. With 2 existing tables the next ones land at (80,80), then
                ' (105,105).
                Dim maxY As Integer = _query.Tables.Count * 25

                For Each f As TableInfo In SelectTablesDialog.CheckedTables
                    diagram.AddTable(New QueryTable() With {
                        .SchemaTable = f,
                        .AliasName = String.Empty,
                        .Position = New Point(30 + maxY, 30 + maxY)
                        })
                    maxY += 25
                Next
                RefreshSql(False)
            End Using
        End If

    End Sub


    Private Function GenerateTableAlias(tableName As String) As String
        Dim prefix As String = New String((From ch In tableName Where Char.IsLetter(ch)).Take(1).ToArray).ToUpperInvariant
        ' A name with no letters falls back to a fixed prefix.
        If String.IsNullOrEmpty(prefix) Then prefix = StringTable.ReadString(72256)
        Dim candidate = prefix
        Dim counter = 1
        ' Each clash bumps the suffix. For "orders" the candidates are "O", then "O2", then "O3",
        ' compared case-insensitively against each table's DisplayName.
        While _query.Tables.Any(Function(t) String.Equals(t.DisplayName, candidate, StringComparison.OrdinalIgnoreCase))
            counter += 1
            candidate = prefix & counter.ToString()
        End While
        Return candidate
    End Function


    ''' <summary>
    ''' Executed when user asks to add a new column.
    ''' </summary>
    Private Sub AddColumnToQuery(table As QueryTable, column As ColumnInfo) Handles diagram.ColumnActivated

        If EnsureFormatAllowed(True) = True Then
            If table IsNot Nothing Then
                If column IsNot Nothing Then
                    ' SortOrder is read before Add, so it is 1-based: the first column gets 1. An
                    ' empty alias makes the column a candidate for an automatic alias.
                    _query.Columns.Add(New QueryColumn() With {
                    .Table = table,
                    .SourceColumn = column.Name,
                    .AliasName = String.Empty,
                    .AliasIsAutomatic = False,
                    .Visible = True,
                    .SortOrder = _query.Columns.Count + 1
                    })
                    ' Aliases are assigned before the grid and SQL are rebuilt, so both show the
                    ' final names.
                    AssignColumnAliases()
                    RebuildGridRows()
                    RefreshSql(False)
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' Calculates the aliases of the columns.
    ''' </summary>
    Private Sub AssignColumnAliases()
        ' Expression columns are left out of grouping, so they never get an automatic alias.
        Dim sourceColumns = (From item In _query.Columns Where (item.IsExpression = False)).ToList()
        ' Grupo los campos por nombre de columna y si estan más de una vez les calculo un alias.
        Dim columnGroups = sourceColumns.GroupBy(Function(item) item.SourceColumn, StringComparer.OrdinalIgnoreCase).ToArray()

        For Each columnGroup In columnGroups

            Dim groupColumns As List(Of QueryColumn) = columnGroup.ToList()
            ' If the column exists only in one table then
            ' remove the alias if it is automatic.
            If groupColumns.Count <= 1 Then
                ' A group has at least one item, so index 0 always exists. Only an automatic alias
                ' is cleared; a manual one stays.
                Dim ColumnViewModel As QueryColumn = groupColumns(0)
                If ColumnViewModel.AliasIsAutomatic Then
                    ColumnViewModel.AliasName = String.Empty
                    ColumnViewModel.AliasIsAutomatic = False
                End If
                Continue For
            End If

            ' Only manual, non-blank aliases from every column, expressions included, are reserved
            ' here. Automatic aliases are rebuilt on each call, so they may change when columns
            ' come or go.
            Dim usedAliases As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            ' Retrieve the list of existing alias.
            For Each existing In _query.Columns
                If existing IsNot Nothing Then
                    If Not String.IsNullOrWhiteSpace(existing.AliasName) Then
                        If Not existing.AliasIsAutomatic Then
                            usedAliases.Add(existing.AliasName)
                        End If
                    End If
                End If
            Next

            ' Calculates the alias for each column.
            For Each ColumnViewModel As QueryColumn In groupColumns
                If String.IsNullOrWhiteSpace(ColumnViewModel.AliasName) OrElse ColumnViewModel.AliasIsAutomatic Then
                    Dim TableName As String
                    If ColumnViewModel.Table Is Nothing Then
                        TableName = StringTable.ReadString(72256)
                    Else
                        TableName = ColumnViewModel.Table.DisplayName
                    End If
                    ' Only letters and digits of the table name are kept. "dbo.Order Lines"
                    ' becomes "dboOrderLines".
                    Dim trimmedTableName As String = New String(TableName.Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
                    If String.IsNullOrWhiteSpace(trimmedTableName) Then trimmedTableName = StringTable.ReadString(72256)

                    Dim TablePlusColumn As String = ColumnViewModel.SourceColumn & StringTable.ReadString(12590) & trimmedTableName
                    Dim FinalAlias As String = TablePlusColumn

                    Dim suffix As Integer = 2
                    ' Manual aliases are reserved first, so a generated alias never takes one.
                    ' Suffixes start at 2: if both Id+sep+A and Id+sep+A+sep+2 are taken, the
                    ' result is Id+sep+A+sep+3.
                    While usedAliases.Contains(FinalAlias)
                        FinalAlias = TablePlusColumn & StringTable.ReadString(12590) & suffix.ToString()
                        suffix += 1
                    End While
                    ColumnViewModel.AliasName = FinalAlias
                    ColumnViewModel.AliasIsAutomatic = True
                    Call usedAliases.Add(FinalAlias)
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Table aliases are resolved before column aliases, because column aliases are built from each
    ''' table's DisplayName. The grid and SQL are rebuilt last so they see both.
    ''' </summary>
    Private Sub RefreshQueryState() Handles diagram.QueryChanged
        ' If a table name is considered as repeated then indicates it to the table for displaying purposes
        ResolveTableAliases()

        ' Calculates the column aliases
        AssignColumnAliases()

        ' Updates information of the columns
        diagram.RefreshColumns()

        RefreshTargetOptions()

        RebuildGridRows()

        RefreshSql(False)
    End Sub


    ''' <summary>
    ''' Calculates the names of the tables.
    ''' </summary>
    Private Sub ResolveTableAliases()

        Dim duplicatedNames As List(Of String) = New List(Of String)()

        For Each Table In _query.Tables
            If Table IsNot Nothing Then
                If Table.SchemaTable IsNot Nothing Then
                    Dim schemaTableName As String = Table.SchemaTable.Name
                    Dim TableCount As Integer = 0
                    For Each otherTable In _query.Tables
                        If otherTable IsNot Nothing Then
                            If otherTable.SchemaTable IsNot Nothing Then
                                If String.Equals(otherTable.SchemaTable.Name, schemaTableName, StringComparison.OrdinalIgnoreCase) Then
                                    TableCount += 1
                                End If
                            End If
                        End If
                    Next
                    If TableCount > 1 Then
                        ' Duplicates are counted case-insensitively, but this check and the one at
                        ' the lookup below use plain string equality.
                        If Not duplicatedNames.Exists(Function(name) name = schemaTableName) Then
                            Call duplicatedNames.Add(schemaTableName)
                        End If
                    End If
                End If
            End If
        Next

        Dim AliasIndex As Integer = 0
        For Each Table In _query.Tables
            If Table IsNot Nothing Then
                '
                ' If the same table has been used more than once then
                ' I must add alias to each table
                '
                If Table.SchemaTable IsNot Nothing Then

                    ' Non-duplicated tables lose only automatic aliases; a manual alias is kept.
                    If duplicatedNames.Exists(Function(name) name = Table.SchemaTable.Name) Then
                        If String.IsNullOrWhiteSpace(Table.AliasName) OrElse Table.AliasIsAutomatic Then
                            Table.AliasName = GetAliasForIndex(AliasIndex)
                            Table.AliasIsAutomatic = True
                        End If
                        ' The index advances for every duplicated table, even one whose manual
                        ' alias is kept, so letters follow list position. With Orders, Customers,
                        ' Orders, the first Orders gets A and the second gets B.
                        AliasIndex += 1
                    Else
                        If Table.AliasIsAutomatic Then
                            Table.AliasName = String.Empty
                            Table.AliasIsAutomatic = False
                        End If
                    End If

                End If
            End If
        Next

    End Sub


    Private Shared Function GetAliasForIndex(index As Integer) As String
        If index < 26 Then
            ' Indexes 0 to 25 map to A to Z. From 26 on, the fallback prefix is followed by the
            ' 1-based number, so index 26 gives prefix & "27".
            Return Strings.ChrW(65 + index).ToString()
        Else
            Return StringTable.ReadString(72256) & (index + 1).ToString()
        End If
    End Function


End Class
