Imports IxviVik

Partial Friend NotInheritable Class QueryDesignerForm
    Inherits Form

    ' ══════════════════════════════════════════════════════════════════════════
    '  EVENTI — DB
    ' ══════════════════════════════════════════════════════════════════════════

    Private Sub OnImportSqlClick( sender As Object, e As EventArgs ) Handles btnImportSql.Click

        ' Schema lookups during import need a connected schema; without one, only a message is
        ' shown.
        If _schema Is Nothing OrElse _connection Is Nothing Then
            SharedTaskDialog.MsgOk( Localizer.GetText( "", "" ), _
                                    SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, _
                                    Text, _
                                    Me )
            Return
        End If

        ' The save prompt appears only when there are unsaved changes and the designer actually
        ' holds something.
        If _isDirty Then
            If HasDesignContent( ) Then
                Dim checkSaveDiagramSession As DialogResult = SharedTaskDialog.MsgYesNoCancel( Localizer.GetText( "", "" ), _
                                                               SharedTaskDialog.MsgButtonsYesNoCancelEnum.MsgResponseYes, _
                                                               Localizer.GetText( "", "" ), _
                                                               SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, _
                                                               Me )
                If checkSaveDiagramSession = DialogResult.Cancel
                    Return
                ElseIf checkSaveDiagramSession = DialogResult.Yes
                    btnSaveSession_Click( btnSaveSession, EventArgs.Empty )
                    ' Still dirty after the save handler means the save did not complete, so the
                    ' import stops rather than discard unsaved work.
                    If _isDirty Then
                        Return
                    End If
                End If
            End If
        End If

        Using dlg As New SqlAnalyzeDialog( GetEditorSql( ) )
            If dlg.ShowDialog( Me ) = DialogResult.OK Then
                Dim parsedQuery As SavedQuery
                Try
                    ' Parse and validate against the schema before touching _query, so a bad
                    ' import leaves the current design unchanged.
                    parsedQuery = QueryParser.Parse( dlg.SqlText )
                    BindQuery( parsedQuery )
                Catch ex As Exception
                    SharedTaskDialog.MsgOk( ex.Message, _
                                            SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, _
                                            Localizer.GetText( "", "" ), _
                                            Me )
                    Return
                End Try

                ' Replacing is confirmed only after validation has succeeded, so the user is not
                ' asked about a query that would be rejected anyway.
                If HasDesignContent( ) Then
                    If SharedTaskDialog.MsgYesNo( Localizer.GetText( "", "" ), _
                                                  SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes, _
                                                  Localizer.GetText( "", "" ), _
                                                  SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, _
                                                  Me ) <> SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes
                        Return
                    End If
                End If

                LoadIntoDesigner( parsedQuery )
            End If
        End Using

    End Sub

#Region "####### SORGENTE SQL #######"

    Private Function GetEditorSql( ) As String
        Dim sql As String = If(editor Is Nothing, String.Empty, editor.EditorText )
        ' Editor text that matches the language flag is not offered as SQL to analyse.
        If MatchesLanguageFlag( sql ) Then
            Return String.Empty
        End If
        Return sql
    End Function

    ''' <summary>
    ''' Any table, join or column, a non-default command, a target table, DISTINCT or TOP counts as
    ''' design content.
    ''' </summary>
    Private Function HasDesignContent( ) As Boolean
        If _query.Tables.Count > 0 _
        OrElse _query.Joins.Count > 0 _
        OrElse _query.Columns.Count > 0 Then
            Return True
        End If

        If _query.CommandType <> QueryCommandType.SelectCommand _
        OrElse _query.TargetTableId.HasValue _
        OrElse _query.Distinct _
        OrElse _query.TopCount.HasValue Then
            Return True
        End If

        ' Non-blank editor text also counts, unless it matches the language flag.
        Dim baselineSql As String = If(editor Is Nothing, String.Empty, editor.EditorText )
        Return Not String.IsNullOrWhiteSpace(baselineSql _
                                             ) _
                                             AndAlso Not MatchesLanguageFlag(baselineSql )
    End Function

    Private Sub BindQuery( parsedQuery As SavedQuery )
        If parsedQuery Is Nothing Then Throw New ArgumentNullException( NameOf( parsedQuery ))

        Dim tableLookup As New Dictionary( Of String, TableInfo )( StringComparer.OrdinalIgnoreCase )

        For Each te As TableEntry In parsedQuery.Tables
            Dim schemaTable As TableInfo = FindSchemaTable( te.SchemaName, te.TableName )
            If schemaTable Is Nothing Then
                Throw New InvalidOperationException( String.Format( Localizer.GetText( "", "La tabella '{0}' non esiste nel database corrente." ),
                                                                    If(String.IsNullOrWhiteSpace( te.SchemaName ), te.TableName, te.SchemaName & "." & te.TableName ) )
                                                   )
            End If

            Dim lookupName As String = If(String.IsNullOrWhiteSpace( te.AliasName ), te.TableName, te.AliasName )
            ' On a duplicate alias the first table keeps the key. The bare table name is also
            ' registered, so a qualifier may use the table name even when an alias exists.
            If Not tableLookup.ContainsKey( lookupName ) Then
                tableLookup( lookupName ) = schemaTable
            End If
            If Not tableLookup.ContainsKey( te.TableName ) Then
                tableLookup( te.TableName ) = schemaTable
            End If
        Next

        For Each join As JoinEntry In parsedQuery.Joins
            Dim leftTable As TableInfo = Nothing
            Dim rightTable As TableInfo = Nothing
            ' Both sides of a join must name a table or alias declared in the query.
            If Not tableLookup.TryGetValue( join.LeftQualifier, leftTable _
                                            ) OrElse Not tableLookup.TryGetValue( join.RightQualifier, rightTable _
                                            ) Then
                Throw New InvalidOperationException( Localizer.GetText( "", "Import della sessione fallito: join non coerente con le tabelle salvate." )
                                                   )
            End If
            ValidateColumn( leftTable, join.LeftQualifier, join.LeftColumn )
            ValidateColumn( rightTable, join.RightQualifier, join.RightColumn )
        Next

        For Each ec As ColumnEntry In parsedQuery.Columns
            ' Expression columns are not checked against the schema; only plain columns are.
            If String.IsNullOrWhiteSpace( ec.Expression _
                                          ) Then
                Dim schemaTable As TableInfo = FindTableForColumn( ec.Qualifier, ec.ColumnName, tableLookup )
                ' Two copies of one table make an unqualified column ambiguous, as the load finds.
                If schemaTable IsNot Nothing AndAlso String.IsNullOrWhiteSpace( ec.Qualifier ) AndAlso parsedQuery.Tables.Where( Function( t ) FindSchemaTable( t.SchemaName, t.TableName ) Is schemaTable ).Count() > 1 Then
                    schemaTable = Nothing
                End If
                If schemaTable Is Nothing Then
                    ' A blank qualifier here means no table, or more than one, has the column, so
                    ' the error reports only the column name.
                    If String.IsNullOrWhiteSpace( ec.Qualifier _
                                                  ) Then
                        Throw New InvalidOperationException( String.Format( Localizer.GetText( "", "Import della sessione fallito: colonna '{0}.{1}' non trovata." ),
                                                                            String.Empty, ec.ColumnName )
                                                           )
                    End If
                    Throw New InvalidOperationException( String.Format( Localizer.GetText( "", "Import della sessione fallito: alias/tabella '{0}' non trovato." ),
                                                                        ec.Qualifier )
                                                       )
                End If
                ' With no qualifier, the error message names the schema table instead.
                ValidateColumn( schemaTable, If(String.IsNullOrWhiteSpace( ec.Qualifier ), schemaTable.Name, ec.Qualifier ), ec.ColumnName )
            End If
        Next
    End Sub

    Private Sub ValidateColumn( schemaTable As TableInfo, qualifier As String, colName As String )
        If schemaTable Is Nothing OrElse Not schemaTable.Columns.
            Any(
                Function( sc ) sc.Name.Equals( colName, StringComparison.OrdinalIgnoreCase )
                ) Then
            Throw New InvalidOperationException( String.Format( Localizer.GetText( "", "Import della sessione fallito: colonna '{0}.{1}' non trovata." ),
                                                                qualifier, colName )
                                               )
        End If
    End Sub

    Private Function FindTableForColumn( qualifier As String, colName As String, lookup As Dictionary( Of String, TableInfo
                        ) ) As TableInfo
        ' A qualifier, when present, takes priority over searching by column name.
        Dim table As TableInfo = FindSchemaTableByQualifier( qualifier, lookup )
        If table IsNot Nothing Then Return table

        If String.IsNullOrWhiteSpace( qualifier ) AndAlso Not String.IsNullOrWhiteSpace( colName ) Then
            ' Distinct is needed because each TableInfo is stored under both its alias and its
            ' table name; without it one table would count twice and every unqualified column
            ' would look ambiguous.
            Dim candidates As List( Of TableInfo ) = lookup.Values.
                Distinct().
                Where(
                    Function( st ) st IsNot Nothing AndAlso st.Columns.
                        Any(
                            Function( sc ) sc.Name.Equals( colName, StringComparison.OrdinalIgnoreCase )
                            )
                    ).ToList()
            ' An unqualified column resolves only when exactly one distinct table has it; zero or
            ' several matches return Nothing.
            If candidates.Count = 1 Then Return candidates( 0 )
        End If

        Return Nothing
    End Function

    Private Function FindSchemaTableByQualifier( qualifier As String, lookup As Dictionary( Of String, TableInfo
                        ) ) As TableInfo
        ' A blank qualifier never matches; the caller then falls back to searching by column name.
        If String.IsNullOrWhiteSpace( qualifier ) Then Return Nothing

        Dim result As TableInfo = Nothing
        If lookup.TryGetValue( qualifier, result ) Then Return result

        Dim parts As List( Of String ) = qualifier.Split( "."c ).
            Select(
                Function( p ) p.Trim()
                ).
            Where(
                Function( p ) p.Length > 0
                ).
            ToList()

        ' Fallback to the last dotted segment, so "sales.o" resolves through the key "o".
        If parts.Count > 0 AndAlso lookup.TryGetValue( parts( parts.Count - 1 ),
            result
            ) Then
            Return result
        End If

        Return Nothing
    End Function

    Private Function FindSchemaTable( schemaName As String, tableName As String ) As TableInfo
        ' Table and schema names are compared ignoring case, like the alias and column lookups.
        Dim candidates As List( Of TableInfo ) = _schema.Tables.
            Where(
                Function( curr ) curr IsNot Nothing AndAlso curr.Name IsNot Nothing AndAlso curr.Name.Equals( tableName, StringComparison.OrdinalIgnoreCase )
                ).ToList()

        ' With a schema given, both schema and name must match. Without one, a unique name match
        ' wins; otherwise only a table with a blank schema is accepted, and Nothing is returned if
        ' none has one.
        If Not String.IsNullOrWhiteSpace( schemaName ) Then
            Return candidates.Find(
                Function( curr ) curr.SchemaName IsNot Nothing AndAlso curr.SchemaName.Equals( schemaName, StringComparison.OrdinalIgnoreCase )
                )
        ElseIf candidates.Count = 1 Then
            Return candidates( 0 )
        Else
            Return candidates.FirstOrDefault(
                Function( curr ) String.IsNullOrWhiteSpace( curr.SchemaName )
                )
        End If
    End Function

#End Region

#Region "####### DIAGRAM #######"

    Private Sub LoadIntoDesigner( parsedQuery As SavedQuery )
        Dim tiDict As New Dictionary( Of String, QueryTable )(
            StringComparer.OrdinalIgnoreCase
            )

        ' Reset clears the current design. Tables must be built before joins, columns and clauses,
        ' because those steps look them up in tiDict.
        _query.Reset()
        _query.Distinct = parsedQuery.Distinct
        _query.TopCount = parsedQuery.TopCount

        Dim tableIndex As Integer = 0
        For Each te As TableEntry In parsedQuery.Tables
            Dim ti As QueryTable

            ti = New QueryTable() With {
                .SchemaTable      = FindSchemaTable( te.SchemaName, te.TableName ),
                .AliasName        = te.AliasName,
                .AliasIsAutomatic = False,
                .TableHint        = te.TableHint,
                .Position         = New Point( 30 + ( tableIndex Mod 4 ) * 270, 30 + ( tableIndex \ 4 ) * 245 )
            }
            _query.Tables.Add( ti _
                             )
            ' As in BindQuery, the first table keeps a duplicate alias, and the bare table name is
            ' added only if that key is still free.
            Dim lookupName As String = If(String.IsNullOrWhiteSpace( te.AliasName ), te.TableName, te.AliasName )
            If Not tiDict.ContainsKey( lookupName ) Then
                tiDict( lookupName ) = ti
            End If
            If Not tiDict.ContainsKey( te.TableName ) Then
                tiDict( te.TableName ) = ti
            End If
            tableIndex += 1
        Next

        For Each js As JoinEntry In parsedQuery.Joins
            Dim leftTi As QueryTable = Nothing
            Dim rightTi As QueryTable = Nothing
            If Not tiDict.TryGetValue( js.LeftQualifier, leftTi ) OrElse Not tiDict.
                        TryGetValue(
                        js.RightQualifier,
                        rightTi
                        ) Then
                Throw New InvalidOperationException( Localizer.GetText( "", "Import della sessione fallito: join non coerente con le tabelle salvate." )
                                                   )
            End If

            _query.Joins.Add( New QueryJoin() With {
                .LeftTable            = leftTi,
                .LeftColumn           = js.LeftColumn,
                .RightTable           = rightTi,
                .RightColumn          = js.RightColumn,
                .JoinType             = js.JoinType,
                .AdditionalCondition  = js.AdditionalCondition
            }
                )
        Next

        For Each ec As ColumnEntry In parsedQuery.Columns
            Dim col As New QueryColumn() With {
                .AliasName = ec.AliasName,
                .Visible   = True,
                .SortOrder = _query.Columns.Count + 1
            }

            If Not String.IsNullOrWhiteSpace( ec.Expression ) Then
                col.Expression = ec.Expression

            Else
                Dim ti As QueryTable = ResolveTable( ec.Qualifier,
                    ec.ColumnName,
                    tiDict
                    )
                If ti Is Nothing Then
                    Throw New InvalidOperationException( String.Format( Localizer.GetText( "", "Import della sessione fallito: alias/tabella '{0}' non trovato." ),
                                                                        ec.Qualifier )
                                                       )
                End If
                If ti.SchemaTable Is Nothing OrElse Not ti.SchemaTable.Columns.
                    Any(
                        Function( sc ) sc.Name.Equals( ec.ColumnName, StringComparison.OrdinalIgnoreCase
                                                      )
                        ) Then
                    Throw New InvalidOperationException( String.Format( Localizer.GetText( "", "Import della sessione fallito: colonna '{0}.{1}' non trovata." ),
                                                                        If(String.IsNullOrWhiteSpace(ec.Qualifier), ti.QualifiedName, ec.Qualifier), ec.ColumnName )
                                                       )
                End If
                col.Table        = ti
                col.SourceColumn = ec.ColumnName
            End If

            _query.Columns.Add( col _
                              )
        Next

        ' Grouping and the other clauses run after the columns exist, so they can attach to the
        ' rows created above.
        ApplyGroupBys( parsedQuery, tiDict )
        ApplyFilterClauses( parsedQuery, tiDict )
        ApplyHavingClauses( parsedQuery, tiDict )
        ApplySortOrder( parsedQuery, tiDict )

        ' Aliases are assigned before the diagram loads the query, so the canvas shows the final
        ' names.
        AssignColumnAliases()
        diagram.LoadQuery( _query )

        cboCommand.SelectedIndex = CInt( _query.CommandType )
        cboDistinct.Checked = _query.Distinct
        txtTop.Text = If(_query.TopCount.HasValue, _query.TopCount.Value.ToString(), String.Empty)

        RebuildGridRows()
        MarkUngroupedColumns()

        RefreshSql( True )
        ' Imported content has not been saved yet, so the designer is marked dirty.
        SetDirty( True )
    End Sub

    ''' <summary>
    ''' While the query groups, a shown table column that is neither grouped nor aggregated is not
    ''' valid SQL, so its Group By cell gets an error note. Rows were just rebuilt, so the others
    ''' carry none.
    ''' </summary>
    Private Sub MarkUngroupedColumns( )
        Dim grouped As Boolean = _query.Columns.Any( Function( c ) c.GroupBy OrElse Not String.IsNullOrWhiteSpace( c.Aggregate ) )
        For Each row As DataGridViewRow In grid.Rows
            Dim col As QueryColumn = TryCast( row.Tag, QueryColumn )
            If grouped AndAlso col IsNot Nothing AndAlso col.Visible AndAlso Not col.GroupBy _
               AndAlso String.IsNullOrWhiteSpace( col.Aggregate ) AndAlso String.IsNullOrWhiteSpace( col.Expression ) Then
                row.Cells( StringTable.ReadString( 68244 ) ).ErrorText = Localizer.GetText( "", "Column must be grouped or aggregated." )
            End If
        Next
    End Sub

    Private Sub ApplyGroupBys( parsedQuery As SavedQuery, tiDict As Dictionary( Of String, QueryTable
                        ) )
        For Each gby As GroupByEntry In parsedQuery.GroupBys
            Dim column As QueryColumn
            If Not String.IsNullOrWhiteSpace( gby.Expression _
                                              ) Then
                column = GetOrAddColumn( gby.Expression, False )
            Else
                column = ResolveColumn( gby.Qualifier, gby.ColumnName, tiDict, True )
            End If
            ' A GROUP BY entry that resolves to no column is skipped without an error.
            If column IsNot Nothing Then column.GroupBy = True
        Next
    End Sub

#End Region

End Class
