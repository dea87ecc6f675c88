Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports IxviVik

Partial Friend NotInheritable Class ResultsForm

    Public Sub New()
        InitializeComponent()
        InitializeStrings()
        ' Gives the parameterless form an empty table, so results is never Nothing.
        results = New DataTable()
    End Sub

    Public Sub New(ByVal sourceData As DataTable, Optional ByVal updateInfo As TableBinding = Nothing)
        Me.New()
        If sourceData Is Nothing Then Throw New ArgumentNullException("sourceData")
        results = sourceData
        updateTargetInfo = updateInfo
        ' Must run after results is assigned, because it binds the grid to that table.
        ConfigureGridInteraction()
        UpdateToolbarState()
    End Sub

    ''' <summary>Spreadsheet source and results.</summary>
    Private WithEvents results As DataTable

    Private updateTargetInfo As TableBinding
    Private deferredGridRefreshQueued As Boolean
    Private copiedRowValues As Dictionary(Of String, Object)

    ''' <summary>Inicializacao de controles.</summary>
    Private Sub InitializeStrings()
        Text = Localizer.GetString("TitleResultsSpreadsheet", Text)
        btnSaveChanges.Text = Localizer.GetString("lblApply", btnSaveChanges.Text)
        btnUndoChanges.Text = Localizer.GetString("lblCancel", btnUndoChanges.Text)
        btnAddRow.Text = Localizer.GetString("lblAdd", btnAddRow.Text)
        btnDeleteRow.Text = Localizer.GetString("lblRemove", btnDeleteRow.Text)
        btnCopyExcel.Text = Localizer.GetString("lblCopyToClipboardExcel", btnCopyExcel.Text)
        btnCopyCsv.Text = Localizer.GetString("lblCopyToClipboardCsv", btnCopyCsv.Text)
        btnCopyHtml.Text = Localizer.GetString("lblCopyToClipboardHtml", btnCopyHtml.Text)
        btnSaveCsv.Text = Localizer.GetString("lblSaveToFileCsv", btnSaveCsv.Text)
        btnSaveHtml.Text = Localizer.GetString("lblSaveToFileHtml", btnSaveHtml.Text)
    End Sub

    ''' <summary>
    ''' With no binding, or a binding that cannot edit, the form is read-only.
    ''' </summary>
    Private ReadOnly Property TargetIsEditable As Boolean
        Get
            Return (updateTargetInfo IsNot Nothing AndAlso updateTargetInfo.CanEdit)
        End Get
    End Property

    Private Sub ConfigureGridInteraction()
        grid.ReadOnly = Not TargetIsEditable
        ' The grid's blank new-row line is off. Rows are added only through the Add button or
        ' Ctrl+V.
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = TargetIsEditable

        ' Bind DataTable to DataGridView (live binding - changes are tracked)
        grid.DataSource = Me.results

        ' Runs after DataSource is set, so the grid columns it adjusts already exist.
        ConfigureEditingProfile()

        If TargetIsEditable Then
            modeLabel.Text = String.Format(Localizer.GetString("lblEditingModeWithKeys", "Modo edicao ativo (chaves: {0})"), String.Join(", ", updateTargetInfo.KeyColumnNames))
        Else
            modeLabel.Text = Localizer.GetString("lblEditingModeReadOnly", "Modo leitura") & If(updateTargetInfo IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(updateTargetInfo.ReadOnlyReason), " - " & updateTargetInfo.ReadOnlyReason, String.Empty)
        End If
    End Sub

    Private Sub ConfigureEditingProfile()
        If Me.results Is Nothing Then Return

        For Each col As DataColumn In Me.results.Columns
            ' Read-only columns: show but prevent editing
            If col.ReadOnly Then
                ' Looks up the grid column by name and skips data columns that have no grid
                ' column.
                If grid.Columns.Contains(col.ColumnName) Then
                    Dim gridCol = grid.Columns(col.ColumnName)
                    gridCol.ReadOnly = True
                    gridCol.DefaultCellStyle.BackColor = SystemColors.Control
                    gridCol.DefaultCellStyle.ForeColor = SystemColors.GrayText
                    ' The GxType extended property, when present, replaces the generic read-only
                    ' tooltip.
                    If col.ExtendedProperties.ContainsKey("GxType") Then
                        gridCol.ToolTipText = Convert.ToString(col.ExtendedProperties("GxType"))
                    Else
                        gridCol.ToolTipText = Localizer.GetString("lblColumnReadOnly", "Coluna somente leitura")
                    End If
                End If
            End If

        Next
    End Sub

    Private Sub Results_RowChanged(sender As Object, e As DataRowChangeEventArgs) Handles results.RowChanged
        If Not TargetIsEditable Then Return

        If e.Action = DataRowAction.Delete OrElse e.Action = DataRowAction.Change OrElse e.Action = DataRowAction.Add Then
            RequestGridRefresh()
        End If
    End Sub

    Private Sub Results_RowDeleted(sender As Object, e As DataRowChangeEventArgs) Handles results.RowDeleted
        If TargetIsEditable Then RequestGridRefresh()
    End Sub

    Private Sub Results_TableNewRow(sender As Object, e As DataTableNewRowEventArgs) Handles results.TableNewRow
        If TargetIsEditable Then RequestGridRefresh()
    End Sub

    Private Sub GridKeyDown(sender As Object, e As KeyEventArgs) Handles grid.KeyDown
        If Not TargetIsEditable Then Return

        ' Ctrl+C: copy current row values
        If e.Control AndAlso e.KeyCode = Keys.C Then
            ' The key is consumed only when a row was copied. Otherwise the grid's own Ctrl+C
            ' copies the selected cells with headers.
            If CopyCurrentRow() Then
                e.Handled = True
                e.SuppressKeyPress = True
            End If
            Return
        End If

        ' Ctrl+V: paste into new (empty) row
        If e.Control AndAlso e.KeyCode = Keys.V Then
            ' Without a copied row, Ctrl+V is left to the grid.
            If PasteIntoNewRow() Then
                e.Handled = True
                e.SuppressKeyPress = True
            End If
        End If
    End Sub

    ''' <summary>Ctrl+C: snaps current row values so the next new row can receive them.</summary>
    Private Function CopyCurrentRow() As Boolean
        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return False
        Dim rowView = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        ' The Current version of a Deleted row cannot be read, so deleted rows are rejected before
        ' the snapshot.
        If rowView Is Nothing OrElse rowView.Row.RowState = DataRowState.Deleted Then Return False

        ' Keys ignore case, so the lookup in PasteIntoNewRow matches column names in any casing.
        Dim snapshot As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each col As DataColumn In results.Columns
            snapshot(col.ColumnName) = rowView.Row(col.ColumnName, DataRowVersion.Current)
        Next
        copiedRowValues = snapshot
        statusLabel.Text = Localizer.GetString("lblRowCopied", "Linha copiada (Ctrl+V para colar numa nova linha)")
        Return True
    End Function

    ''' <summary>Ctrl+V: inserts a new row pre-filled with copiedRowValues.</summary>
    Private Function PasteIntoNewRow() As Boolean
        If copiedRowValues Is Nothing OrElse copiedRowValues.Count = 0 Then Return False

        ' Ends any open edit on the current row before a new row is added and focus moves away.
        CommitActiveGridEdit()
        Dim newRow As DataRow = results.NewRow()
        For Each col As DataColumn In results.Columns
            ' Read-only, auto-increment and GxTrn columns are not copied, so the new row keeps the
            ' values the table gives it for those columns.
            If col.ReadOnly Then Continue For
            ' Skip auto-increment columns and columns marked GxTrn
            If col.AutoIncrement OrElse col.ExtendedProperties.ContainsKey("GxTrn") Then Continue For
            If copiedRowValues.ContainsKey(col.ColumnName) Then
                Dim val = copiedRowValues(col.ColumnName)
                ' A DataRow does not accept Nothing as a column value; DBNull stores the empty
                ' value instead.
                If val Is Nothing Then val = DBNull.Value
                newRow(col) = val
            End If
        Next
        results.Rows.Add(newRow)
        FocusInsertedRow(newRow)
        RequestGridRefresh()
        Return True
    End Function

    ''' <summary>Scrolls grid to the new row and begins editing its first writable column.</summary>
    Private Sub FocusInsertedRow(ByVal insertedRow As DataRow)
        ' The inserted row is found by reference because its grid position depends on the current
        ' sort. Editing starts in the first visible, writable column. If there is none, the row
        ' stays selected without entering edit mode.
        For Each dataGridRow As DataGridViewRow In grid.Rows
            If dataGridRow.IsNewRow Then Continue For
            Dim rowView = TryCast(dataGridRow.DataBoundItem, DataRowView)
            If rowView IsNot Nothing AndAlso rowView.Row Is insertedRow Then
                grid.ClearSelection()
                dataGridRow.Selected = True
                For Each col As DataColumn In results.Columns
                    If col.ReadOnly Then Continue For
                    If Not grid.Columns.Contains(col.ColumnName) Then Continue For
                    Dim cell = dataGridRow.Cells(col.ColumnName)
                    If Not cell.Visible OrElse cell.ReadOnly Then Continue For
                    grid.CurrentCell = cell
                    grid.BeginEdit(True)
                    Exit Sub
                Next
                Exit Sub
            End If
        Next
    End Sub

    Private Sub Grid_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles grid.CellFormatting
        ' Auto-increment and GxTrn columns: blank in new (unsaved) rows
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        ' Skips indexes beyond the rows currently in the grid.
        If e.RowIndex >= grid.Rows.Count Then Return
        With grid.Rows(e.RowIndex)
            If .IsNewRow Then Return
            Dim rowView As DataRowView = TryCast(.DataBoundItem, DataRowView)
            ' Only Added rows are blanked, so the locally generated value in auto-increment and
            ' GxTrn columns is hidden until the row is saved.
            If rowView IsNot Nothing AndAlso rowView.Row.RowState = DataRowState.Added Then
                Dim colName As String = grid.Columns(e.ColumnIndex).DataPropertyName
                If String.IsNullOrWhiteSpace(colName) Then colName = grid.Columns(e.ColumnIndex).Name
                If results.Columns.Contains(colName) Then
                    Dim col = results.Columns(colName)
                    If col.AutoIncrement OrElse col.ExtendedProperties.ContainsKey("GxTrn") Then
                        e.Value = String.Empty
                        e.FormattingApplied = True
                    End If
                End If
            End If
        End With
    End Sub

    Private Sub GridDirtyStateChanged(sender As Object, e As EventArgs) Handles grid.CurrentCellDirtyStateChanged
        If Not TargetIsEditable Then Return
        ' Commits on every dirty change so the value reaches the cell at once instead of waiting
        ' for the user to leave the cell.
        If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub GridCellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles grid.CellValueChanged
        If Not TargetIsEditable Then Return
        If e.RowIndex >= 0 Then RequestGridRefresh()
    End Sub

    Private Sub Grid_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles grid.CellEndEdit
        If Not TargetIsEditable Then Return
        CommitActiveGridEdit()
        RequestGridRefresh()
    End Sub

    Private Sub Grid_RowValidated(sender As Object, e As DataGridViewCellEventArgs) Handles grid.RowValidated
        If Not TargetIsEditable Then Return
        CommitActiveGridEdit()
        RequestGridRefresh()
    End Sub

    Private Sub CommitActiveGridEdit()
        grid.EndEdit()
        ' EndEdit only closes the grid cell. EndCurrentEdit on the CurrencyManager also ends the
        ' DataRowView edit so the proposed values reach the DataRow. Without it GetChanges and
        ' RowState can miss the last edit.
        Dim manager As CurrencyManager = TryCast(Me.BindingContext(grid.DataSource), CurrencyManager)
        If manager IsNot Nothing Then manager.EndCurrentEdit()
    End Sub

    Private Sub RequestGridRefresh()
        If Me.IsDisposed OrElse Me.Disposing Then Return
        ' Many events fire for one user action, so the flag keeps at most one refresh queued.
        ' BeginInvoke needs a window handle, so nothing is queued before the form is shown.
        If deferredGridRefreshQueued OrElse Not Me.IsHandleCreated Then Return
        deferredGridRefreshQueued = True
        BeginInvoke(New MethodInvoker(Sub()
                                          deferredGridRefreshQueued = False
                                          ' The form can close between queueing and running, so
                                          ' disposal is checked again inside the callback.
                                          If Me.IsDisposed OrElse Me.Disposing Then Return
                                          UpdateToolbarState()
                                          ' Refresh grid display
                                          Dim rowIdx = grid.CurrentCellAddress.Y
                                          If rowIdx >= 0 AndAlso rowIdx < grid.Rows.Count Then
                                              grid.InvalidateRow(rowIdx)
                                          End If
                                      End Sub))
    End Sub

    Private Sub btnSaveChanges_Click(sender As Object, e As EventArgs) Handles btnSaveChanges.Click
        If Not TargetIsEditable Then Return

        Try
            ' Commit any pending edit
            CommitActiveGridEdit()

            ' Save changes to database
            Dim savedCount = DataTableUpdater.UpdateTable(updateTargetInfo, Me.results)

            ' Refresh status and grid
            statusLabel.Text = String.Format(Localizer.GetString("lblUpdatedRows", "{0} registros atualizados"), savedCount.ToString("N0"))
            grid.Invalidate()
            UpdateToolbarState()
        Catch ex As Exception
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.GetString("TitleResultEdition", "Edicao de resultados"), Me)
        End Try
    End Sub

    Private Sub btnUndoChanges_Click(sender As Object, e As EventArgs) Handles btnUndoChanges.Click
        If Not TargetIsEditable Then Return
        If Not HasPendingChanges() Then Return

        If SharedTaskDialog.MsgYesNo(Localizer.GetString("lblConfirmDiscardChanges", "Descartar todas as alteracoes pendentes?"), SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes, Me.Text, SharedTaskDialog.MsgButtonsIconEnum.MsgQuestion, Me) = SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes Then
            ' Drops the open cell edit first, so RejectChanges restores the original values. Added
            ' rows disappear and Modified and Deleted rows return to their loaded state.
            grid.CancelEdit()
            results.RejectChanges()
            grid.Refresh()
            UpdateToolbarState()
        End If
    End Sub

    Private Sub BtnAddRow_Click(sender As Object, e As EventArgs) Handles btnAddRow.Click
        If Not TargetIsEditable Then Return

        Dim table As DataTable = TryCast(grid.DataSource, DataTable)
        If table IsNot Nothing Then
            Dim newRow As DataRow = table.NewRow()
            table.Rows.Add(newRow)
            FocusInsertedRow(newRow)
            UpdateToolbarState()
        End If
    End Sub

    Private Sub BtnDeleteRow_Click(sender As Object, e As EventArgs) Handles btnDeleteRow.Click
        If Not TargetIsEditable Then Return

        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then Return

        CommitActiveGridEdit()

        Dim rowView As DataRowView = TryCast(grid.CurrentRow.DataBoundItem, DataRowView)
        If rowView IsNot Nothing Then DeleteEditableRow(rowView.Row)
    End Sub

    Private Function DeleteEditableRow(ByVal editedRow As DataRow) As Boolean
        ' Deleted and Detached rows are refused, so a second request for the same row, such as a
        ' queued BeginInvoke arriving late, does nothing.
        If editedRow Is Nothing OrElse editedRow.RowState = DataRowState.Deleted OrElse editedRow.RowState = DataRowState.Detached Then Return False

        Dim isNewRow As Boolean = (editedRow.RowState = DataRowState.Added)
        Dim promptText = If(isNewRow,
            Localizer.GetString("lblConfirmRemoveNewRow", "Remover a nova linha adicionada?"),
            Localizer.GetString("lblConfirmDeleteRow", "Excluir o registro selecionado?"))
        If SharedTaskDialog.MsgYesNo(promptText, SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes, Me.Text, SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Me) <> SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes Then Return False

        Try
            ' An Added row never reached the database, so removing it from the table is enough.
            If isNewRow Then
                results.Rows.Remove(editedRow)
            Else
                ' A saved row is deleted in the database right away, not on Save. Delete followed
                ' by AcceptChanges then drops it locally, so GetChanges no longer holds it and
                ' UpdateTable does not send it again.
                DataTableUpdater.DeleteRow(updateTargetInfo, editedRow)
                editedRow.Delete()
                editedRow.AcceptChanges()
            End If

            grid.Refresh()
            UpdateToolbarState()
            statusLabel.Text = If(isNewRow,
                Localizer.GetString("lblRowRemoved", "Linha removida"),
                Localizer.GetString("lblRowDeleted", "Linha excluida"))
            Return True
        Catch ex As Exception
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.GetString("TitleResultEdition", "Edicao de resultados"), Me)
            Return False
        End Try
    End Function

    Private Sub Grid_RowPrePaint(sender As Object, e As DataGridViewRowPrePaintEventArgs) Handles grid.RowPrePaint
        If e.RowIndex < 0 OrElse e.RowIndex >= grid.Rows.Count Then Return

        With grid.Rows(e.RowIndex)
            If .IsNewRow Then Return
            Dim rowView As DataRowView = TryCast(.DataBoundItem, DataRowView)
            If rowView Is Nothing Then Return

            ' Each row keeps its own DefaultCellStyle. The Else branch resets the colour when a
            ' row returns to Unchanged after a save or undo.
            Select Case rowView.Row.RowState
                Case DataRowState.Added
                    .DefaultCellStyle.BackColor = Color.Honeydew
                Case DataRowState.Modified
                    .DefaultCellStyle.BackColor = Color.LightYellow
                Case Else
                    .DefaultCellStyle.BackColor = grid.DefaultCellStyle.BackColor
            End Select
        End With
    End Sub

    Private Sub Grid_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles grid.DataError
        ' Stops the grid's default error dialog. The message appears in the status bar instead.
        e.ThrowException = False
        statusLabel.Text = String.Format(Localizer.GetString("lblDataErrorSpreadsheet", "Erro de dados: {0}"), e.Exception.Message)
    End Sub

    Private Function HasPendingChanges() As Boolean
        Return (results.GetChanges() IsNot Nothing)
    End Function

    Private Sub UpdateToolbarState()
        Dim hasChanges As Boolean = HasPendingChanges()

        btnSaveChanges.Enabled = If(TargetIsEditable, hasChanges, False)
        btnUndoChanges.Enabled = If(Not TargetIsEditable, False, hasChanges)
        btnAddRow.Enabled = TargetIsEditable
        ' Delete needs a real current row. The grid's placeholder new row is excluded.
        btnDeleteRow.Enabled = TargetIsEditable AndAlso grid.CurrentRow IsNot Nothing AndAlso Not grid.CurrentRow.IsNewRow

        Dim changeCount As Integer = 0
        ' GetChanges counts Added, Modified and Deleted rows. For example, 2 edits and 1 new row
        ' give "Linhas: 120 | Colunas: 5 - 3 pendentes".
        If hasChanges Then
            Dim dataTableChanges As DataTable = results.GetChanges()
            If dataTableChanges IsNot Nothing Then changeCount = dataTableChanges.Rows.Count
        End If

        statusLabel.Text = String.Format(Localizer.GetString("lblRowsFromColumns", "Linhas: {0} | Colunas: {1}"), results.Rows.Count.ToString("N0"), results.Columns.Count.ToString("N0")) & If(changeCount > 0, " - " & changeCount.ToString("N0") & " pendentes", String.Empty)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' If user has pending edits, ask if they want to close (but just reject – no save offer)
        If TargetIsEditable AndAlso HasPendingChanges() Then
            ' Answering Yes closes without saving. Any other answer cancels the close and keeps
            ' the pending changes.
            If SharedTaskDialog.MsgYesNo(Localizer.GetString("lblPendingChangesClose", "Existem alteracoes pendentes. Deseja fechar sem salvar (descartando alteracoes)?"), SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes, Text, SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Me) <> SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes Then
                e.Cancel = True
                Return
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Private Sub Grid_UserAddedRow(sender As Object, e As DataGridViewRowEventArgs) Handles grid.UserAddedRow
        RequestGridRefresh()
    End Sub

    Private Sub GridUserDeletingRow(sender As Object, e As DataGridViewRowCancelEventArgs) Handles grid.UserDeletingRow
        If Not TargetIsEditable Then Return

        ' Cancels the grid's own delete so every removal goes through DeleteEditableRow and its
        ' confirmation. The call is posted with BeginInvoke so the dialog opens after the grid has
        ' finished handling the key.
        e.Cancel = True

        Dim rowView As DataRowView = TryCast(e.Row.DataBoundItem, DataRowView)
        If rowView IsNot Nothing AndAlso rowView.Row.RowState <> DataRowState.Deleted AndAlso rowView.Row.RowState <> DataRowState.Detached Then
            Dim editedRow = rowView.Row
            BeginInvoke(New MethodInvoker(Sub() DeleteEditableRow(editedRow)))
        End If
    End Sub

    Private Sub btnCopyExcel_Click(sender As Object, e As EventArgs) Handles btnCopyExcel.Click
        CopyExcelToClipboard()
    End Sub

    Private Sub btnCopyCsv_Click(sender As Object, e As EventArgs) Handles btnCopyCsv.Click
        CopyCsvToClipboard()
    End Sub

    Private Sub btnCopyHtml_Click(sender As Object, e As EventArgs) Handles btnCopyHtml.Click
        CopyHtmlToClipboard()
    End Sub

    Private Sub btnSaveHtml_Click(sender As Object, e As EventArgs) Handles btnSaveHtml.Click
        SaveHtmlToFile()
    End Sub

    Private Sub btnSaveCsv_Click(sender As Object, e As EventArgs) Handles btnSaveCsv.Click
        SaveCsvToFile()
    End Sub

    Private Sub CopyExcelToClipboard()
        ResultExport.CopyForExcel(results)
        statusLabel.Text = Localizer.GetString("lblResultsCopiedExcel", "Resultados copiados para o Excel")
    End Sub

    Private Sub CopyCsvToClipboard()
        ResultExport.CopyCsv(results, ";"c)
        statusLabel.Text = Localizer.GetString("lblResultsCopiedCsv", "Resultados copiados para CSV")
    End Sub

    Private Sub SaveCsvToFile()
        Using dialog As New SaveFileDialog()
            With dialog
                .Filter = "Arquivos CSV (*.csv)|*.csv"
                .DefaultExt = "csv"
                .FileName = "results.csv"
            End With

            If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' The true argument writes a UTF-8 byte order mark. The semicolon delimiter matches
            ' the Copy CSV button.
            Dim encoding As New System.Text.UTF8Encoding(True)
            File.WriteAllText(dialog.FileName, ResultExport.ToDelimited(results, ";"c), encoding)
            statusLabel.Text = String.Format(Localizer.GetString("lblResultsSavedTo", "Resultados salvos em {0}"), dialog.FileName)
        End Using
    End Sub

    Private Sub CopyHtmlToClipboard()
        ResultExport.CopyHtml(results)
        statusLabel.Text = Localizer.GetString("lblResultsCopiedHtmlClipboard", "Resultados copiados para o clipboard em HTML")
    End Sub

    Private Sub SaveHtmlToFile()
        Using dialog As New SaveFileDialog()
            With dialog
                .Filter = "Paginas HTML (*.html)|*.html"
                .DefaultExt = "html"
                .FileName = "results.html"
            End With

            If dialog.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            ' use UTF-8 with BOM (include byte order mark) to preserve UTF-8 (accents)
            Dim html As String =
            "<html>" &
                "<head>" &
                    "<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"" />" &
                    "<style>" &
                        "body { font-family: Arial, sans-serif; font-size: 12px; background: #fff; }" &
                        "table { border-collapse: collapse; margin-top: 10px; background: #fff; }" &
                        "th, td { border: 1px solid #ccc; padding: 4px 8px; text-align: left; }" &
                        "th { background: #f2f2f2; font-weight: bold; }" &
                        "tr:nth-child(even) { background: #fafafa; }" &
                    "</style>" &
                "</head>" &
                "<body>" &
                    ResultExport.ToHtml(results) &
                "</body>" &
            "</html>"

            ' The byte order mark and the meta charset both mark the file as UTF-8, so accented
            ' text is read correctly.
            File.WriteAllText(dialog.FileName, html, New System.Text.UTF8Encoding(True))
            statusLabel.Text = String.Format(Localizer.GetString("lblResultsSavedTo", "Resultados salvos em {0}"), dialog.FileName)
        End Using
    End Sub

End Class
