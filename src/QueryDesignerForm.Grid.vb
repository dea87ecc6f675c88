Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports IxviVik

Partial Friend NotInheritable Class QueryDesignerForm
    Inherits System.Windows.Forms.Form

    Private Sub RebuildGridRows()
        ' Raising this flag makes the value-changed, dirty-state and rows-removed handlers ignore
        ' the events the rebuild itself raises. Finally clears it even if the rebuild throws.
        _isLoading = True

        Try
            grid.Rows.Clear()

            For Each viewColumn As QueryColumn In _query.Columns
                If viewColumn Is Nothing Then
                    Continue For
                End If

                Dim tableName As String
                If viewColumn.Table IsNot Nothing Then
                    tableName = viewColumn.Table.TableName
                Else
                    tableName = String.Empty
                End If

                Dim columnName As String

                If String.IsNullOrWhiteSpace(viewColumn.Expression) Then
                    columnName = viewColumn.SourceColumn
                Else
                    columnName = viewColumn.Expression
                End If

                Dim rowIndex As Integer = grid.Rows.Add(New Object() {
                    tableName,
                    columnName,
                    viewColumn.AliasName,
                    viewColumn.UpdateValue,
                    viewColumn.Aggregate,
                    viewColumn.GroupBy,
                    viewColumn.Filter,
                    viewColumn.OrFilter,
                    viewColumn.Having,
                    viewColumn.OrHaving,
                    If(viewColumn.Sort = SortDirection.Ascending, StringTable.ReadString(43044),
                       If(viewColumn.Sort = SortDirection.Descending, StringTable.ReadString(34431), "")),
                    viewColumn.SortOrder,
                    viewColumn.Visible
                })

                ' The edit, delete and function handlers map a row back to its column through this
                ' Tag.
                grid.Rows(rowIndex).Tag = viewColumn

                Dim targetTableId As Guid? = _query.TargetTableId

                Dim updateCell As DataGridViewCell =
                    grid.Rows(rowIndex).Cells(StringTable.ReadString(68136))

                ' Update values apply only to columns of the query's target table. Without a
                ' target table every update cell is read-only and greyed.
                Dim canEditUpdateValue As Boolean =
                    targetTableId.HasValue AndAlso
                    viewColumn.Table IsNot Nothing AndAlso
                    viewColumn.Table.Id = targetTableId.Value

                updateCell.ReadOnly = Not canEditUpdateValue

                If Not canEditUpdateValue Then
                    updateCell.Style.BackColor = SystemColors.Control
                End If
            Next
        Finally
            _isLoading = False
        End Try
    End Sub

    Private Sub OnGridKeyDown(sender As Object, e As KeyEventArgs) Handles grid.KeyDown

        ' While formatting is disabled every key is swallowed, not only the reorder shortcuts.
        If IsFormattingDisabled() Then
            e.Handled = True
            Exit Sub
        End If

        If e.Control Then
            Dim delta As Integer

            Select Case e.KeyCode
                Case Keys.Up
                    delta = -1
                Case Keys.Down
                    delta = 1
                Case Else
                    Exit Sub
            End Select

            ' Keys are suppressed only when a move happened, so Ctrl+Up on the first row keeps the
            ' grid's default behaviour.
            If MoveColumn(delta) Then
                e.SuppressKeyPress = True
                e.Handled = True
            End If
        End If
    End Sub

    Private Function MoveColumn(delta As Integer) As Boolean
        If IsFormattingDisabled() Then
            Return False
        End If

        If grid.CurrentRow Is Nothing OrElse grid.CurrentRow.IsNewRow Then
            Return False
        End If

        Dim oldIndex As Integer = grid.CurrentRow.Index
        Dim newIndex As Integer = oldIndex + delta

        If oldIndex < 0 OrElse oldIndex >= _query.Columns.Count Then
            Return False
        End If

        If newIndex < 0 OrElse newIndex >= _query.Columns.Count Then
            Return False
        End If

        ' Commit any open edit while the current row still belongs to its old column, before the
        ' rows are rebuilt.
        grid.EndEdit()

        Dim viewColumn As QueryColumn = _query.Columns(oldIndex)

        _query.Columns.RemoveAt(oldIndex)
        _query.Columns.Insert(newIndex, viewColumn)

        ' Sort order always follows position, 1-based. This overwrites any order typed by the
        ' user.
        RenumberSortOrders()
        RebuildGridRows()

        ' The rebuild discards selection, so the moved row is selected again.
        grid.ClearSelection()
        grid.Rows(newIndex).Selected = True

        If grid.Columns.Contains(StringTable.ReadString(68063)) Then
            grid.CurrentCell = grid.Rows(newIndex).Cells(StringTable.ReadString(68063))
        End If

        RefreshSql(False)

        Return True
    End Function

    Private Sub RenumberSortOrders()
        For i As Integer = 0 To _query.Columns.Count - 1
            _query.Columns(i).SortOrder = i + 1
        Next
    End Sub

    Private Sub OnGridMouseDown(
        sender As Object,
        e As MouseEventArgs
    ) Handles grid.MouseDown
        ' Reset before any early exit, so a click that starts no drag leaves no stale state.
        _dragRowIndex = -1
        _dropTargetIndex = -1
        _dropAfterTarget = False

        If IsFormattingDisabled() Then
            Exit Sub
        End If

        If e.Button <> MouseButtons.Left Then
            Exit Sub
        End If

        Dim hit As DataGridView.HitTestInfo = grid.HitTest(e.X, e.Y)

        If hit.RowIndex < 0 OrElse hit.RowIndex >= grid.Rows.Count Then
            Exit Sub
        End If

        If grid.Rows(hit.RowIndex).IsNewRow Then
            Exit Sub
        End If

        _dragRowIndex = hit.RowIndex
        _dragStartPoint = e.Location

        grid.Rows(hit.RowIndex).Selected = True
    End Sub

    Private Sub OnGridMouseMove(
        sender As Object,
        e As MouseEventArgs
    ) Handles grid.MouseMove

        If IsFormattingDisabled() Then
            Exit Sub
        End If

        If e.Button <> MouseButtons.Left Then
            Exit Sub
        End If

        If _dragRowIndex < 0 Then
            Exit Sub
        End If

        ' The drag starts only once the pointer leaves the system drag box centred on the press
        ' point. Example: with a 4x4 drag size, moves of up to 2 pixels are ignored.
        Dim d As Size = SystemInformation.DragSize

        Dim dragBox As New Rectangle(
            _dragStartPoint.X - d.Width \ 2,
            _dragStartPoint.Y - d.Height \ 2,
            d.Width,
            d.Height)

        If dragBox.Contains(e.Location) Then
            Exit Sub
        End If

        ' The payload is the boxed row index, and only Integer data is accepted on enter, over and
        ' drop.
        grid.DoDragDrop(_dragRowIndex, DragDropEffects.Move)
    End Sub

    Private Sub OnGridDragEnter(sender As Object, e As DragEventArgs) Handles grid.DragEnter
        If IsFormattingDisabled() Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If
        If e.Data.GetDataPresent(GetType(Integer)) Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    Private Sub OnGridDragOver(
        sender As Object,
        e As DragEventArgs
    ) Handles grid.DragOver

        If IsFormattingDisabled() Then
            e.Effect = DragDropEffects.None
            ClearDragState()
            Exit Sub
        End If
        If Not e.Data.GetDataPresent(GetType(Integer)) Then
            e.Effect = DragDropEffects.None
            ClearDragState()
            Exit Sub
        End If

        ' Drag coordinates are in screen space and must be converted before hit testing.
        Dim clientPoint As Point = grid.PointToClient(New Point(e.X, e.Y))
        Dim hit As DataGridView.HitTestInfo = grid.HitTest(clientPoint.X, clientPoint.Y)

        Dim targetCollectionIndex As Integer
        Dim insertAfter As Boolean

        ' Below the last row or over the new-row placeholder, the drop goes after the last real
        ' row.
        If hit.RowIndex < 0 Then
            targetCollectionIndex = GetLastRowIndex()
            insertAfter = True
        ElseIf grid.Rows(hit.RowIndex).IsNewRow Then
            targetCollectionIndex = GetLastRowIndex()
            insertAfter = True
        Else
            targetCollectionIndex = hit.RowIndex

            Dim cellRect As Rectangle = grid.GetRowDisplayRectangle(hit.RowIndex, False)

            ' Upper half of a row inserts before it, lower half after it.
            insertAfter = clientPoint.Y >= cellRect.Top + (cellRect.Height \ 2)
        End If

        e.Effect = DragDropEffects.Move

        ' Repaint only when the target row or the before/after side changes, so plain mouse
        ' movement over the same half-row causes no redraw.
        If targetCollectionIndex <> _dropTargetIndex OrElse insertAfter <> _dropAfterTarget Then

            Dim oldLineRect As Rectangle = _dragRectangle

            _dropTargetIndex = targetCollectionIndex
            _dropAfterTarget = insertAfter
            _dragRectangle = GetDropIndicatorRect()

            InvalidateRect(oldLineRect)
            InvalidateRect(_dragRectangle)

        End If
    End Sub

    Private Sub OnGridDragLeave(sender As Object, e As EventArgs) Handles grid.DragLeave
        ClearDragState()
    End Sub

    Private Sub OnGridDragDrop(
        sender As Object,
        e As DragEventArgs
    ) Handles grid.DragDrop

        If IsFormattingDisabled() Then
            ClearDragState()
            _dragRowIndex = -1
            Exit Sub
        End If

        Try
            If Not e.Data.GetDataPresent(GetType(Integer)) Then
                Exit Sub
            End If

            Dim oldIndex As Integer = CInt(e.Data.GetData(GetType(Integer)))

            If oldIndex < 0 OrElse oldIndex >= _query.Columns.Count Then
                Exit Sub
            End If

            Dim newIndex As Integer

            ' A negative target means no indicator was set, so the column goes to the end.
            If _dropTargetIndex < 0 Then
                newIndex = _query.Columns.Count
            ElseIf _dropAfterTarget Then
                newIndex = _dropTargetIndex + 1
            Else
                newIndex = _dropTargetIndex
            End If

            Dim viewColumn As QueryColumn = _query.Columns(oldIndex)

            _query.Columns.RemoveAt(oldIndex)

            ' Removing the dragged item shifts every later index down by one. Example: dragging
            ' row 0 to after row 2 gives newIndex 3, which becomes 2 once row 0 is gone.
            If newIndex > oldIndex Then
                newIndex -= 1
            End If

            ' Clamp to 0..Count, where Count means append at the end.
            newIndex = Math.Max(
                0,
                Math.Min(newIndex, _query.Columns.Count)
            )

            _query.Columns.Insert(newIndex, viewColumn)

            RenumberSortOrders()
            RebuildGridRows()

            If newIndex >= 0 AndAlso newIndex < grid.Rows.Count Then
                grid.ClearSelection()
                grid.Rows(newIndex).Selected = True
                grid.CurrentCell = grid.Rows(newIndex).Cells(StringTable.ReadString(68063))
            End If

            RefreshSql(False)

        Finally
            ' Clearing _dragRowIndex stops a later mouse move from starting another drag with the
            ' old index.
            ClearDragState()
            _dragRowIndex = -1
        End Try
    End Sub

    Private Sub OnGridPaint(
        sender As Object,
        e As PaintEventArgs
    ) Handles grid.Paint

        If _dragRectangle.IsEmpty Then
            Exit Sub
        End If

        ' The indicator rectangle is 5 pixels tall around the line, so its middle is the line
        ' position.
        Dim y As Integer = _dragRectangle.Top + (_dragRectangle.Height \ 2)

        Using pen As New Pen(SystemColors.Highlight, 2)
            e.Graphics.DrawLine(pen, _dragRectangle.Left, y, _dragRectangle.Right, y)
        End Using
    End Sub

    Private Function GetDropIndicatorRect() As Rectangle
        If _dropTargetIndex < 0 OrElse _dropTargetIndex >= grid.Rows.Count Then
            Return Rectangle.Empty
        End If

        If grid.Rows(_dropTargetIndex).IsNewRow Then
            Return Rectangle.Empty
        End If

        Dim rowRect As Rectangle = grid.GetRowDisplayRectangle(_dropTargetIndex, False)

        ' Rows scrolled out of view have an empty display rectangle and get no indicator.
        If rowRect.Width <= 0 OrElse rowRect.Height <= 0 Then
            Return Rectangle.Empty
        End If

        Dim lineY As Integer

        If _dropAfterTarget Then
            lineY = rowRect.Bottom - 1
        Else
            lineY = rowRect.Top
        End If

        Return New Rectangle(
            rowRect.Left,
            lineY - 2,
            rowRect.Width,
            5
        )
    End Function

    Private Sub InvalidateRect(oldRectangle As Rectangle)
        If oldRectangle.IsEmpty Then
            Exit Sub
        End If

        ' The margin covers the 2-pixel pen so no remnant of the old line stays on screen.
        oldRectangle.Inflate(2, 2)
        grid.Invalidate(oldRectangle)
    End Sub

    ''' <summary>
    ''' Skips the new-row placeholder; returns -1 when there are no real rows.
    ''' </summary>
    Private Function GetLastRowIndex() As Integer
        For rowIndex As Integer = grid.Rows.Count - 1 To 0 Step -1
            If grid.Rows(rowIndex).IsNewRow Then
                Continue For
            End If

            Return rowIndex
        Next

        Return -1
    End Function

    Private Sub ClearDragState()
        Dim oldLineRect As Rectangle = _dragRectangle

        _dropTargetIndex = -1
        _dropAfterTarget = False
        _dragRectangle = Rectangle.Empty

        InvalidateRect(oldLineRect)
    End Sub

    Private Sub OnCurrentCellDirtyChanged(
        sender As Object,
        e As EventArgs
    ) Handles grid.CurrentCellDirtyStateChanged

        If IsFormattingDisabled() Then
            Exit Sub
        End If
        If _isLoading Then
            Exit Sub
        End If

        If grid.IsCurrentCellDirty Then
            ' Check box and combo box cells would otherwise raise CellValueChanged only when focus
            ' leaves the cell. Committing at once applies the change immediately.
            If TypeOf grid.CurrentCell Is DataGridViewCheckBoxCell OrElse
               TypeOf grid.CurrentCell Is DataGridViewComboBoxCell Then

                grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End If
    End Sub

    Private Sub CommitPendingEdits()
        If grid Is Nothing Then Exit Sub

        If grid.IsCurrentCellDirty Then
            grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If

        grid.EndEdit()
        ' Pushes any pending cell value through validation before the query is read.
        Me.Validate()
    End Sub

    Private Sub OnCellValueChanged(
        sender As Object,
        e As DataGridViewCellEventArgs
    ) Handles grid.CellValueChanged

        If IsFormattingDisabled() Then
            Exit Sub
        End If
        If _isLoading Then
            Exit Sub
        End If

        If e.RowIndex < 0 Then
            Exit Sub
        End If

        Dim row As DataGridViewRow = grid.Rows(e.RowIndex)

        Dim viewColumn As QueryColumn = TryCast(row.Tag, QueryColumn)

        If viewColumn Is Nothing Then
            Exit Sub
        End If

        ' The whole row is copied back, whatever cell changed. A name that matches the source
        ' column, ignoring case, clears the expression.
        Dim columnName As String = Convert.ToString(row.Cells(StringTable.ReadString(68063)).Value).Trim()

        If String.Equals(columnName, viewColumn.SourceColumn, StringComparison.OrdinalIgnoreCase) Then
            viewColumn.Expression = String.Empty
        Else
            viewColumn.Expression = columnName
        End If

        viewColumn.AliasName = Convert.ToString(row.Cells(StringTable.ReadString(68080)).Value).Trim()

        ' Only a direct alias edit turns off automatic aliasing. An alias copied back by another
        ' cell's change leaves it unchanged.
        If grid.Columns(e.ColumnIndex).Name = StringTable.ReadString(68080) Then
            viewColumn.AliasIsAutomatic = False
        End If

        viewColumn.UpdateValue =
            Convert.ToString(row.Cells(StringTable.ReadString(68136)).Value).Trim()

        viewColumn.Aggregate = Convert.ToString(row.Cells(StringTable.ReadString(68202)).Value).Trim()
        ' An empty check box cell counts as not grouped, while an empty visibility cell below
        ' counts as visible.
        viewColumn.GroupBy = Convert.ToBoolean(If(row.Cells(StringTable.ReadString(68244)).Value, False))
        viewColumn.Filter = Convert.ToString(row.Cells(StringTable.ReadString(68298)).Value).Trim()
        viewColumn.OrFilter = Convert.ToString(row.Cells(StringTable.ReadString(68346)).Value).Trim()
        viewColumn.Having = Convert.ToString(row.Cells(StringTable.ReadString(68404)).Value).Trim()
        viewColumn.OrHaving = Convert.ToString(row.Cells(StringTable.ReadString(68454)).Value).Trim()

        Dim sortText As String = Convert.ToString(row.Cells(StringTable.ReadString(68500)).Value)
        ' These texts must match the ones written in RebuildGridRows. Any other text means no
        ' sort.
        viewColumn.Sort =
            If(sortText = StringTable.ReadString(43044), SortDirection.Ascending,
               If(sortText = StringTable.ReadString(34431), SortDirection.Descending, SortDirection.None))

        Dim sortOrderText As String = Convert.ToString(row.Cells(StringTable.ReadString(68532)).Value)
        Dim sortOrder As Integer

        ' Unparsable sort order falls back to the row's 1-based position.
        If Not Integer.TryParse(sortOrderText, sortOrder) Then
            sortOrder = e.RowIndex + 1
        End If

        viewColumn.SortOrder = sortOrder
        viewColumn.Visible =
            Convert.ToBoolean(If(row.Cells(StringTable.ReadString(68578)).Value, True))

        RefreshSql(False)
    End Sub

    Private Sub OnUserDeletingRow(
        sender As Object,
        e As DataGridViewRowCancelEventArgs
    ) Handles grid.UserDeletingRow

        If IsFormattingDisabled() Then
            e.Cancel = True
            Exit Sub
        End If

        Dim viewColumn As QueryColumn = TryCast(e.Row.Tag, QueryColumn)

        If viewColumn IsNot Nothing Then
            ' The column leaves the query before the grid removes the row. RowsRemoved then
            ' refreshes the SQL.
            _query.Columns.Remove(viewColumn)
        End If

    End Sub

    Private Sub OnRowsRemoved(
        sender As Object,
        e As DataGridViewRowsRemovedEventArgs
    ) Handles grid.RowsRemoved

        If IsFormattingDisabled() Then
            Exit Sub
        End If
        ' Rows.Clear during a rebuild also raises RowsRemoved and is ignored here.
        If _isLoading Then
            Exit Sub
        End If

        RefreshSql(False)
    End Sub

    Private Sub OnTopCountChanged(sender As Object, e As EventArgs) _
        Handles cboDistinct.CheckedChanged, txtTop.TextChanged

        ' Distinct and top are both reread on either change. Text that is not a positive integer,
        ' including 0 or empty, clears the top count.
        _query.Distinct = cboDistinct.Checked
        Dim topCount As Integer
        If Integer.TryParse(txtTop.Text, topCount) AndAlso topCount > 0 Then
            _query.TopCount = topCount
        Else
            _query.TopCount = Nothing
        End If

        RefreshSql(False)
    End Sub

    Private Sub OnEditExpressionClick(sender As Object, e As EventArgs) Handles btnFunctions.Click

        If Not EnsureFormatAllowed(True) Then
            Exit Sub
        End If

        Dim targetDialect As DatabaseDialect? = DialectCatalog.ResolveDialect(_connection)
        If Not targetDialect.HasValue Then
            SharedTaskDialog.MsgOk(GetMissingDialectMessage(), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Me.Text, Me)
            Exit Sub
        End If

        If grid.CurrentRow Is Nothing Then
            SharedTaskDialog.MsgOk(Localizer.GetText(StringTable.ReadString(72259), StringTable.ReadString(72292)),
                                  SharedTaskDialog.MsgButtonsIconEnum.MsgInformation,
                                  Me.Text,
                                  Me)
            Exit Sub
        End If

        Dim viewColumn As QueryColumn = TryCast(grid.CurrentRow.Tag, QueryColumn)

        If viewColumn Is Nothing Then
            SharedTaskDialog.MsgOk(Localizer.GetText(StringTable.ReadString(72259), StringTable.ReadString(72292)),
                                  SharedTaskDialog.MsgButtonsIconEnum.MsgInformation,
                                  Me.Text,
                                  Me)
            Exit Sub
        End If

        Using frm As New FunctionPickerForm(targetDialect.Value)
            If frm.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            viewColumn.Expression = frm.SelectedSyntax
            RebuildGridRows()
            RefreshSql(False)

            If Not grid.Columns.Contains(StringTable.ReadString(68063)) Then
                Exit Sub
            End If

            ' The rebuild created new rows, so the edited column is found again by reference
            ' through the Tag.
            Dim restoredRow As DataGridViewRow = Nothing

            For Each row As DataGridViewRow In grid.Rows
                If ReferenceEquals(row.Tag, viewColumn) Then
                    restoredRow = row
                    Exit For
                End If
            Next

            If restoredRow Is Nothing Then Exit Sub

            Dim targetCell As DataGridViewCell = restoredRow.Cells(StringTable.ReadString(68063))

            If targetCell Is Nothing OrElse Not targetCell.Visible Then
                Exit Sub
            End If

            grid.ClearSelection()
            restoredRow.Selected = True
            grid.CurrentCell = targetCell

            If targetCell.ReadOnly OrElse Not grid.Enabled OrElse grid.ReadOnly Then
                Exit Sub
            End If

            ' BeginEdit(True) selects the whole cell text so the new expression can be adjusted at
            ' once.
            grid.BeginEdit(True)
        End Using
    End Sub
End Class
