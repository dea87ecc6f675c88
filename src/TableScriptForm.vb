Imports System.ComponentModel
Imports System.Globalization
Imports IxviVik

Partial Friend NotInheritable Class TableScriptForm

    Private ReadOnly _connection As ConnectionInfo
    Private _suppressTypeUpdate As Boolean

    Public Sub New(connection As ConnectionInfo)
        _connection = connection
        Text = Localizer.GetText("createTable.title", "Create Table")
        Width = 820
        Height = 525
        FormBorderStyle = FormBorderStyle.Fixed3D
        ShowIcon = False
        MinimizeBox = False
        MaximizeBox = False
        StartPosition = FormStartPosition.CenterParent

        Dim tableNameLabel As New Label() With {
            .Left = 12,
            .Top = 16,
            .Width = 120,
            .Text = Localizer.GetText("createTable.name", "Table Name:")
        }

        _tableNameTextBox.SetBounds(140, 12, 300, 24)

        _columnsGrid.SetBounds(12, 48, 780, 350)
        ' Column Names ("name", "type", "isNull", "isPrimaryKey", "isAutoIncrement") are the keys
        ' used by the Cells lookups throughout. Renaming one breaks those lookups.
        _columnsGrid.AllowUserToAddRows = True
        _columnsGrid.AllowUserToDeleteRows = True
        _columnsGrid.AutoGenerateColumns = False
        ' EditOnEnter opens the editor as soon as a cell gets focus, so the type combo's free-text
        ' setup in OnEditingControlShowing applies immediately.
        _columnsGrid.EditMode = DataGridViewEditMode.EditOnEnter

        Dim nameColumn As New DataGridViewTextBoxColumn() With {
            .Name = "name",
            .HeaderText = Localizer.GetText("name", "Column Name"),
            .Width = 185
        }
        _columnsGrid.Columns.Add(nameColumn)

        _typeColumn.Name = "type"
        _typeColumn.HeaderText = Localizer.GetText("type", "Data Type")
        _typeColumn.Width = 230
        _typeColumn.FlatStyle = FlatStyle.Flat
        For Each candidate As String In GetSupportedTypeNames(_connection.Dialect)
            _typeColumn.Items.Add(candidate)
        Next
        _columnsGrid.Columns.Add(_typeColumn)

        Dim nullableColumn As New DataGridViewCheckBoxColumn() With {
            .Name = "isNull",
            .HeaderText = Localizer.GetText("isNull", StringTable.ReadString(25553)),
            .Width = 65
        }
        _columnsGrid.Columns.Add(nullableColumn)

        Dim primaryKeyColumn As New DataGridViewCheckBoxColumn() With {
            .Name = "isPrimaryKey",
            .HeaderText = Localizer.GetText("isPrimaryKey", StringTable.ReadString(56957)),
            .Width = 115
        }
        _columnsGrid.Columns.Add(primaryKeyColumn)

        Dim autoIncrementColumn As New DataGridViewCheckBoxColumn() With {
            .Name = "isAutoIncrement",
            .HeaderText = Localizer.GetText("isAutoIncrement", "Auto INC"),
            .Width = 95
        }
        _columnsGrid.Columns.Add(autoIncrementColumn)

        AddHandler _columnsGrid.EditingControlShowing, AddressOf OnEditingControlShowing
        AddHandler _columnsGrid.CellValidating, AddressOf OnCellValidating
        AddHandler _columnsGrid.CellValueChanged, AddressOf GridCellValueChanged
        AddHandler _columnsGrid.CurrentCellChanged, AddressOf OnCurrentCellChanged
        AddHandler _columnsGrid.SelectionChanged, AddressOf OnSelectionChanged
        AddHandler _columnsGrid.CellEndEdit, AddressOf OnCellEndEdit
        AddHandler _columnsGrid.CurrentCellDirtyStateChanged, AddressOf GridDirtyStateChanged
        AddHandler _columnsGrid.KeyDown, AddressOf GridKeyDown
        AddHandler _columnsGrid.RowsRemoved, AddressOf GridRowsRemoved
        AddHandler _columnsGrid.DataError, AddressOf OnColumnsGridDataError

        _primaryKeyHeader.SetBounds(12, 405, 570, 24)
        _primaryKeyHeader.AutoEllipsis = True
        _primaryKeyHeader.TextAlign = ContentAlignment.MiddleLeft
        UpdatePrimaryKeyPreview()

        _deleteButton.SetBounds(492, 438, 104, 24)
        _deleteButton.Text = Localizer.GetText("common.delete", "Delete")
        _deleteButton.Enabled = False
        Dim okButton As New Button() With {
            .Left = 604,
            .Top = 438,
            .Width = 90,
            .Text = Localizer.GetText("common.ok", "OK")
        }
        Dim cancelDialogButton As New Button() With {
            .Left = 702,
            .Top = 438,
            .Width = 90,
            .Text = Localizer.GetText("common.cancel", "Cancel"),
            .DialogResult = DialogResult.Cancel
        }
        AddHandler _deleteButton.Click, AddressOf OnDeleteColumnsClicked
        ' The OK button has no DialogResult, so the form closes only when OnOkClicked succeeds and
        ' sets one.
        AddHandler okButton.Click, AddressOf OnOkClicked

        Controls.AddRange(New Control() {
            tableNameLabel,
            _tableNameTextBox,
            _columnsGrid,
            _primaryKeyHeader,
            _deleteButton,
            okButton,
            cancelDialogButton
        })

        UpdateDeleteButtonState()
        AcceptButton = okButton
        CancelButton = cancelDialogButton
    End Sub

    Private Shared Function GetSupportedTypeNames(dialect As DatabaseDialect) As String()
        Select Case dialect
            Case DatabaseDialect.MicrosoftAccess
                Return New String() {
                    StringTable.ReadString(48905), StringTable.ReadString(48868), StringTable.ReadString(12445),
                    StringTable.ReadString(48760), StringTable.ReadString(54769), StringTable.ReadString(54780),
                    StringTable.ReadString(54791), StringTable.ReadString(54812), StringTable.ReadString(54821),
                    StringTable.ReadString(30317)}
            Case DatabaseDialect.SqlServer
                Return New String() {
                    StringTable.ReadString(48898), StringTable.ReadString(48868), StringTable.ReadString(27576),
                    StringTable.ReadString(48885), StringTable.ReadString(48905), StringTable.ReadString(54769),
                    StringTable.ReadString(54780), StringTable.ReadString(54840), StringTable.ReadString(48620),
                    StringTable.ReadString(54869), StringTable.ReadString(54880)}
            Case DatabaseDialect.MySql
                Return New String() {
                    StringTable.ReadString(54907), StringTable.ReadString(48868), StringTable.ReadString(27576),
                    StringTable.ReadString(48885), StringTable.ReadString(54769), StringTable.ReadString(48775),
                    StringTable.ReadString(54916), StringTable.ReadString(54943), StringTable.ReadString(54970),
                    StringTable.ReadString(54991), StringTable.ReadString(30317)}
            Case DatabaseDialect.PostgreSql
                Return New String() {
                    StringTable.ReadString(2982), StringTable.ReadString(3185), StringTable.ReadString(3194),
                    StringTable.ReadString(3216), StringTable.ReadString(3244), StringTable.ReadString(3290),
                    StringTable.ReadString(55012), StringTable.ReadString(55039), StringTable.ReadString(2253),
                    StringTable.ReadString(3500), StringTable.ReadString(2421)}
            Case DatabaseDialect.SQLite
                Return New String() {
                    StringTable.ReadString(55066), StringTable.ReadString(48868), StringTable.ReadString(27576),
                    StringTable.ReadString(12445), StringTable.ReadString(55081), StringTable.ReadString(48775),
                    StringTable.ReadString(55094), StringTable.ReadString(54943), StringTable.ReadString(48620),
                    StringTable.ReadString(54869), StringTable.ReadString(30317)}
            ' Unknown dialects get an empty list. Types can still be typed in by hand.
            Case Else
                Return New String() {}
        End Select
    End Function

    Private Sub OnEditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        If _columnsGrid.CurrentCell Is Nothing Then
            Return
        End If

        If Not ReferenceEquals(_columnsGrid.CurrentCell.OwningColumn, _typeColumn) Then
            Return
        End If

        Dim combo As ComboBox = TryCast(e.Control, ComboBox)
        If combo Is Nothing Then
            Return
        End If

        ' DropDown style lets the user type a data type that is not in the dialect list, including
        ' when that list is empty.
        combo.DropDownStyle = ComboBoxStyle.DropDown
        combo.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        combo.AutoCompleteSource = AutoCompleteSource.ListItems

        ' The grid reuses one editing control across cells. Removing before adding keeps exactly
        ' one subscription, however often editing starts.
        RemoveHandler combo.Validating, AddressOf OnEditingControlValidating
        AddHandler combo.Validating, AddressOf OnEditingControlValidating

        RemoveHandler combo.Leave, AddressOf OnEditingControlLeave
        AddHandler combo.Leave, AddressOf OnEditingControlLeave
    End Sub

    Private Sub OnEditingControlValidating(sender As Object, e As CancelEventArgs)
        CommitTypeEdit(TryCast(sender, ComboBox))
    End Sub

    Private Sub OnEditingControlLeave(sender As Object, e As EventArgs)
        CommitTypeEdit(TryCast(sender, ComboBox))
    End Sub

    ''' <summary>
    ''' Writing the cell value and committing raises validating, dirty-state and value-changed
    ''' events while this runs. The flag stops CommitTypeEdit and GridDirtyStateChanged from
    ''' re-entering, and the Finally always clears it.
    ''' </summary>
    Private Sub CommitTypeEdit(typeInput As ComboBox)
        If _suppressTypeUpdate Then
            Return
        End If

        If typeInput Is Nothing Then
            Return
        End If

        If Not ReferenceEquals(_columnsGrid.EditingControl, typeInput) Then
            Return
        End If

        If _columnsGrid.CurrentCell Is Nothing Then
            Return
        End If

        If Not ReferenceEquals(_columnsGrid.CurrentCell.OwningColumn, _typeColumn) Then
            Return
        End If

        _suppressTypeUpdate = True

        Try
            Dim typedText As String = typeInput.Text.Trim()
            If typedText.Length > 0 Then
                ' A combo box cell rejects a value that is not in its Items and raises DataError.
                ' So free-typed text is added to the column's list and to the open editor's list
                ' before it is assigned.
                If Not _typeColumn.Items.Contains(typedText) Then
                    _typeColumn.Items.Add(typedText)
                End If

                If Not typeInput.Items.Contains(typedText) Then
                    typeInput.Items.Add(typedText)
                End If

                typeInput.SelectedItem = typedText
            End If

            ' An all-blank entry is still written, so clearing the text empties the cell.
            _columnsGrid.CurrentCell.Value = typedText
            _columnsGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
            UpdatePrimaryKeyPreview()
        Finally
            _suppressTypeUpdate = False
        End Try
    End Sub

    Private Sub OnCellValidating(sender As Object, e As DataGridViewCellValidatingEventArgs)
        If e.ColumnIndex <> _typeColumn.Index Then
            Return
        End If

        If e.RowIndex < 0 Then
            Return
        End If

        Dim typeInput As String = Convert.ToString(e.FormattedValue).Trim()
        ' This runs before the grid parses the formatted value. Adding the text to Items first
        ' means the cell accepts it instead of raising DataError.
        If typeInput.Length > 0 AndAlso Not _typeColumn.Items.Contains(typeInput) Then
            _typeColumn.Items.Add(typeInput)
        End If

        _columnsGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = typeInput
    End Sub

    ''' <summary>
    ''' Committing as soon as the cell becomes dirty makes a checkbox click raise CellValueChanged
    ''' immediately, instead of only after the cell loses focus. That keeps the null/key rules and
    ''' the preview in step.
    ''' </summary>
    Private Sub GridDirtyStateChanged(sender As Object, e As EventArgs)
        If Not _columnsGrid.IsCurrentCellDirty Then
            Return
        End If

        If _suppressTypeUpdate Then
            Return
        End If

        _columnsGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub OnColumnsGridDataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        ' Only the type column's errors are silenced. Other columns keep the grid's default
        ' DataError behavior.
        If e.ColumnIndex = _typeColumn.Index Then
            e.ThrowException = False
        End If
    End Sub

    Private Sub GridCellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then
            Dim row As DataGridViewRow = _columnsGrid.Rows(e.RowIndex)
            ' A primary-key column can never stay nullable. Auto-increment implies both not-null
            ' and primary key. Setting isPrimaryKey here raises this handler again, which only
            ' clears isNull once more and then stops.
            If _columnsGrid.Columns(e.ColumnIndex).Name = "isPrimaryKey" AndAlso IsCellChecked(row, "isPrimaryKey") Then
                row.Cells("isNull").Value = False
            ElseIf _columnsGrid.Columns(e.ColumnIndex).Name = "isAutoIncrement" AndAlso IsCellChecked(row, "isAutoIncrement") Then
                row.Cells("isNull").Value = False
                row.Cells("isPrimaryKey").Value = True
            End If

            UpdatePrimaryKeyPreview()
        End If
    End Sub

    Private Sub OnCurrentCellChanged(sender As Object, e As EventArgs)
        UpdatePrimaryKeyPreview()
        UpdateDeleteButtonState()
    End Sub

    Private Sub OnSelectionChanged(sender As Object, e As EventArgs)
        UpdatePrimaryKeyPreview()
        UpdateDeleteButtonState()
    End Sub

    Private Sub OnCellEndEdit(sender As Object, e As DataGridViewCellEventArgs)
        UpdatePrimaryKeyPreview()
        UpdateDeleteButtonState()
    End Sub

    Private Sub GridRowsRemoved(sender As Object, e As DataGridViewRowsRemovedEventArgs)
        UpdatePrimaryKeyPreview()
        UpdateDeleteButtonState()
    End Sub

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Delete Then
            Return
        End If

        ' Delete inside an active editor edits text. Shift+Delete always tries to remove rows,
        ' even while editing or with no whole row selected.
        If _columnsGrid.IsCurrentCellInEditMode AndAlso Not e.Shift Then
            Return
        End If

        If _columnsGrid.SelectedRows.Count = 0 AndAlso Not e.Shift Then
            Return
        End If

        ' The key is marked handled only when rows were actually removed. Otherwise the grid's own
        ' Delete handling still applies.
        If Not TryDeleteSelectedColumns() Then
            Return
        End If

        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    Private Sub OnDeleteColumnsClicked(sender As Object, e As EventArgs)
        TryDeleteSelectedColumns()
    End Sub

    Private Function TryDeleteSelectedColumns() As Boolean
        If _columnsGrid.CurrentCell IsNot Nothing AndAlso ReferenceEquals(_columnsGrid.CurrentCell.OwningColumn, _typeColumn) Then
            _columnsGrid.EndEdit()
        Else
            _columnsGrid.EndEdit()
        End If

        Dim rowsToDelete As New List(Of DataGridViewRow)()
        For Each selectedRow As DataGridViewRow In _columnsGrid.SelectedRows
            If selectedRow Is Nothing OrElse selectedRow.IsNewRow Then
                Continue For
            End If

            ' A row may appear in SelectedRows more than once if it has several selected cells, so
            ' it is added only once.
            If Not rowsToDelete.Contains(selectedRow) Then
                rowsToDelete.Add(selectedRow)
            End If
        Next

        ' With no whole row selected, the current row is used. This matches the rule
        ' UpdateDeleteButtonState applies when enabling the button.
        If rowsToDelete.Count = 0 Then
            If _columnsGrid.CurrentRow IsNot Nothing AndAlso Not _columnsGrid.CurrentRow.IsNewRow Then
                rowsToDelete.Add(_columnsGrid.CurrentRow)
            End If
        End If

        ' Returns False without touching the grid when only the new-row placeholder, or nothing,
        ' is selected.
        If rowsToDelete.Count = 0 Then
            UpdateDeleteButtonState()
            Return False
        End If

        ' Removing from the highest index down keeps the indexes of rows still pending unchanged.
        ' The DataGridView check skips any row already detached from the grid.
        For Each rowToDelete As DataGridViewRow In rowsToDelete.OrderByDescending(Function(row As DataGridViewRow) row.Index)
            If rowToDelete.DataGridView Is _columnsGrid Then
                _columnsGrid.Rows.Remove(rowToDelete)
            End If
        Next

        UpdatePrimaryKeyPreview()
        UpdateDeleteButtonState()
        Return True
    End Function

    Private Sub UpdateDeleteButtonState()
        If _deleteButton IsNot Nothing Then
            Dim hasSelectableRow As Boolean = False
            For Each selectedRow As DataGridViewRow In _columnsGrid.SelectedRows
                If selectedRow Is Nothing OrElse selectedRow.IsNewRow Then
                    Continue For
                End If

                hasSelectableRow = True
                Exit For
            Next

            If Not hasSelectableRow Then
                ' Must match TryDeleteSelectedColumns: the button is enabled exactly when that
                ' method would find a row to delete.
                If _columnsGrid.CurrentRow IsNot Nothing AndAlso Not _columnsGrid.CurrentRow.IsNewRow Then
                    hasSelectableRow = True
                End If
            End If

            _deleteButton.Enabled = hasSelectableRow
        End If

    End Sub

    Private Sub UpdatePrimaryKeyPreview()
        Dim baseText As String = Localizer.GetText("createTable.primaryKeyHeader", "Primary Key:")
        If _columnsGrid.CurrentRow Is Nothing OrElse _columnsGrid.CurrentRow.IsNewRow Then
            _primaryKeyHeader.Text = baseText & " <none>"
            Return
        End If

        Dim fieldType As String = Convert.ToString(_columnsGrid.CurrentRow.Cells("type").Value).Trim()
        If fieldType.Length = 0 Then
            _primaryKeyHeader.Text = baseText & " <none>"
        Else
            _primaryKeyHeader.Text = baseText & " (" & fieldType & StringTable.ReadString(55223) & BuildFieldTypeHeader(_connection.Dialect, fieldType)
        End If
    End Sub

    Private Shared Function BuildFieldTypeHeader(dialect As DatabaseDialect, dataType As String) As String
        ' Matching ignores case, surrounding spaces and any size or precision. For example, "
        ' decimal(10, 2)" is matched as "DECIMAL".
        Dim normalizedType As String = dataType.Trim().ToUpperInvariant()
        Dim parenIndex As Integer = normalizedType.IndexOf("("c)
        If parenIndex >= 0 Then
            normalizedType = normalizedType.Substring(0, parenIndex).Trim()
        End If

        ' Access is checked first because the same type name also appears in a later Case with a
        ' different result. The Select takes the first matching Case.
        If dialect = DatabaseDialect.MicrosoftAccess AndAlso normalizedType = StringTable.ReadString(48905) Then
            Return StringTable.ReadString(55232)
        End If

        Select Case normalizedType
            Case StringTable.ReadString(48898), StringTable.ReadString(54907), StringTable.ReadString(55066)
                Return StringTable.ReadString(55232)
            Case StringTable.ReadString(55281)
                Return StringTable.ReadString(55627)
            Case StringTable.ReadString(48868), StringTable.ReadString(55296)
                Return StringTable.ReadString(55670)
            Case StringTable.ReadString(27576), StringTable.ReadString(12445), StringTable.ReadString(55305),
                 StringTable.ReadString(48629), StringTable.ReadString(55314)
                Return StringTable.ReadString(55717)
            Case StringTable.ReadString(48885), StringTable.ReadString(55341)
                Return StringTable.ReadString(55764)
            Case StringTable.ReadString(48905), StringTable.ReadString(55081), StringTable.ReadString(48788)
                Return StringTable.ReadString(55807)
            Case StringTable.ReadString(54769), StringTable.ReadString(48775), StringTable.ReadString(55350),
                 StringTable.ReadString(55383)
                Return StringTable.ReadString(55856)
            Case StringTable.ReadString(48760), StringTable.ReadString(48605), StringTable.ReadString(54780),
                 StringTable.ReadString(55396), StringTable.ReadString(55417)
                Return StringTable.ReadString(55907)
            Case StringTable.ReadString(27129), StringTable.ReadString(30317), StringTable.ReadString(55434),
                 StringTable.ReadString(54880), StringTable.ReadString(48914)
                Return StringTable.ReadString(55962)
            Case StringTable.ReadString(55453), StringTable.ReadString(55462), StringTable.ReadString(55473),
                 StringTable.ReadString(55488), StringTable.ReadString(48620), StringTable.ReadString(55505),
                 StringTable.ReadString(54812), StringTable.ReadString(48644), StringTable.ReadString(54970),
                 StringTable.ReadString(55516)
                Return StringTable.ReadString(56013)
            Case StringTable.ReadString(55525), StringTable.ReadString(55538), StringTable.ReadString(54869),
                 StringTable.ReadString(54821), StringTable.ReadString(48596), StringTable.ReadString(54991),
                 StringTable.ReadString(55557), StringTable.ReadString(55574)
                Return StringTable.ReadString(56064)
            Case StringTable.ReadString(55585), StringTable.ReadString(55618)
                Return StringTable.ReadString(56115)
            ' Unrecognised or free-typed types fall through to a generic text, never an exception.
            Case Else
                Return StringTable.ReadString(56158)
        End Select

    End Function

    ''' <summary>
    ''' Checkbox cells hold Nothing until first touched, and may hold DBNull. Both count as
    ''' unchecked.
    ''' </summary>
    Private Shared Function IsCellChecked(row As DataGridViewRow, columnName As String) As Boolean
        Dim cellValue As Object = row.Cells(columnName).Value
        If cellValue Is Nothing OrElse cellValue Is DBNull.Value Then
            Return False
        End If

        Return Convert.ToBoolean(cellValue, CultureInfo.InvariantCulture)
    End Function

    Private Sub OnOkClicked(sender As Object, e As EventArgs)
        Try
            ' Ends any open edit so the value being typed is included in the script.
            _columnsGrid.EndEdit()

            Dim definitions As New List(Of String)()
            Dim primaryKeyColumns As New List(Of String)()

            For Each row As DataGridViewRow In _columnsGrid.Rows
                If row.IsNewRow Then
                    Continue For
                End If

                Dim fieldName As String = Convert.ToString(row.Cells("name").Value).Trim()
                Dim fieldType As String = Convert.ToString(row.Cells("type").Value).Trim()
                ' Fully blank rows are ignored. A row with only a name or only a type is an error.
                If fieldName.Length = 0 AndAlso fieldType.Length = 0 Then
                    Continue For
                End If

                If fieldName.Length = 0 OrElse fieldType.Length = 0 Then
                    ' Validation errors are thrown and shown by the Catch below. DialogResult is
                    ' set only on success, so the dialog stays open for correction.
                    Throw New InvalidOperationException(Localizer.GetText("createTable.error.columnRequired", "Each column requires both a name and a data type."))
                End If

                If fieldType.IndexOf(StringTable.ReadString(56349), StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Throw New InvalidOperationException(String.Format(CultureInfo.CurrentCulture, Localizer.GetText(StringTable.ReadString(56362), StringTable.ReadString(56403)), fieldName))
                End If

                Dim isNullable As Boolean = IsCellChecked(row, "isNull")
                Dim isPrimaryKey As Boolean = IsCellChecked(row, "isPrimaryKey")
                Dim isAutoIncrement As Boolean = IsCellChecked(row, "isAutoIncrement")

                ' Auto-increment always makes the column part of the primary key, even if the grid
                ' checkbox was cleared.
                If isAutoIncrement Then
                    isPrimaryKey = True
                End If

                Dim columnType As String = fieldType
                ' Access and SQLite express auto-increment through the column type and definition,
                ' not through GetAutoIncrementKeyword. So the user's type is replaced here and the
                ' keyword step below is skipped for them.
                If isAutoIncrement AndAlso _connection.Dialect = DatabaseDialect.MicrosoftAccess Then
                    columnType = StringTable.ReadString(48629)
                End If

                If isAutoIncrement AndAlso _connection.Dialect = DatabaseDialect.SQLite Then
                    columnType = StringTable.ReadString(12445)
                End If

                Dim definition As String = DatabaseHelper.QuoteIdentifier(_connection.Dialect, fieldName) & " " & columnType
                If isAutoIncrement AndAlso _connection.Dialect <> DatabaseDialect.MicrosoftAccess AndAlso _connection.Dialect <> DatabaseDialect.SQLite Then
                    definition &= GetAutoIncrementKeyword(_connection.Dialect)
                End If

                ' An Access auto-increment column gets no NULL clause. All other columns are
                ' nullable only when checked and not part of the key. Primary-key columns always
                ' get NOT NULL.
                If Not (_connection.Dialect = DatabaseDialect.MicrosoftAccess AndAlso isAutoIncrement) Then
                    definition &= If(isNullable AndAlso Not isPrimaryKey, StringTable.ReadString(56533), " NOT NULL")
                End If

                If _connection.Dialect = DatabaseDialect.SQLite AndAlso isAutoIncrement Then
                    definition &= StringTable.ReadString(48099)
                End If

                definitions.Add(definition)

                ' A SQLite auto-increment column is kept out of the table-level PRIMARY KEY
                ' clause, because its key is declared in its own definition above.
                If isPrimaryKey AndAlso Not (_connection.Dialect = DatabaseDialect.SQLite AndAlso isAutoIncrement) Then
                    primaryKeyColumns.Add(DatabaseHelper.QuoteIdentifier(_connection.Dialect, fieldName))
                End If
            Next

            ' Checked after the loop, so column errors are reported before a missing table name.
            If _tableNameTextBox.Text.Trim().Length = 0 OrElse definitions.Count = 0 Then
                Throw New InvalidOperationException(Localizer.GetText("createTable.error.nameRequired", "Table name and at least one column are required."))
            End If

            ' All keyed columns share one composite PRIMARY KEY clause, in grid order. For
            ' example, columns id and code both keyed give "PRIMARY KEY (id, code)", with each
            ' name quoted by QuoteIdentifier.
            If primaryKeyColumns.Count > 0 Then
                definitions.Add("PRIMARY KEY (" & String.Join(", ", primaryKeyColumns.ToArray()) & ")")
            End If

            ' Produces "CREATE TABLE name (" and a newline, then each definition joined by a comma
            ' and newline, then a newline and ")". With two columns and one key, that is three
            ' lines between the parentheses.
            Dim sql As String = "CREATE TABLE " & DatabaseHelper.QuoteIdentifier(_connection.Dialect, _tableNameTextBox.Text.Trim()) & " (" & Environment.NewLine & String.Join("," & Environment.NewLine, definitions.ToArray()) & Environment.NewLine & ")"
            DatabaseHelper.ExecuteCommand(_connection, sql)
            SharedTaskDialog.MsgOk(Localizer.GetText("createTable.successTitle", "Success"), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Text, Me)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.GetText("common.error", "Operation error"), Me)
        End Try
    End Sub

    ''' <summary>
    ''' Each keyword starts with a space because it is appended directly after the column type.
    ''' </summary>
    Private Shared Function GetAutoIncrementKeyword(dialect As DatabaseDialect) As String
        Select Case dialect
            Case DatabaseDialect.SqlServer
                Return " IDENTITY(1,1)"
            Case DatabaseDialect.MySql
                Return " AUTO_INCREMENT"
            Case DatabaseDialect.PostgreSql
                Return " GENERATED BY DEFAULT AS IDENTITY"
            Case DatabaseDialect.MicrosoftAccess
                Return " AUTOINCREMENT"
            Case Else
                Return String.Empty
        End Select
    End Function

End Class
