Imports System.Globalization
Imports System.IO
Imports System.Text
Imports IxviVik

Partial Friend NotInheritable Class QueryDesignerForm
    Inherits System.Windows.Forms.Form

#Region "Session documents"

    ''' <summary>
    ''' Rebuilds the whole design from a saved session. Any failure is reported in a dialog and
    ''' never propagates to the caller.
    ''' </summary>
    Private Sub LoadSessionFromFile(path As String)
        ' Kept True for the whole rebuild and reset in Finally, even on failure, so handlers
        ' watching this flag ignore the control changes made here.
        _isSyncing = True
        Try
            Dim targetId As Guid
            Cursor = Cursors.WaitCursor
            Dim design As DesignerSession = SessionStore.Load(path)
            ' A session with no stored connection string is rejected before anything on screen is
            ' touched.
            If design Is Nothing OrElse String.IsNullOrWhiteSpace(design.ConnectionString) Then
                Throw New InvalidDataException(Localizer.Translate(StringTable.ReadString(76865), StringTable.ReadString(76902)))
            End If
            If Not [Enum].IsDefined(GetType(DatabaseDialect), design.Dialect) Then
                Throw New InvalidDataException(Localizer.Translate(StringTable.ReadString(77007), StringTable.ReadString(77050)))
            End If

            ' Conexión
            Dim connection As New ConnectionInfo With {
                .Dialect = CType(design.Dialect, DatabaseDialect),
                .ConnectionString = SessionStore.DecodeBase64(design.ConnectionString),
                .DisplayName = design.ConnectionDisplayName
            }

            ' Forzar re-construir connection y provider aun si es el mismo dialeto y cs
            Dim prov As IKeyValueStore = SchemaReaderFactory.CreateSchemaReader(connection.Dialect)
            ' The schema is read before ClearQuery, so a session whose database cannot be read
            ' leaves the current design in place.
            Dim schema As DatabaseSchema = prov.ReadSchema(connection.ConnectionString)

            If String.IsNullOrWhiteSpace(connection.DisplayName) Then connection.DisplayName = prov.DescribeConnection(connection.ConnectionString)

            ' Cleared only after the new schema was obtained; from here on the form holds the new
            ' connection and schema.
            ClearQuery()

            _schema = schema
            _connection = connection

            ' Reconstruir QueryDesign
            Dim sourcesById As New Dictionary(Of String, QueryTable)(StringComparer.OrdinalIgnoreCase)
            ' Lookup is keyed by the stored Id text, compared case-insensitively, not by the
            ' parsed Guid. Joins and columns therefore still resolve when an Id is not a valid
            ' Guid. A duplicate Id keeps the later table for lookups, but both tables are added.
            ' Tables missing from the schema are skipped, and so is everything that refers to
            ' them.
            For Each t As DesignerSessionTable In design.Tables
                Dim st As TableInfo = _schema.FindTable(t.SchemaName, t.TableName)
                If Not st Is Nothing Then
                    Dim sid As Guid
                    If Not Guid.TryParse(t.Id, sid) Then sid = Guid.NewGuid()
                    ' A width or height of zero or less falls back to 245 x 220.
                    Dim src = New QueryTable() With {
                                .Id = sid,
                                .SchemaTable = st,
                                .AliasName = t.AliasName,
                                .AliasIsAutomatic = t.AliasIsAutomatic,
                                .TableHint = t.TableHint,
                                .Position = New Point(t.Left, t.Top),
                                .CardSize = New Size(If(t.Width > 0, t.Width, 245), If(t.Height > 0, t.Height, 220))
                            }
                    _query.Tables.Add(src)
                    sourcesById(t.Id) = src
                End If
            Next

            For Each j As DesignerSessionJoin In design.Joins
                Dim lsrc As QueryTable = Nothing
                Dim rsrc As QueryTable = Nothing
                ' A join is kept only when both its tables were restored.
                If sourcesById.TryGetValue(j.LeftTableId, lsrc) AndAlso sourcesById.TryGetValue(j.RightTableId, rsrc) Then
                    ' A join with an unknown join type is dropped. An unknown sort value on a
                    ' column falls back to None instead.
                    If [Enum].IsDefined(GetType(QueryJoinType), j.JoinType) Then
                        _query.Joins.Add(New QueryJoin() With {
                                                           .LeftTable = lsrc,
                                                           .LeftColumn = j.LeftColumn,
                                                           .RightTable = rsrc,
                                                           .RightColumn = j.RightColumn,
                                                           .JoinType = CType(j.JoinType, QueryJoinType),
                                                           .AdditionalCondition = j.AdditionalCondition
                                                       })
                    End If
                End If
            Next

            For Each col As DesignerSessionColumn In design.Columns
                Dim src As QueryTable = Nothing
                If sourcesById.TryGetValue(col.TableId, src) Then
                    Dim sort As SortDirection = SortDirection.None
                    If [Enum].IsDefined(GetType(SortDirection), col.Sort) Then
                        sort = CType(col.Sort, SortDirection)
                    End If
                    _query.Columns.Add(New QueryColumn() With {
                                                         .Table = src,
                                                         .SourceColumn = col.SourceColumn,
                                                         .Expression = col.Expression,
                                                         .AliasName = col.AliasName,
                                                         .AliasIsAutomatic = col.AliasIsAutomatic,
                                                         .Visible = col.Visible,
                                                         .Aggregate = col.Aggregate,
                                                         .GroupBy = col.GroupBy,
                                                         .Filter = col.Filter,
                                                         .OrFilter = col.OrFilter,
                                                         .Having = col.Having,
                                                         .OrHaving = col.OrHaving,
                                                         .Sort = sort,
                                                         .SortOrder = col.SortOrder,
                                                         .UpdateValue = col.UpdateValue
                                                     })
                End If
            Next

            ' An unknown command type leaves whatever value ClearQuery left in place.
            If [Enum].IsDefined(GetType(QueryCommandType), design.CommandType) Then
                _query.CommandType = CType(design.CommandType, QueryCommandType)
            End If

            _query.Distinct = design.Distinct
            _query.TopCount = design.TopCount

            ' The target is kept only if it parses and matches a restored table. A table that was
            ' given a new Guid on load cannot match.
            If Guid.TryParse(design.TargetTableId, targetId) Then
                If _query.Tables.Any(Function(tbl) tbl.Id = targetId) Then
                    _query.TargetTableId = targetId
                End If
            End If

            ' Diagram, tree and editor schema come first. The toolbar values are applied only
            ' after RefreshControlStates, then the grid rows are built.
            diagram.SetQueryDesign(_query)
            RebuildTree()

            ' Reconstruir el SQL
            editor.SetSchema(_schema, _query, DialectCatalog.ResolveDialectOrDefault(_connection))
            btnFormatSql.Checked = design.AutoFormatSql

            RefreshControlStates()

            ' Luego, vuelva a configurar algunas de las propiedades en el diseñador que afectarían el SQL
            cboCommand.SelectedIndex = CInt(_query.CommandType)
            cboDistinct.Checked = _query.Distinct
            txtTop.Text = If(_query.TopCount.HasValue, _query.TopCount.Value.ToString(), String.Empty)
            PrepareUpdateCheckMenu()
            PrepareOptimizationMenu()
            RebuildGridRows()
            ' Saved SQL text is applied last, so it replaces anything regenerated by the steps
            ' above.
            If Not String.IsNullOrWhiteSpace(design.SqlText) Then
                'Es posible que los datos de la sesión no incluyan SQL, pero el SQL puede ser más reciente que la 
                ' la última vez que se presionó el botón de aplicar cambios en el diálogo SQL, que es donde se analiza nuevamente el SQL.
                ' en QueryDesign. 
                editor.EditorText = design.SqlText
            Else
                'Si el sql no está en los datos de la sesión, se regenera desde el paso anterior de QueryDesign
                RefreshSql(False)
            End If

            ' Mark this file as the last opened session

            _documentPath = path
            ' Loading marks the document clean, even though the rebuild changed every part of the
            ' design.
            SetDirty(False)
            statusLabel.Text = $"{_connection.DisplayName}{StringTable.ReadString(2105)}{DialectNames.GetDialectName(_connection.Dialect)}"
            FillLastFiles()
        Catch ex As Exception
            ' Only the message text is shown.
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Translate(StringTable.ReadString(77133), StringTable.ReadString(77176)), Me)
        Finally
            Cursor = Cursors.Default
            _isSyncing = False
        End Try
    End Sub

    ''' <summary>
    ''' The form has no update-check menu to prepare, so there is nothing to do after a load.
    ''' </summary>
    Private Sub PrepareUpdateCheckMenu()
    End Sub

    ''' <summary>
    ''' The form has no optimization menu to prepare, so there is nothing to do after a load.
    ''' </summary>
    Private Sub PrepareOptimizationMenu()
    End Sub

    ''' <summary>
    ''' The form keeps no list of recently opened session files, so there is nothing to fill.
    ''' </summary>
    Private Sub FillLastFiles()
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        If ConfirmDiscardChanges() Then
            ClearQuery()
            _documentPath = String.Empty
            ' After clearing, the form stays dirty only if HasDesignContent still finds something.
            SetDirty(HasDesignContent())
        End If
    End Sub

    Private Sub tree_ItemDrag(sender As Object, e As ItemDragEventArgs) Handles tree.ItemDrag
        Dim node As TreeNode = TryCast(e.Item, TreeNode)
        ' Only tree nodes tagged with a TableInfo can be dragged, and they are offered as a copy.
        Dim table As TableInfo = If(node Is Nothing, Nothing, TryCast(node.Tag, TableInfo))
        If table IsNot Nothing Then
            If EnsureFormatAllowed(False) Then
                tree.DoDragDrop(table, DragDropEffects.Copy)
            End If
        End If
    End Sub

    Private Sub diagram_TableDropped(table As TableInfo, location As Point) Handles diagram.TableDropped
        If EnsureFormatAllowed(True) Then
            If table IsNot Nothing Then
                ' A dropped table starts with an empty alias.
                diagram.AddTable(New QueryTable() With {
                                     .SchemaTable = table,
                                     .AliasName = String.Empty,
                                     .Position = location
                                 })
                RefreshSql(False)
            End If
        End If
    End Sub

    Private Sub txtTop_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtTop.KeyPress
        ' Only digits and control keys such as Backspace reach the box.
        If Not Char.IsControl(e.KeyChar) Then
            If Not Char.IsDigit(e.KeyChar) Then
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub btnNewSession_Click(sender As Object, e As EventArgs) Handles btnNewSession.Click
        If ConfirmDiscardChanges() Then
            NewDocument()
        End If
    End Sub

    Private Sub btnOpenSession_Click(sender As Object, e As EventArgs) Handles btnOpenSession.Click
        If Not ConfirmDiscardChanges() Then Return

        Using ofd As New OpenFileDialog()
            ofd.Title = Localizer.Translate(StringTable.ReadString(77225), StringTable.ReadString(77258))
            ofd.Filter = Localizer.Translate(StringTable.ReadString(76191), StringTable.ReadString(76226))
            ofd.CheckFileExists = True
            ofd.Multiselect = False
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return

            LoadSessionFromFile(ofd.FileName)
        End Using
    End Sub

    Private Sub btnSaveSession_Click(sender As Object, e As EventArgs) Handles btnSaveSession.Click

        SaveDocument(False)

    End Sub

    Private Sub btnGenerateSQL_Click(sender As Object, e As EventArgs) Handles btnGenerateSQL.Click
        CommitPendingEdits()
        RefreshSql(True)
    End Sub

    Private Sub btnCopySQL_Click(sender As Object, e As EventArgs) Handles btnCopySQL.Click
        ' Clipboard.SetText throws on an empty string, so blank SQL is not copied.
        If Not String.IsNullOrWhiteSpace(editor.EditorText) Then
            System.Windows.Forms.Clipboard.SetText(editor.EditorText)
        End If
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Close()
    End Sub

    Private Sub btnRefreshTree_Click(sender As Object, e As EventArgs) Handles btnRefreshTree.Click
        _tableDialogs.RefreshIfConnected()
    End Sub

    Private Sub btnCreateDatabase_Click(sender As Object, e As EventArgs) Handles btnCreateDatabase.Click
        _tableDialogs.CreateDatabase()
    End Sub

    Private Sub btnExecuteProfiler_Click(sender As Object, e As EventArgs) Handles btnExecuteProfiler.Click
        If Not (CanUseProfiler()) Then
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(77293), StringTable.ReadString(77344)), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Localizer.Translate(StringTable.ReadString(69381), StringTable.ReadString(69412)), Me)
            Return
        End If

        ' With a debugger attached, the executable is taken from a fixed path instead of the
        ' startup folder.
        Dim exeName As String = If(Debugger.IsAttached = True, Path.Combine(StringTable.ReadString(77498), StringTable.ReadString(77461)), Path.Combine(Application.StartupPath, StringTable.ReadString(77461)))

        If Not File.Exists(exeName) Then
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(77623), StringTable.ReadString(77664)), SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Localizer.Translate(StringTable.ReadString(69381), StringTable.ReadString(69412)), Me)
            Return
        End If

        Try
            ' Runs the executable directly with its own folder as working directory. Errors from
            ' building the arguments, such as a connection string the SQL Server builder cannot
            ' parse, end up in the catch below.
            Dim procInfo As New ProcessStartInfo With {
                .FileName = exeName,
                .WorkingDirectory = Path.GetDirectoryName(exeName),
                .UseShellExecute = False,
                .Arguments = GetProfilerApplicationArguments()
            }
            Process.Start(procInfo)
        Catch ex As Exception
            SharedTaskDialog.MsgOk(String.Format(CultureInfo.CurrentCulture, Localizer.Translate(StringTable.ReadString(77711), StringTable.ReadString(77750)), ex.Message), SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Translate(StringTable.ReadString(69381), StringTable.ReadString(69412)), Me)
        End Try
    End Sub

    ''' <summary>
    ''' The profiler works only on a SQL Server connection.
    ''' </summary>
    Private Function CanUseProfiler() As Boolean
        Return _connection IsNot Nothing AndAlso _connection.Dialect = DatabaseDialect.SqlServer
    End Function

    Private Function GetProfilerApplicationArguments() As String
        ' The stored connection string is read with the SQL Server builder, whatever the current
        ' dialect.
        Dim builder As New SqlClient.SqlConnectionStringBuilder(_connection.ConnectionString)
        Dim args As New List(Of String)()
        Dim instance As String = If(String.Equals(Localizer.CultureName, StringTable.ReadString(13570), StringComparison.OrdinalIgnoreCase), StringTable.ReadString(13570), StringTable.ReadString(59150))

        args.Add(StringTable.ReadString(77803))
        args.Add(instance)

        If Not String.IsNullOrWhiteSpace(builder.DataSource) Then
            args.Add(StringTable.ReadString(77822))
            args.Add(builder.DataSource)
        End If

        ' The same flag is always added. Its value depends on integrated security, and only in the
        ' other case are user and password appended when present.
        If builder.IntegratedSecurity Then
            args.Add(StringTable.ReadString(77837))
            args.Add(StringTable.ReadString(77848))
        Else
            args.Add(StringTable.ReadString(77837))
            args.Add(StringTable.ReadString(343))
            If Not String.IsNullOrWhiteSpace(builder.UserID) Then
                args.Add(StringTable.ReadString(77869))
                args.Add(builder.UserID)
            End If
            If Not String.IsNullOrEmpty(builder.Password) Then
                args.Add(StringTable.ReadString(77880))
                ' The password is passed as Base64 of its UTF-8 bytes. For example, "ab" becomes
                ' "YWI=".
                args.Add(Convert.ToBase64String(Encoding.UTF8.GetBytes(builder.Password)))
            End If
        End If

        Return JoinArguments(args)
    End Function

    Private Shared Function JoinArguments(args As IEnumerable(Of String)) As String
        Return String.Join(StringTable.ReadString(31068), args.Select(AddressOf QuoteArgument).ToArray())
    End Function

    Private Shared Function QuoteArgument(value As String) As String
        Dim v As String = If(value, String.Empty)
        ' A null value counts as empty. Non-empty values without space, tab, CR, LF or double
        ' quote are passed unchanged. Everything else is wrapped and has the quote string
        ' replaced.
        If v.Length > 0 AndAlso v.IndexOfAny(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, """"c}) < 0 Then
            Return v
        End If
        Dim builder As New StringBuilder()
        builder.Append(StringTable.ReadString(42444))
        builder.Append(v.Replace(StringTable.ReadString(42444), StringTable.ReadString(77903)))
        Return builder.Append(StringTable.ReadString(42444)).ToString()
    End Function


    Private Sub btnCreateTable_Click(sender As Object, e As EventArgs) Handles btnCreateTable.Click
        _tableDialogs.CreateTable()
    End Sub

    Private Sub btnCreateIndex_Click(sender As Object, e As EventArgs) Handles btnCreateIndex.Click
        _tableDialogs.CreateIndex()
    End Sub

    Private Sub btnCreateView_Click(sender As Object, e As EventArgs) Handles btnCreateView.Click
        _tableDialogs.CreateView()
    End Sub

    Private Sub QueryDesignerForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If e.Control OrElse e.Shift Then Return
        ' These shortcuts only fire without Ctrl or Shift. F5 opens the SQL designer and F10
        ' refreshes the connection.
        If e.KeyCode = Keys.F5 Then
            OnImportSqlClick(btnImportSql, EventArgs.Empty)
        ElseIf e.KeyCode = Keys.F10 Then
            _tableDialogs.RefreshIfConnected()
        End If
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click

        Dim helpFolder As String
        Dim helpFile As String

        helpFolder = If(Debugger.IsAttached = True, StringTable.ReadString(77908), My.Application.Info.DirectoryPath)

        helpFile = Path.Combine(helpFolder, StringTable.ReadString(78023))
        ' The first language entry selects a different help file.
        If cboLanguage.SelectedIndex = 0 Then
            helpFile = Path.Combine(helpFolder, StringTable.ReadString(78070))
        End If

        If Not File.Exists(helpFile) Then
            MsgBox(Localizer.Translate(StringTable.ReadString(78117), StringTable.ReadString(78142) & helpFile), MsgBoxStyle.Exclamation)

        Else
            ' Shell execute opens the help file with the program associated with its type.
            Dim procInfo As New ProcessStartInfo(helpFile) With {.UseShellExecute = True}
            Process.Start(procInfo)
        End If

    End Sub

    Private Function GetConnectionInfo() As ConnectionInfo
        Return _connection
    End Function

#End Region

End Class
