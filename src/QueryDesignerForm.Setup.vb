Partial Friend NotInheritable Class QueryDesignerForm
	Inherits Form

	''' <summary>
	''' Loads the schema for the current dialect, then rebuilds the tree and editor menu from it;
	''' any failure is shown as a message and the cursor is always reset.
	''' </summary>
	Private Sub ConnectToDatabase()
		Try
			Me.Cursor = Cursors.WaitCursor
			_schema = SchemaReaderFactory.CreateSchemaReader(_connection.Dialect).ReadSchema(_connection.ConnectionString)
			RebuildTree()
			editor.SetSchema(_schema, _query, DialectCatalog.ResolveDialectOrDefault(_connection))
		Catch ex As Exception
			IxviVik.SharedTaskDialog.MsgOk(ex.Message, IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Localizer.GetMessage(StringTable.ReadString(69041), StringTable.ReadString(69078)), Me)
		Finally
			Me.Cursor = Cursors.Default
		End Try
	End Sub
	''' <summary>
	''' Does nothing when the grid or the column is missing; the current header text is the
	''' fallback.
	''' </summary>
	Private Sub SetColumnHeader(ByVal columnName As String, ByVal resourceKey As String)
		If (grid Is Nothing) Then
			Return
		End If
		If (grid.Columns.Contains(columnName)) Then
			Dim column As DataGridViewColumn = grid.Columns(columnName)
			If (column Is Nothing) Then
				Return
			End If
			column.HeaderText = Localizer.GetMessage(resourceKey, column.HeaderText)
		End If
	End Sub
	''' <summary>
	''' Relabels every visible control for the current culture; each call falls back to the shown
	''' default when a key has no translation. The command selection is saved first and restored
	''' near the end so relabeling leaves the chosen command unchanged.
	''' </summary>
	Private Sub ApplyLocalizedText()
		Dim commandIndex As Int32
		commandIndex = cboCommand.SelectedIndex
		Me.Text = Localizer.GetMessage(StringTable.ReadString(69133), Me.Text)
		If (tree.Nodes.ContainsKey(StringTable.ReadString(69152))) Then
			tree.Nodes(StringTable.ReadString(69152)).Text = Localizer.GetMessage(StringTable.ReadString(69163), StringTable.ReadString(69152))
		End If
		btnNewSession.Text = Localizer.GetMessage(StringTable.ReadString(69174), StringTable.ReadString(69195))
		btnOpenSession.Text = Localizer.GetMessage(StringTable.ReadString(69206), StringTable.ReadString(69229))
		btnSaveSession.Text = Localizer.GetMessage(StringTable.ReadString(69238), StringTable.ReadString(69261))
		btnRefreshTree.Text = Localizer.GetMessage(StringTable.ReadString(69272), StringTable.ReadString(69299))
		btnRefreshTree.ToolTipText = Localizer.GetMessage(StringTable.ReadString(69348), StringTable.ReadString(66076))
		btnCreate.Text = Localizer.GetMessage(StringTable.ReadString(54392), StringTable.ReadString(54760))
		btnExecuteProfiler.Text = Localizer.GetMessage(StringTable.ReadString(69381), StringTable.ReadString(69412))
		btnExecuteProfiler.ToolTipText = Localizer.GetMessage(StringTable.ReadString(69443), StringTable.ReadString(69480))
		btnCreateDatabase.Text = Localizer.GetMessage(StringTable.ReadString(54587), StringTable.ReadString(54616))
		btnCreateTable.Text = Localizer.GetMessage(StringTable.ReadString(52925), StringTable.ReadString(52948))
		btnCreateView.Text = Localizer.GetMessage(StringTable.ReadString(58607), StringTable.ReadString(58628))
		btnCreateIndex.Text = Localizer.GetMessage(StringTable.ReadString(53266), StringTable.ReadString(53289))
		If (_contextEditTableItem IsNot Nothing) Then
			_contextEditTableItem.Text = Localizer.GetMessage(StringTable.ReadString(53617), StringTable.ReadString(53636))
		End If
		If (_contextAddToDiagramItem IsNot Nothing) Then
			_contextAddToDiagramItem.Text = Localizer.GetMessage(StringTable.ReadString(39005), StringTable.ReadString(38015))
		End If
		If (_contextDeleteItem IsNot Nothing) Then
			_contextDeleteItem.Text = Localizer.GetMessage(StringTable.ReadString(69603), StringTable.ReadString(69618))
		End If
		btnExit.Text = Localizer.GetMessage(StringTable.ReadString(69633), StringTable.ReadString(69642))
		btnImportData.Text = Localizer.GetMessage(StringTable.ReadString(68785), StringTable.ReadString(68806))
		btnExportData.Text = Localizer.GetMessage(StringTable.ReadString(68989), StringTable.ReadString(69010))
		btnFile.ToolTipText = Localizer.GetMessage(StringTable.ReadString(69651), StringTable.ReadString(69674))
		btnNewSession.ToolTipText = Localizer.GetMessage(StringTable.ReadString(69721), StringTable.ReadString(69748))
		btnOpenSession.ToolTipText = Localizer.GetMessage(StringTable.ReadString(69813), StringTable.ReadString(69842))
		btnSaveSession.ToolTipText = Localizer.GetMessage(StringTable.ReadString(69911), StringTable.ReadString(69940))

		' These controls fall back to their own current text rather than a fixed default.
		btnConnect.Text = Localizer.GetMessage(StringTable.ReadString(70011), btnConnect.Text)
		btnAddTables.Text = Localizer.GetMessage(StringTable.ReadString(70026), btnAddTables.Text)
		btnAutoJoin.Text = Localizer.GetMessage(StringTable.ReadString(70045), btnAutoJoin.Text)
		btnFunctions.Text = Localizer.GetMessage(StringTable.ReadString(70064), btnFunctions.Text)
		btnGenerateSQL.Text = Localizer.GetMessage(StringTable.ReadString(70083), btnGenerateSQL.Text)
		btnSql.Text = Localizer.GetMessage(StringTable.ReadString(70106), btnSql.Text)
		btnValidate.Text = Localizer.GetMessage(StringTable.ReadString(70121), btnValidate.Text)
		btnImportSql.Text = Localizer.GetMessage(StringTable.ReadString(35334), btnImportSql.Text)
		btnFormatSql.Text = Localizer.GetMessage(StringTable.ReadString(70144), btnFormatSql.Text)
		RefreshControlStates()

		btnExecute.Text = Localizer.GetMessage(StringTable.ReadString(70163), btnExecute.Text)
		btnExecute.ToolTipText = Localizer.GetMessage(StringTable.ReadString(70188), StringTable.ReadString(67264))
		btnCancelQuery.Text = Localizer.GetMessage(StringTable.ReadString(70219), btnCancelQuery.Text)
		btnCancelQuery.ToolTipText = Localizer.GetMessage(StringTable.ReadString(70242), btnCancelQuery.ToolTipText)

		btnCopySQL.Text = Localizer.GetMessage(StringTable.ReadString(70271), btnCopySQL.Text)
		btnClear.Text = Localizer.GetMessage(StringTable.ReadString(70286), btnClear.Text)
		btnQuoteOnlySpaces.Text = Localizer.GetMessage(StringTable.ReadString(70303), btnQuoteOnlySpaces.Text)
		btnQuoteOnlySpaces.ToolTipText = Localizer.GetMessage(StringTable.ReadString(70334), btnQuoteOnlySpaces.ToolTipText)
		btnIncludeSchema.Text = Localizer.GetMessage(StringTable.ReadString(70371), btnIncludeSchema.Text)
		btnIncludeSchema.ToolTipText = Localizer.GetMessage(StringTable.ReadString(70398), btnIncludeSchema.ToolTipText)
		lblCommandType.Text = Localizer.GetMessage(StringTable.ReadString(70431), lblCommandType.Text)
		lblTarget.Text = Localizer.GetMessage(StringTable.ReadString(70440), lblTarget.Text)
		' This label is not passed through the localizer.
		lblTop.Text = StringTable.ReadString(66802)
		lblLanguage.Text = Localizer.GetMessage(StringTable.ReadString(70453), lblLanguage.Text)
		' Language entries are relabeled only when both exist.
		If cboLanguage.Items.Count >= 2 Then
			cboLanguage.Items(0) = Localizer.GetMessage(StringTable.ReadString(70484), StringTable.ReadString(67572))
			cboLanguage.Items(1) = Localizer.GetMessage(StringTable.ReadString(70515), StringTable.ReadString(70546))
		End If
		txtTop.ToolTipText = Localizer.GetMessage(StringTable.ReadString(70561), txtTop.ToolTipText)
		cboTarget.ToolTipText = Localizer.GetMessage(StringTable.ReadString(70574), cboTarget.ToolTipText)

		SetColumnHeader(StringTable.ReadString(68007), StringTable.ReadString(70593))
		SetColumnHeader(StringTable.ReadString(68063), StringTable.ReadString(70612))
		SetColumnHeader(StringTable.ReadString(68080), StringTable.ReadString(70631))
		SetColumnHeader(StringTable.ReadString(68136), StringTable.ReadString(70650))
		SetColumnHeader(StringTable.ReadString(68202), StringTable.ReadString(70681))
		SetColumnHeader(StringTable.ReadString(68244), StringTable.ReadString(70708))
		SetColumnHeader(StringTable.ReadString(68298), StringTable.ReadString(70731))
		SetColumnHeader(StringTable.ReadString(68346), StringTable.ReadString(70750))
		SetColumnHeader(StringTable.ReadString(68404), StringTable.ReadString(70773))
		SetColumnHeader(StringTable.ReadString(68454), StringTable.ReadString(70794))
		SetColumnHeader(StringTable.ReadString(68500), StringTable.ReadString(70819))
		SetColumnHeader(StringTable.ReadString(68532), StringTable.ReadString(70836))
		SetColumnHeader(StringTable.ReadString(68578), StringTable.ReadString(70861))

		' Status labels are only relabeled while there is no connection, so live connection
		' details are not overwritten.
		If (_connection Is Nothing) Then
			statusLabel.Text = Localizer.GetMessage(StringTable.ReadString(70884), statusLabel.Text)
		End If
		If (_connection Is Nothing) Then
			statusUserLabel.Text = Localizer.GetMessage(StringTable.ReadString(40842), statusUserLabel.Text)
		End If
		' Setting SelectedIndex raises cboLanguage.SelectedIndexChanged, but OnLanguageChanged
		' then sees the culture already matches and returns, so this cannot recurse.
		cboLanguage.SelectedIndex = If(String.Equals(Localizer.CultureName, StringTable.ReadString(13570), StringComparison.OrdinalIgnoreCase), 1, 0)
		cboCommand.SelectedIndex = commandIndex
		UpdateTitle()
		UpdateCommandControls()
		RefreshControlStates()
	End Sub
	Private Sub OnLanguageChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboLanguage.SelectedIndexChanged
		' Selection changes made before the window handle exists are ignored.
		If Not IsHandleCreated Then
			Return
		End If

		Dim targetLanguage As String = If(cboLanguage.SelectedIndex = 1, StringTable.ReadString(13570), StringTable.ReadString(59150))
		' Returning when the culture already matches stops the reapply loop started by
		' ApplyLocalizedText setting SelectedIndex.
		If String.Equals(Localizer.CultureName, targetLanguage, StringComparison.OrdinalIgnoreCase) Then
			Return
		End If
		' The editor text is tested before the culture switch; only text that matches is
		' regenerated afterwards, and any other SQL in the editor is kept as is.
		Dim matchedLanguageFlag As Boolean = MatchesLanguageFlag(editor.EditorText)
		Localizer.SetCulture(targetLanguage)
		ApplyLocalizedText()
		If matchedLanguageFlag Then
			RefreshSql(True)
		End If
	End Sub
	Private Shared Function MatchesLanguageFlag(ByVal text As String) As Boolean
		' Nothing counts as empty; the text is trimmed and compared case-insensitively against two
		' fixed values.
		Dim normalized As String = If(text, String.Empty).Trim()
		Return String.Equals(normalized, StringTable.ReadString(70909), StringComparison.OrdinalIgnoreCase) _
			OrElse String.Equals(normalized, StringTable.ReadString(70976), StringComparison.OrdinalIgnoreCase)
	End Function

	Private Sub OnFormShown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
		btnQuoteOnlySpaces.Checked = IxviVik.UiSettingsStore.LoadQuoteOnlyWhenContainsSpaces()
		IdentifierQuoter.QuoteOnlyWhenContainsSpaces = btnQuoteOnlySpaces.Checked
		btnIncludeSchema.Checked = IxviVik.UiSettingsStore.LoadIncludeSchemaNames()
		IdentifierQuoter.IncludeSchemaNames = btnIncludeSchema.Checked
		' _layoutRestored works as a once-only guard here: the quote options above are reloaded on
		' every call, but the layout below is restored only on the first.
		If _layoutRestored Then
			Return
		End If
		_layoutRestored = True

		Dim mainWidth As Integer = splitOuter.ClientSize.Width
		' With no width yet the designer layout stays; since the flag is already set, this is not
		' retried.
		If mainWidth <= 0 Then
			Return
		End If

		Dim savedTreeWidth As Int32? = IxviVik.UiSettingsStore.LoadTreePanelWidth()
		' Without a saved width the tree takes 20%, e.g. 1000 px gives 200.
		Dim targetTreeWidth As Integer = If(savedTreeWidth.HasValue, savedTreeWidth.Value, CInt(mainWidth * 0.2))
		' Keeps Panel2MinSize and the splitter itself on the right, e.g. 1000 - 25 - 4 = 971; the
		' outer Max keeps the value at least Panel1MinSize when the window is narrow.
		Dim maxTreeWidth As Integer = Math.Max(splitOuter.Panel1MinSize, mainWidth - splitOuter.Panel2MinSize - splitOuter.SplitterWidth)
		' A saved width from a larger window is clamped so SplitContainer accepts it instead of
		' throwing.
		splitOuter.SplitterDistance = Math.Max(splitOuter.Panel1MinSize, Math.Min(targetTreeWidth, maxTreeWidth))

		Dim mainHeight As Integer = splitMain.ClientSize.Height
		If mainHeight > 0 Then
			Dim savedMainSplit As Int32? = IxviVik.UiSettingsStore.LoadMainSplitterDistance()
			' Default is one third of the height, e.g. 600 px gives 200.
			Dim targetMainSplit As Integer = If(savedMainSplit.HasValue, savedMainSplit.Value, CInt(mainHeight / 3.0))
			splitMain.SplitterDistance = ClampSplitterDistance(splitMain, targetMainSplit)
		End If

		Dim lowerHeight As Integer = splitLower.ClientSize.Height
		If lowerHeight > 0 Then
			Dim savedLowerSplit As Int32? = IxviVik.UiSettingsStore.LoadLowerSplitterDistance()
			' Default is half of the lower area, e.g. 400 px gives 200.
			Dim targetLowerSplit As Integer = If(savedLowerSplit.HasValue, savedLowerSplit.Value, CInt(lowerHeight / 2.0))
			splitLower.SplitterDistance = ClampSplitterDistance(splitLower, targetLowerSplit)
		End If
		LicenseManager.CheckLicense(False)
	End Sub
	Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
		' Each shortcut returns True even when its button is disabled, so the keystroke never
		' reaches the focused control.
		Select Case keyData
			Case Keys.Control Or Keys.N
				If (btnNewSession.Enabled) Then
					btnNewSession_Click(btnNewSession, EventArgs.Empty)
				End If
				Return True
			Case Keys.Control Or Keys.O
				If (btnOpenSession.Enabled) Then
					btnOpenSession_Click(btnOpenSession, EventArgs.Empty)
				End If
				Return True
			Case Keys.Control Or Keys.S
				If (btnSaveSession.Enabled) Then
					btnSaveSession_Click(btnSaveSession, EventArgs.Empty)
				End If
				Return True
		End Select
		Return MyBase.ProcessCmdKey(msg, keyData)
	End Function

	Private Sub OnFormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
		' Closing is cancelled if the user keeps unsaved changes; layout and options are saved
		' only when closing goes ahead.
		If Not ConfirmDiscardChanges() Then
			e.Cancel = True
			Return
		End If
		If _runningQuery IsNot Nothing Then
			_runningQuery.Cancel()
		End If
		' The culture is saved with the layout, so the language is kept between sessions.
		IxviVik.UiSettingsStore.SaveLayout(
			splitOuter.SplitterDistance,
			splitMain.SplitterDistance,
			splitLower.SplitterDistance,
			btnQuoteOnlySpaces.Checked,
			btnIncludeSchema.Checked,
			Localizer.CultureName)
	End Sub
	''' <summary>
	''' The code finds the grid's columns by these names.
	''' </summary>
	Private Sub SetupGrid()
		ColTable.Name = StringTable.ReadString(68007)
		ColField.Name = StringTable.ReadString(68063)
		ColAlias.Name = StringTable.ReadString(68080)
		ColUpdateValue.Name = StringTable.ReadString(68136)
		ColAggregate.Name = StringTable.ReadString(68202)
		ColGroupBy.Name = StringTable.ReadString(68244)
		ColFilter.Name = StringTable.ReadString(68298)
		ColOrFilter.Name = StringTable.ReadString(68346)
		ColHaving.Name = StringTable.ReadString(68404)
		ColOrHaving.Name = StringTable.ReadString(68454)
		ColSort.Name = StringTable.ReadString(68500)
		ColSortOrder.Name = StringTable.ReadString(68532)
		ColVisible.Name = StringTable.ReadString(68578)
	End Sub

	''' <summary>
	''' SELECT is the starting command, and the quoting options follow their toolbar toggles.
	''' </summary>
	Private Sub InitializeOptions()
		cboCommand.SelectedIndex = 0
		IdentifierQuoter.QuoteOnlyWhenContainsSpaces = btnQuoteOnlySpaces.Checked
		IdentifierQuoter.IncludeSchemaNames = btnIncludeSchema.Checked
	End Sub

	''' <summary>
	''' Shows the connection's dialect, host, database and user in the status bar, blank without a
	''' connection, and enables the controls that need a connection only while one is set.
	''' </summary>
	Private Sub UpdateStatus()
		Dim builder As New System.Data.Common.DbConnectionStringBuilder()
		If _connection IsNot Nothing Then
			builder.ConnectionString = _connection.ConnectionString
			statusLabel.Text = _connection.DisplayName & StringTable.ReadString(2105) & DialectNames.GetDialectName(_connection.Dialect)
		End If
		statusHostLabel.Text = DialectCatalog.ReadString(builder, "Data Source", "Server", "Host", "DSN")
		statusDatabaseLabel.Text = DialectCatalog.ReadString(builder, "Initial Catalog", "Database")
		statusUserLabel.Text = DialectCatalog.ReadString(builder, "User Id", "Uid", "Username", "User")
		Dim connected As Boolean = _connection IsNot Nothing
		btnRefreshTree.Enabled = connected
		btnCreate.Enabled = connected
		btnImportData.Enabled = connected
		btnExportData.Enabled = connected
		btnExecuteProfiler.Enabled = connected
	End Sub

	''' <summary>
	''' The tree's menu: add a column to the selected table, put the selected table on the canvas,
	''' and drop the selected table, view or column.
	''' </summary>
	Private Sub BuildContextMenu()
		_contextMenu = New ContextMenuStrip()
		_contextEditTableItem = New ToolStripMenuItem(StringTable.ReadString(53636), Nothing, Sub() _tableDialogs.AddColumn(TryCast(tree.SelectedNode?.Tag, TableInfo)))
		_contextAddToDiagramItem = New ToolStripMenuItem(StringTable.ReadString(38015), Nothing, Sub() diagram_TableDropped(TryCast(tree.SelectedNode?.Tag, TableInfo), New Point(30, 30)))
		_contextDeleteItem = New ToolStripMenuItem(StringTable.ReadString(69618), Nothing, AddressOf DeleteSelectedItem)
		_contextMenu.Items.AddRange(New ToolStripItem() {_contextEditTableItem, _contextAddToDiagramItem, _contextDeleteItem})
		tree.ContextMenuStrip = _contextMenu
	End Sub

	Private Sub OnTreeNodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles tree.NodeMouseClick
		' A right click selects the node first, so the menu acts on the node under the mouse.
		If e.Button = MouseButtons.Right Then tree.SelectedNode = e.Node
	End Sub

	Private Shared Function ClampSplitterDistance(ByVal split As SplitContainer, ByVal distance As Integer) As Integer
		' The same limits as the tree width: at least Panel1MinSize, and room for Panel2MinSize and
		' the splitter itself.
		Dim size As Integer = If(split.Orientation = Orientation.Horizontal, split.ClientSize.Height, split.ClientSize.Width)
		Return Math.Max(split.Panel1MinSize, Math.Min(distance, size - split.Panel2MinSize - split.SplitterWidth))
	End Function

	Private Sub btnConnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnConnect.Click
		Using dialog As New ConnectionEditorForm(_connection)
			If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
			_connection = dialog.ConnectionInfo
		End Using
		' A history that cannot be written is reported, and the connection still goes ahead.
		Try
			ConnectionHistory.SaveConnection(_connection)
		Catch ex As Exception
			IxviVik.SharedTaskDialog.MsgOk(ex.Message, IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Localizer.GetMessage(StringTable.ReadString(69041), StringTable.ReadString(69078)), Me)
		End Try
		ConnectToDatabase()
		UpdateStatus()
		RefreshControlStates()
		RefreshSql(True)
	End Sub

	Private Sub OnQuoteOptionToggled(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnQuoteOnlySpaces.CheckedChanged, btnIncludeSchema.CheckedChanged
		IdentifierQuoter.QuoteOnlyWhenContainsSpaces = btnQuoteOnlySpaces.Checked
		IdentifierQuoter.IncludeSchemaNames = btnIncludeSchema.Checked
		RefreshSql()
	End Sub
End Class
