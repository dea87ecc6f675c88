Imports IxviVik

''' <summary>
''' Dialog that builds an index statement from a chosen base table, an index name and the checked
''' columns, then runs it on the given connection.
''' </summary>
Friend NotInheritable Class GenerateScriptForm

    Private ReadOnly _connection As ConnectionInfo
    Private ReadOnly _tables As New List(Of TableInfo)()

    Public Sub New(connection As ConnectionInfo)
        _connection = connection
        Text = Localizer.Translate(StringTable.ReadString(53266), StringTable.ReadString(53289))
        FormBorderStyle = FormBorderStyle.Fixed3D
        ShowIcon = False
        MinimizeBox = False
        MaximizeBox = False
        Width = 570
        Height = 430
        StartPosition = FormStartPosition.CenterParent

        ' The schema is read once, so tables created after the dialog opens are not listed; a read
        ' failure escapes the constructor. Views are left out.
        Dim schema As DatabaseSchema = SchemaReaderFactory.CreateSchemaReader(_connection.Dialect).ReadSchema(_connection.ConnectionString)
        For Each table In schema.Tables
            If Not table.IsView Then
                _tables.Add(table)
            End If
        Next

        Dim tableLabel As New Label() With {
            .Left = 12,
            .Top = 18,
            .Width = 110,
            .Text = Localizer.Translate(StringTable.ReadString(57448), StringTable.ReadString(57459))
        }

        tableComboBox.SetBounds(130, 14, 400, 24)
        tableComboBox.DropDownStyle = ComboBoxStyle.DropDownList
        ' Items are added in the same order as _tables, so SelectedIndex indexes _tables directly;
        ' any sorting or filtering of the combo must be applied to _tables as well.
        For Each table In _tables
            tableComboBox.Items.Add(table.QualifiedName)
        Next
        ' Attached before the first selection below so the first table's columns load on open.
        AddHandler tableComboBox.SelectedIndexChanged, AddressOf TableComboBox_SelectedIndexChanged

        Dim indexNameLabel As New Label() With {
            .Left = 12,
            .Top = 54,
            .Width = 110,
            .Text = Localizer.Translate(StringTable.ReadString(57840), StringTable.ReadString(57859))
        }

        indexNameTextBox.SetBounds(130, 50, 400, 24)

        columnsCheckedListBox.SetBounds(12, 92, 518, 220)
        ' Lets a single click toggle a column instead of select-then-check.
        columnsCheckedListBox.CheckOnClick = True

        uniqueCheckBox.SetBounds(12, 322, 240, 24)
        uniqueCheckBox.Text = Localizer.Translate(StringTable.ReadString(57882), StringTable.ReadString(57905))

        Dim createButton As New Button() With {
            .Left = 342,
            .Top = 348,
            .Width = 90,
            .Text = Localizer.Translate(StringTable.ReadString(54392), StringTable.ReadString(54760))
        }
        Dim cancelDialogButton As New Button() With {
            .Left = 440,
            .Top = 348,
            .Width = 90,
            .Text = Localizer.Translate(StringTable.ReadString(35424), StringTable.ReadString(35258)),
            .DialogResult = DialogResult.Cancel
        }

        ' This button has no DialogResult, so the dialog stays open after a failed create.
        AddHandler createButton.Click, AddressOf CreateButton_Click

        Controls.AddRange(New Control() {tableLabel, tableComboBox, indexNameLabel, indexNameTextBox, columnsCheckedListBox, uniqueCheckBox, createButton, cancelDialogButton})
        AcceptButton = createButton
        CancelButton = cancelDialogButton

        If tableComboBox.Items.Count > 0 Then
            tableComboBox.SelectedIndex = 0
        End If
    End Sub

    Private Sub TableComboBox_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' Cleared before the index check so columns of the previous table never remain.
        columnsCheckedListBox.Items.Clear()
        If tableComboBox.SelectedIndex < 0 Then
            Return
        End If
        For Each column In _tables(tableComboBox.SelectedIndex).Columns
            columnsCheckedListBox.Items.Add(column.Name)
        Next
    End Sub

    Private Sub CreateButton_Click(sender As Object, e As EventArgs)
        Try
            ' Validation throws into the catch below so it shows in the same error dialog; a blank
            ' or whitespace-only index name counts as empty.
            If tableComboBox.SelectedIndex < 0 OrElse indexNameTextBox.Text.Trim().Length = 0 OrElse columnsCheckedListBox.CheckedItems.Count = 0 Then
                Throw New InvalidOperationException(Localizer.Translate(StringTable.ReadString(57534), StringTable.ReadString(57581)))
            End If

            Dim quotedColumns As New List(Of String)()
            ' CheckedItems follows list order, not the order of checking, so index columns keep
            ' the table's column order.
            For Each item In columnsCheckedListBox.CheckedItems
                quotedColumns.Add(DatabaseHelper.QuoteIdentifier(_connection.Dialect, Convert.ToString(item)))
            Next

            Dim table = _tables(tableComboBox.SelectedIndex)
            ' Schema-qualified only when a schema name is present.
            Dim tableName As String = If(String.IsNullOrWhiteSpace(table.SchemaName), DatabaseHelper.QuoteIdentifier(_connection.Dialect, table.Name), DatabaseHelper.QuoteIdentifier(_connection.Dialect, table.SchemaName) & StringTable.ReadString(2112) & DatabaseHelper.QuoteIdentifier(_connection.Dialect, table.Name))
            ' Pour SQLite, MicrosoftAccess, MySQL et Odbc: utiliser uniquement le nom de table (pas de schéma)
            If _connection.Dialect = DatabaseDialect.SQLite OrElse _connection.Dialect = DatabaseDialect.MicrosoftAccess OrElse _connection.Dialect = DatabaseDialect.MySql OrElse _connection.Dialect = DatabaseDialect.Odbc Then
                tableName = DatabaseHelper.QuoteIdentifier(_connection.Dialect, table.Name)
            End If

            Dim sql = StringTable.ReadString(48289) &
                      If(uniqueCheckBox.Checked, StringTable.ReadString(48304), String.Empty) &
                      StringTable.ReadString(48319) &
                      DatabaseHelper.QuoteIdentifier(_connection.Dialect, indexNameTextBox.Text.Trim()) &
                      StringTable.ReadString(31071) &
                      tableName &
                      StringTable.ReadString(2168) &
                      String.Join(StringTable.ReadString(31298), quotedColumns.ToArray()) &
                      StringTable.ReadString(2127)

            ' Any execution error goes to the catch, leaving the inputs in place for another try.
            DatabaseHelper.ExecuteCommand(_connection, sql)
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(57678), StringTable.ReadString(57703)), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Text, Me)
            ' Set only after success, which closes the modal dialog.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Translate(StringTable.ReadString(57760), StringTable.ReadString(57793)), Me)
        End Try
    End Sub
End Class
