Option Strict On
Option Explicit On
Option Infer Off

Imports System.Text
Imports System.Windows.Forms
Imports IxviVik

Partial Friend NotInheritable Class QueryDesignerForm
    Inherits Form

     ''' <summary>
     ''' Strips leading comments and any number of trailing semicolons, including whitespace between
     ''' them: "-- x" + newline + "SELECT 1 ; ;" becomes "SELECT 1".
     ''' </summary>
     Private Shared Function TrimTrailingTerminators(ByVal sqlText As String) As String
          Dim normalizedSql As String = StripLeadingComments(sqlText).Trim()

          Do While normalizedSql.EndsWith(";", StringComparison.Ordinal)
               normalizedSql = normalizedSql.Substring(0, normalizedSql.Length - 1).TrimEnd()
          Loop

          Return normalizedSql
     End Function

     Private Shared Function GetFirstKeyword(ByVal sqlText As String) As String
          If String.IsNullOrWhiteSpace(sqlText) Then Return String.Empty

          Dim normalizedSql As String = StripLeadingComments(sqlText).TrimStart()
          If normalizedSql.Length = 0 Then Return String.Empty

          Dim keywordEnd As Integer = normalizedSql.IndexOfAny(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, ";"c, "("c})
          Dim keyword As String = If(keywordEnd < 0, normalizedSql, normalizedSql.Substring(0, keywordEnd))
          Return keyword.ToUpperInvariant()
     End Function

     Private Shared Function StripLeadingComments(ByVal sqlText As String) As String
          If String.IsNullOrWhiteSpace(sqlText) Then Return String.Empty

          Dim normalizedSql As String = sqlText.TrimStart()

          Do
               If normalizedSql.StartsWith("--", StringComparison.Ordinal) Then
                    Dim lineFeedIndex As Integer = normalizedSql.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf})
                    ' A comment with no line break, or an unclosed block comment, swallows the
                    ' whole text, so empty is returned.
                    If lineFeedIndex < 0 Then Return String.Empty
                    ' The cut keeps the line break, and TrimStart then removes it together with
                    ' any indentation.
                    normalizedSql = normalizedSql.Substring(lineFeedIndex).TrimStart()
                    Continue Do
               End If

               If normalizedSql.StartsWith("/*", StringComparison.Ordinal) Then
                    Dim blockCloseIndex As Integer = normalizedSql.IndexOf("*/", 2, StringComparison.Ordinal)
                    If blockCloseIndex < 0 Then Return String.Empty
                    normalizedSql = normalizedSql.Substring(blockCloseIndex + 2).TrimStart()
                    Continue Do
               End If

               Exit Do
          Loop

          Return normalizedSql
     End Function

     ''' <summary>
     ''' Finds keyword only at parenthesis depth 0 and outside quoted text, bracketed or backticked
     ''' names and comments, so a nested subquery's keyword is skipped: in "SELECT (SELECT 1 WHERE
     ''' 1=1) WHERE x" a search for WHERE returns 28, the outer one. Returns -1 when not found.
     ''' </summary>
     Private Shared Function IndexOfKeyword(ByVal text As String,
                                            ByVal keyword As String,
                                            ByVal startIndex As Integer) As Integer
          If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(keyword) Then Return -1

          Dim depth As Integer = 0
          Dim inSingleQuote As Boolean = False
          Dim inDoubleQuote As Boolean = False
          Dim inBracket As Boolean = False
          Dim inBacktick As Boolean = False
          Dim index As Integer = Math.Max(0, startIndex)

          ' The loop stops once the keyword can no longer fit, so quoted or nested text near the
          ' end is not fully scanned; no match could start there anyway.
          While index <= text.Length - keyword.Length
               Dim currentChar As Char = text(index)

               If inSingleQuote Then
                    If currentChar = "'"c Then
                         ' A doubled quote ('') is an escaped quote inside the literal, so both
                         ' characters are consumed and the literal stays open.
                         If index + 1 < text.Length AndAlso text(index + 1) = "'"c Then
                              index += 2
                              Continue While
                         End If

                         inSingleQuote = False
                    End If
                    index += 1
                    Continue While
               End If

               If inDoubleQuote Then
                    If currentChar = """"c Then inDoubleQuote = False
                    index += 1
                    Continue While
               End If

               If inBracket Then
                    If currentChar = "]"c Then inBracket = False
                    index += 1
                    Continue While
               End If

               If inBacktick Then
                    If currentChar = "`"c Then inBacktick = False
                    index += 1
                    Continue While
               End If

               If currentChar = "-"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = "-"c Then
                    Dim lineFeedIndex As Integer = text.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, index + 2)
                    ' An unterminated line or block comment hides the rest of the text, so the
                    ' search ends with -1.
                    If lineFeedIndex < 0 Then Exit While
                    index = lineFeedIndex + 1
                    Continue While
               End If

               If currentChar = "/"c AndAlso index + 1 < text.Length AndAlso text(index + 1) = "*"c Then
                    Dim blockCloseIndex As Integer = text.IndexOf("*/", index + 2, StringComparison.Ordinal)
                    If blockCloseIndex < 0 Then Exit While
                    index = blockCloseIndex + 2
                    Continue While
               End If

               If currentChar = "'"c Then
                    inSingleQuote = True
               ElseIf currentChar = """"c Then
                    inDoubleQuote = True
               ElseIf currentChar = "["c Then
                    inBracket = True
               ElseIf currentChar = "`"c Then
                    inBacktick = True
               ElseIf currentChar = "("c Then
                    depth += 1
               ElseIf currentChar = ")"c AndAlso depth > 0 Then
                    depth -= 1
               ElseIf depth = 0 Then
                    If IsWholeWordAt(text, keyword, index) Then Return index
               End If

               index += 1
          End While

          Return -1
     End Function

     Private Shared Function IsWholeWordAt(ByVal text As String, ByVal keyword As String, ByVal position As Integer) As Boolean
          If position < 0 OrElse (position + keyword.Length) > text.Length Then Return False
          ' The comparison ignores case, so "from" matches FROM.
          If Not String.Equals(text.Substring(position, keyword.Length), keyword, StringComparison.OrdinalIgnoreCase) Then Return False

          ' Letters, digits, _, $, # and @ count as part of a word, so FROM does not match inside
          ' FROMAGE, FROM_X or @FROM.
          If position > 0 AndAlso IsIdentifierChar(text(position - 1)) Then Return False

          Dim afterKeyword As Integer = position + keyword.Length
          If afterKeyword < text.Length AndAlso IsIdentifierChar(text(afterKeyword)) Then Return False

          Return True
     End Function

     Private Shared Function IsIdentifierChar(ByVal ch As Char) As Boolean
          Return Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "$"c OrElse ch = "#"c OrElse ch = "@"c
     End Function

    '/// <summary>
    '/// Executes the current SQL against the selected connection.
    '/// </summary>
    Private Sub OnValidateClick(ByVal sender As Object, ByVal e As EventArgs) Handles btnValidate.Click
        If _connection Is Nothing Then Return
        ' Pending grid edits are committed first so that the regenerated SQL and the model reflect
        ' them.
        CommitPendingEdits()
        '/// Make sure the SQL in the editor is formatted.
        If btnFormatSql.Checked Then RefreshSql(False)
        If String.IsNullOrWhiteSpace(editor.EditorText) Then Return
        Try
            Me.Cursor = Cursors.WaitCursor
            Dim sqlToExecute As String
            ' Raw editor text runs when formatting is off or no structured command is loaded.
            ' Otherwise SQL is rebuilt from the model, and the editor text is not what runs.
            If Not btnFormatSql.Checked OrElse _query.CommandType = QueryCommandType.Unknown Then
                '/// No structured command, or formatting disabled: execute the raw editor text.
                sqlToExecute = editor.EditorText
            Else
                '/// A structured query command is loaded and formatting is enabled: render SQL from the current model.
                If _connection.Dialect = DatabaseDialect.MicrosoftAccess Then
                    SharedTaskDialog.MsgOk(Localizer.GetString("frmQueryModeler.Execute.AccessNotSupported", "No command query are being executed"),
                                           SharedTaskDialog.MsgButtonsIconEnum.MsgInformation,
                                           Localizer.GetString("frmQueryModeler.Execute.Title", "Validate connection"), Me)
                    ' Nothing is executed for Access in this branch. The Finally block still
                    ' restores the cursor.
                    Return
                End If
                sqlToExecute = QueryCommandBuilder.BuildCommand(_query, _connection.Dialect).CommandSql
            End If
            SchemaReaderFactory.CreateSchemaReader(_connection.Dialect).CheckQuery(_connection.ConnectionString, sqlToExecute)
            SharedTaskDialog.MsgOk(Localizer.GetString("frmQueryModeler.Execute.Success", "SQL executed successfully"),
                                   SharedTaskDialog.MsgButtonsIconEnum.MsgInformation,
                                   Localizer.GetString("frmQueryModeler.Execute.Title", "Validate connection"), Me)
            Return
        Catch ex As Exception
            ' Failures are only reported with the exception message and are not rethrown.
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical,
                                   Localizer.GetString("frmQueryModeler.Execute.Error", "SQL execution"), Me)
            Return
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    '////////////////////////////////////////////////////////
    '/// ClearQuery: reset the current command model and UI to empty state.
    '////////////////////////////////////////////////////////
    Private Sub ClearQuery()
        ' This suppresses MarkDirty while the editor text is cleared. Connection, schema and dirty
        ' state are left unchanged, unlike NewDocument.
        _isSyncing = True
        Try
            _query.Reset()
            diagram.LoadQuery(_query)
            RebuildGridRows()
            editor.EditorText = String.Empty
            cboDistinct.Checked = False
            txtTop.Text = String.Empty
            cboCommand.SelectedIndex = 0
            UpdateCommandControls()
        Finally
            ' The flag is reset in Finally so that an exception in any step cannot leave change
            ' tracking disabled.
            _isSyncing = False
        End Try
    End Sub

    '/// <summary>Builds a <see cref="DesignerSession"/> snapshot from the current state.</summary>
    Private Function BuildSession() As DesignerSession
        CommitPendingEdits()

        ' Requires a non-null _connection, which SaveDocument checks first. Enum values are stored
        ' as integers, so renumbering those enums changes the meaning of existing files.
        Dim session As New DesignerSession() With {
            .Dialect = CInt(_connection.Dialect),
            .ConnectionDisplayName = _connection.DisplayName,
            .ConnectionString = SessionStore.EncodeBase64(_connection.ConnectionString),
            .CommandType = CInt(_query.CommandType),
            .Distinct = _query.Distinct,
            .TopCount = _query.TopCount,
            .AutoFormatSql = btnFormatSql.Checked,
            .SqlText = editor.EditorText
        }
        If _query.TargetTableId.HasValue Then
            ' Ids are written in "D" format, hyphenated 32 hex digits, and joins and columns refer
            ' to tables by this string.
            session.TargetTableId = _query.TargetTableId.Value.ToString("D")
        End If
        For Each table As QueryTable In _query.Tables
            ' Tables without a schema table, joins missing either side and columns without a table
            ' are left out of the saved file.
            If table Is Nothing OrElse table.SchemaTable Is Nothing Then Continue For
            session.Tables.Add(New DesignerSessionTable() With {
                .Id = table.Id.ToString("D"),
                .SchemaName = table.SchemaTable.SchemaName,
                .TableName = table.SchemaTable.Name,
                .AliasName = table.AliasName,
                .AliasIsAutomatic = table.AliasIsAutomatic,
                .TableHint = table.TableHint,
                .Left = table.Position.X,
                .Top = table.Position.Y,
                .Width = table.CardSize.Width,
                .Height = table.CardSize.Height
            })
        Next

        For Each join As QueryJoin In _query.Joins
            If join.LeftTable Is Nothing OrElse join.RightTable Is Nothing Then Continue For
            session.Joins.Add(New DesignerSessionJoin() With {
                .LeftTableId = join.LeftTable.Id.ToString("D"),
                .LeftColumn = join.LeftColumn,
                .RightTableId = join.RightTable.Id.ToString("D"),
                .RightColumn = join.RightColumn,
                .JoinType = CInt(join.JoinType),
                .AdditionalCondition = join.AdditionalCondition
            })
        Next

        For Each column As QueryColumn In _query.Columns
            If column.Table Is Nothing Then Continue For
            session.Columns.Add(New DesignerSessionColumn() With {
                .TableId = column.Table.Id.ToString("D"),
                .SourceColumn = column.SourceColumn,
                .Expression = column.Expression,
                .AliasName = column.AliasName,
                .AliasIsAutomatic = column.AliasIsAutomatic,
                .Visible = column.Visible,
                .Aggregate = column.Aggregate,
                .GroupBy = column.GroupBy,
                .Filter = column.Filter,
                .OrFilter = column.OrFilter,
                .Having = column.Having,
                .OrHaving = column.OrHaving,
                .Sort = CInt(column.Sort),
                .SortOrder = column.SortOrder,
                .UpdateValue = column.UpdateValue
            })
        Next

        Return session
    End Function

    '/// <summary>Saves the current session. Shows a Save-As dialog when <paramref name="forceDialog"/> is True or no path is set.</summary>
    Private Function SaveDocument(Optional ByVal forceDialog As Boolean = False) As Boolean
        If _connection Is Nothing OrElse _schema Is Nothing Then
            SharedTaskDialog.MsgOk(
                Localizer.GetString("frmQueryModeler.NoQuery", "No query is loaded yet. Open setup and connect first."),
                SharedTaskDialog.MsgButtonsIconEnum.MsgInformation,
                Text, Me)
            Return False
        End If
        Dim targetPath As String = _documentPath
        If forceDialog OrElse String.IsNullOrWhiteSpace(targetPath) Then
            Using dlg As New SaveFileDialog
                dlg.Title = Localizer.GetString("frmQueryModeler.Save.Title", "Save query definition")
                dlg.Filter = Localizer.GetString("frmQueryModeler.Save.Filter", "TORRARIO SQL definition (*.gsql)|*.gsql|All files (*.*)|*.*")
                dlg.DefaultExt = ".gsql"
                dlg.AddExtension = True
                dlg.OverwritePrompt = True
                ' A cancelled dialog returns False, so callers such as ConfirmDiscardChanges stop.
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return False
                targetPath = dlg.FileName
            End Using
        End If
        Try
            SessionStore.Save(targetPath, BuildSession())
            ' The path and the dirty flag change only after Save succeeds. On failure the previous
            ' path and dirty state remain.
            _documentPath = targetPath
            SetDirty(False)
            statusLabel.Text = Localizer.GetString("frmQueryModeler.Status.Saved", "Saved ") & System.IO.Path.GetFileName(targetPath)
            Return True
        Catch ex As Exception
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical,
                                   Localizer.GetString("frmQueryModeler.Save.Error", "Save definition"), Me)
            Return False
        End Try
    End Function

    '/// <summary>
    '/// Prompts the user to save if there are unsaved changes.
    '/// Returns True when it is safe to proceed (saved or user declined); False when the user cancelled.
    '/// </summary>
    Private Function ConfirmDiscardChanges() As Boolean
          If Not _isDirty Then Return True
          ' A dirty flag with no design content is cleared without prompting.
          If Not HasDesignContent() Then
               SetDirty(False)
               Return True
          End If
        Dim r As DialogResult
        r = CType(SharedTaskDialog.MsgYesNoCancel(Localizer.GetString("frmQueryModeler.UnsavedChanges",
                               "The current definition has unsaved changes." & vbLf & vbLf &
                               "Do you want to save before continuing?"),
                               SharedTaskDialog.MsgButtonsYesNoCancelEnum.MsgResponseYes,
                               Text, SharedTaskDialog.MsgButtonsIconEnum.MsgQuestion, Me), DialogResult)
        If r = DialogResult.Cancel Then Return False
        If r = DialogResult.No Then Return True
          ' Yes saves to the current path or asks for one. A cancelled dialog or a failed save
          ' returns False, so the caller does not proceed.
          Return SaveDocument(False)
     End Function

     '/// <summary>Tracks whether the command model has unsaved changes since the last save/load.</summary>
     Private Sub SetDirty(ByVal value As Boolean)
          ' The flag is set before UpdateTitle, which reads it for the trailing " *".
          _isDirty = value
          UpdateTitle()
          UpdateSaveButtonState()
          RefreshControlStates()
     End Sub

     ''' <summary>
     ''' Save is offered while there are unsaved changes. A design with no connection is still
     ''' refused by SaveDocument with its own message.
     ''' </summary>
     Private Sub UpdateSaveButtonState()
          btnSaveSession.Enabled = _isDirty
     End Sub

     Private Sub UpdateTitle()
          Dim action As String = Localizer.GetString("frmQueryModeler.Title.Edit", "Edit query")
          Dim fileName As String = If(String.IsNullOrWhiteSpace(_documentPath),
                                      Localizer.GetString("frmQueryModeler.Untitled", "untitled"),
                                      System.IO.Path.GetFileName(_documentPath))
          ' An example result is "Edit query - orders.gsql *" while unsaved.
          Text = action & " - " & fileName & If(_isDirty, " *", String.Empty)
     End Sub

     Private Sub MarkDirty() Handles editor.SqlTextChanged
          ' Text changes made while _isSyncing is set, during resets, do not mark the document
          ' dirty.
          If Not _isSyncing Then
               SetDirty(True)
          End If
     End Sub

     Private Sub NewDocument()
          _isSyncing = True
          Try
               _query.Reset()
               ' Schema and connection are dropped here, so a later save is refused until a
               ' connection is set again.
               _schema = Nothing
               _connection = Nothing
               ' An empty path makes the title show untitled and makes the next save ask for a
               ' file name.
               _documentPath = String.Empty
               tree.Nodes.Clear()
               diagram.LoadQuery(_query)
               RebuildGridRows()
               editor.SetSchema(Nothing, _query, DatabaseDialect.SqlServer)
               editor.EditorText = String.Empty
               cboDistinct.Checked = False
               txtTop.Text = String.Empty
               cboCommand.SelectedIndex = 0
               cboTarget.Items.Clear()
               cboTarget.Enabled = False
               statusLabel.Text = Localizer.GetString("frmQueryModeler.Status.Ready", "Ready")
               UpdateStatus()
          Finally
               _isSyncing = False
          End Try
          ' This runs after syncing ends and outside the Try, so the document is marked clean only
          ' if the reset completed without an exception.
          SetDirty(False)
     End Sub

End Class
