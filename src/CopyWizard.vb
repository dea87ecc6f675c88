Imports IxviVik

Partial Friend NotInheritable Class CopyWizard

    Private _copyCompleted As Boolean
    Private ReadOnly _state As SwitchState
    Private ReadOnly _initialConnection As ConnectionInfo
    Private _sourceConnection As ConnectionInfo
    Private _targetConnection As ConnectionInfo

    Public Sub New(connection As ConnectionInfo, state As SwitchState)

        _initialConnection = connection
        _state = state
        ' When _state is Off the passed connection becomes the target and the source starts empty.
        ' Otherwise it becomes the source and its tables load at once.
        If _state = SwitchState.Off Then
            _targetConnection = _initialConnection
        Else
            _sourceConnection = _initialConnection
        End If

        BuildLayout()
        UpdateConnectionLabels()
        If _sourceConnection IsNot Nothing Then LoadTables()
    End Sub

    ''' <summary>
    ''' This stays readable after the dialog closes, so callers can act on an attempted copy
    ''' whatever DialogResult was returned.
    ''' </summary>
    Public ReadOnly Property CopyCompleted As Boolean
        Get
            Return _copyCompleted
        End Get
    End Property


    Private Sub BuildLayout()
        Me.Text = If(_state <> SwitchState.Off, Localizer.Translate(StringTable.ReadString(49830), StringTable.ReadString(49881)), Localizer.Translate(StringTable.ReadString(49912), StringTable.ReadString(49963)))
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MinimumSize = New Size(720, 520)
        Me.ClientSize = New Size(760, 560)
        Me.MaximizeBox = True
        Me.MinimizeBox = False
        Me.Font = New Font(StringTable.ReadString(671), 9.0F)
        Me.ShowIcon = False

        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(12), .ColumnCount = 3, .RowCount = 8}
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 155.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 42.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        ' This percentage row is the only one that grows, so the table list absorbs any extra
        ' height when resizing.
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 52.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 46.0F))

        txtSource.ReadOnly = True
        txtSource.Dock = DockStyle.Fill
        txtTarget.ReadOnly = True
        txtTarget.Dock = DockStyle.Fill

        btnBrowseSource.Text = StringTable.ReadString(37886)
        btnBrowseSource.Dock = DockStyle.Fill
        btnBrowseTarget.Text = StringTable.ReadString(37886)
        btnBrowseTarget.Dock = DockStyle.Fill

        lstTables.Dock = DockStyle.Fill
        lstTables.CheckOnClick = True
        lstTables.IntegralHeight = False
        lstTables.HorizontalScrollbar = True

        btnSelectAll.Text = Localizer.Translate(StringTable.ReadString(49994), StringTable.ReadString(50029))
        btnSelectAll.AutoSize = True
        btnSelectNone.Text = Localizer.Translate(StringTable.ReadString(50060), StringTable.ReadString(50093))
        btnSelectNone.AutoSize = True

        rbAppend.Text = Localizer.Translate(StringTable.ReadString(50128), StringTable.ReadString(50165))
        ' Append is the default, so replacing data always takes a deliberate choice.
        rbAppend.Checked = True
        rbAppend.AutoSize = True
        rbReplace.Text = Localizer.Translate(StringTable.ReadString(50220), StringTable.ReadString(50259))
        rbReplace.AutoSize = True

        btnCopy.Text = If(_state = SwitchState.Off, Localizer.Translate(StringTable.ReadString(50380), StringTable.ReadString(50421)), Localizer.Translate(StringTable.ReadString(50324), StringTable.ReadString(50365)))
        btnCopy.Width = 100
        btnCancel.Text = Localizer.Translate(StringTable.ReadString(35424), StringTable.ReadString(35258))
        btnCancel.Width = 100
        ' Clicking Cancel closes the dialog with DialogResult.Cancel, and Escape does the same
        ' through CancelButton.
        btnCancel.DialogResult = DialogResult.Cancel
        lblStatus.AutoEllipsis = True
        lblStatus.Dock = DockStyle.Fill
        lblStatus.TextAlign = ContentAlignment.MiddleLeft
        ' The bar docks to the bottom, and the label fills the space above it.
        prgProgress.Dock = DockStyle.Bottom
        prgProgress.Height = 18

        layout.Controls.Add(New Label With {.Text = Localizer.Translate(StringTable.ReadString(50436), StringTable.ReadString(50481)), .TextAlign = ContentAlignment.MiddleLeft, .Dock = DockStyle.Fill}, 0, 0)
        layout.Controls.Add(txtSource, 1, 0)
        layout.Controls.Add(btnBrowseSource, 2, 0)
        layout.Controls.Add(New Label With {.Text = Localizer.Translate(StringTable.ReadString(50518), StringTable.ReadString(50573)), .TextAlign = ContentAlignment.MiddleLeft, .Dock = DockStyle.Fill}, 0, 1)
        layout.Controls.Add(txtTarget, 1, 1)
        layout.Controls.Add(btnBrowseTarget, 2, 1)
        layout.Controls.Add(New Label With {.Text = Localizer.Translate(StringTable.ReadString(50618), StringTable.ReadString(50659)), .TextAlign = ContentAlignment.TopLeft, .Dock = DockStyle.Fill, .Padding = New Padding(0, 5, 0, 0)}, 0, 2)
        layout.Controls.Add(lstTables, 1, 2)
        ' The list spans the last two columns, so it runs under the browse buttons.
        layout.SetColumnSpan(lstTables, 2)

        Dim selectionPanel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
        selectionPanel.Controls.Add(btnSelectAll)
        selectionPanel.Controls.Add(btnSelectNone)
        layout.Controls.Add(selectionPanel, 1, 3)
        layout.SetColumnSpan(selectionPanel, 2)

        layout.Controls.Add(New Label With {.Text = Localizer.Translate(StringTable.ReadString(50694), StringTable.ReadString(50727)), .TextAlign = ContentAlignment.MiddleLeft, .Dock = DockStyle.Fill}, 0, 4)
        layout.Controls.Add(rbAppend, 1, 4)
        layout.SetColumnSpan(rbAppend, 2)
        layout.Controls.Add(rbReplace, 1, 5)
        layout.SetColumnSpan(rbReplace, 2)

        Dim statusPanel As New Panel With {.Dock = DockStyle.Fill}
        statusPanel.Controls.Add(lblStatus)
        statusPanel.Controls.Add(prgProgress)
        layout.Controls.Add(statusPanel, 0, 6)
        layout.SetColumnSpan(statusPanel, 3)

        Dim buttonPanel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.RightToLeft, .Dock = DockStyle.Fill}
        buttonPanel.Controls.Add(btnCancel)
        buttonPanel.Controls.Add(btnCopy)
        layout.Controls.Add(buttonPanel, 0, 7)
        layout.SetColumnSpan(buttonPanel, 3)

        Me.Controls.Add(layout)
        ' Enter starts the copy through AcceptButton.
        Me.AcceptButton = btnCopy
        Me.CancelButton = btnCancel

        AddHandler btnBrowseSource.Click, AddressOf BrowseSource_Click
        AddHandler btnBrowseTarget.Click, AddressOf BrowseTarget_Click
        AddHandler btnSelectAll.Click, AddressOf SelectAll_Click
        AddHandler btnSelectNone.Click, AddressOf SelectNone_Click
        AddHandler btnCopy.Click, AddressOf Copy_Click

        ' Only one browse button is enabled, chosen by _state. SetBusy repeats the same test, so
        ' ending a copy never unlocks the fixed side.
        btnBrowseSource.Enabled = (_state = SwitchState.Off)
        btnBrowseTarget.Enabled = (_state = SwitchState.On)
    End Sub


    Private Sub BrowseSource_Click(sender As Object, e As EventArgs)

        Using dlg = New ConnectionEditorForm(_sourceConnection)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            _sourceConnection = dlg.ConnectionInfo
            ' The chosen connection is saved to history before the tables load, so it is kept even
            ' if loading then fails.
            SaveToHistory(_sourceConnection)

            UpdateConnectionLabels()
            ' A new source rebuilds the list, so all earlier ticks are lost.
            LoadTables()
        End Using
    End Sub

    ''' <summary>
    ''' A history that cannot be read or written is reported, and the wizard goes on.
    ''' </summary>
    Private Sub SaveToHistory(connection As ConnectionInfo)
        Try
            ConnectionHistory.SaveConnection(connection)
        Catch ex As Exception
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Text, Me)
        End Try
    End Sub

    Private Sub BrowseTarget_Click(sender As Object, e As EventArgs)

        Using dlg = New ConnectionEditorForm(_targetConnection)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            _targetConnection = dlg.ConnectionInfo
            SaveToHistory(_targetConnection)
            ' Changing the target does not reload the list, so ticked tables are kept.
            UpdateConnectionLabels()
        End Using
    End Sub


    Private Sub LoadTables()
        ' The list is cleared first, so a missing source leaves it empty. A failure partway
        ' through leaves the names read so far.
        lstTables.Items.Clear()
        If _sourceConnection Is Nothing Then Return
        Try
            Cursor = Cursors.WaitCursor
            For Each tableName In DataTransfer.GetTableNames(_sourceConnection)
                lstTables.Items.Add(tableName, False)
            Next
            lblStatus.Text = String.Format(System.Globalization.CultureInfo.CurrentCulture, Localizer.Translate(StringTable.ReadString(50756), StringTable.ReadString(50803)), lstTables.Items.Count)
        Catch ex As Exception
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Translate(StringTable.ReadString(50852), StringTable.ReadString(50899)), Me)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub SelectAll_Click(sender As Object, e As EventArgs)

        For index = 0 To lstTables.Items.Count - 1
            lstTables.SetItemChecked(index, True)
        Next
    End Sub

    Private Sub SelectNone_Click(sender As Object, e As EventArgs)

        For index = 0 To lstTables.Items.Count - 1
            lstTables.SetItemChecked(index, False)
        Next
    End Sub


    Private Function GetCheckedTables() As List(Of String)
        Dim result As New List(Of String)
        For Each item In lstTables.CheckedItems
            Dim name = Convert.ToString(item, System.Globalization.CultureInfo.CurrentCulture)
            ' Blank names are skipped. Duplicate names are still copied once each.
            If Not String.IsNullOrWhiteSpace(name) Then result.Add(name)
        Next
        Return result
    End Function


    Private Sub Copy_Click(sender As Object, e As EventArgs)

        ' Both ends must be set before anything else is checked.
        If _sourceConnection Is Nothing OrElse _targetConnection Is Nothing Then
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(50944), StringTable.ReadString(50999)), SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Text, Me)
            Return
        End If

        Dim tables = GetCheckedTables()
        If tables.Count = 0 Then
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(51129), StringTable.ReadString(51188)), SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Text, Me)
            Return
        End If

        If rbReplace.Checked Then
            ' Replace needs an explicit Yes. The default answer is No, and any other reply cancels
            ' before anything is touched.
            If SharedTaskDialog.MsgYesNo(Localizer.Translate(StringTable.ReadString(51279), StringTable.ReadString(51340)), SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseNo, Text, SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Me) <> SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes Then Return
        End If

        ' Append is passed as AccessMode.ReadOnly and replace as AccessMode.ReadWrite.
        Dim mode = If(rbReplace.Checked, AccessMode.ReadWrite, AccessMode.ReadOnly)
        Dim rowsCopied As Integer = 0
        Dim tablesCreated As Integer = 0
        Dim indexesCreated As Integer = 0
        Dim processed As Integer = 0
        Dim errors As New List(Of String)
        Try
            ' This disables every control, including Cancel, so the DoEvents calls below cannot
            ' start a second copy or change the selection mid-run.
            SetBusy(True)
            prgProgress.Minimum = 0
            ' Tables holds at least one name here, so Maximum is never 0.
            prgProgress.Maximum = tables.Count
            prgProgress.Value = 0

            For Each tableName In tables
                ' The arguments are the 1-based position, the total and the name. For example, the
                ' third of five tables passes 3, 5 and its name.
                lblStatus.Text = String.Format(System.Globalization.CultureInfo.CurrentCulture, Localizer.Translate(StringTable.ReadString(51556), StringTable.ReadString(51603)), processed + 1, tables.Count, tableName)
                ' The copy runs on the UI thread, so the label is repainted and messages pumped by
                ' hand. Without this the window looks frozen until the copy ends.
                lblStatus.Refresh()
                Application.DoEvents()

                Try
                    Dim result = DataTransfer.CopyTable(_sourceConnection, _targetConnection, tableName, tableName, mode, Sub(progress As Integer, status As String)
                                                                                                                             lblStatus.Text = tableName & StringTable.ReadString(2105) & status
                                                                                                                             lblStatus.Refresh()
                                                                                                                             Application.DoEvents()
                                                                                                                         End Sub)
                    rowsCopied += result.RowsCopied
                    If result.TableCreated Then tablesCreated += 1
                    indexesCreated += result.IndexesCreated
                Catch ex As Exception
                    errors.Add(tableName & StringTable.ReadString(2182) & ex.Message)
                End Try
                ' Failed tables count as processed too, so the bar always reaches its maximum.
                processed += 1
                ' Math.Min keeps Value within Maximum, because a ProgressBar throws if Value goes
                ' past it.
                prgProgress.Value = Math.Min(processed, prgProgress.Maximum)
                Application.DoEvents()
            Next

            ' This is true whenever the loop ran, even if every table failed, so callers learn
            ' that the target may have changed. It cannot be false here, because an empty
            ' selection returned earlier.
            _copyCompleted = processed > 0
            Dim summary = Localizer.Translate(StringTable.ReadString(51678), StringTable.ReadString(51713)) & Environment.NewLine & Localizer.Translate(StringTable.ReadString(51758), StringTable.ReadString(51805)) & StringTable.ReadString(31068) & processed.ToString(System.Globalization.CultureInfo.CurrentCulture) & Environment.NewLine & Localizer.Translate(StringTable.ReadString(51842), StringTable.ReadString(51879)) & StringTable.ReadString(31068) & rowsCopied.ToString(System.Globalization.CultureInfo.CurrentCulture) & Environment.NewLine & Localizer.Translate(StringTable.ReadString(51908), StringTable.ReadString(51951)) & StringTable.ReadString(31068) & tablesCreated.ToString(System.Globalization.CultureInfo.CurrentCulture) & Environment.NewLine & Localizer.Translate(StringTable.ReadString(51982), StringTable.ReadString(52027)) & StringTable.ReadString(31068) & indexesCreated.ToString(System.Globalization.CultureInfo.CurrentCulture)
            ' With errors the dialog stays open, keeping the selection so the user can retry. Only
            ' an error-free run closes with OK.
            If errors.Count > 0 Then
                summary &= Environment.NewLine & Environment.NewLine & Localizer.Translate(StringTable.ReadString(52056), StringTable.ReadString(52105)) & StringTable.ReadString(31068) & errors.Count.ToString(System.Globalization.CultureInfo.CurrentCulture) & Environment.NewLine & String.Join(Environment.NewLine, errors.ToArray())
                SharedTaskDialog.MsgOk(summary, SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Localizer.Translate(StringTable.ReadString(52144), StringTable.ReadString(52199)), Me)
            Else
                SharedTaskDialog.MsgOk(summary, SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Text, Me)
                Me.DialogResult = DialogResult.OK
                Me.Close()
            End If
        Finally
            ' This runs even after Close, restoring the cursor and controls on every path,
            ' including an exception.
            SetBusy(False)
        End Try

    End Sub


    Private Sub SetBusy(busy As Boolean)
        Me.Cursor = If(busy, Cursors.WaitCursor, Cursors.Default)
        btnCopy.Enabled = Not busy
        btnCancel.Enabled = Not busy
        btnSelectAll.Enabled = Not busy
        btnSelectNone.Enabled = Not busy
        lstTables.Enabled = Not busy
        rbAppend.Enabled = Not busy
        rbReplace.Enabled = Not busy
        btnBrowseSource.Enabled = Not busy AndAlso _state = SwitchState.Off
        btnBrowseTarget.Enabled = Not busy AndAlso _state = SwitchState.On
        ' This text shows only until the loop writes the first per-table status.
        If busy Then lblStatus.Text = Localizer.Translate(StringTable.ReadString(52264), StringTable.ReadString(52301))
        Me.Refresh()
    End Sub

    Private Sub UpdateConnectionLabels()
        txtSource.Text = DescribeConnection(_sourceConnection)
        txtTarget.Text = DescribeConnection(_targetConnection)
    End Sub

    Private Shared Function DescribeConnection(info As ConnectionInfo) As String
        ' Without a display name the dialect name is shown twice, once as the label and once after
        ' the separator. A missing connection shows the translated placeholder.
        Return If(info Is Nothing, Localizer.Translate(StringTable.ReadString(52352), StringTable.ReadString(52401)), If(String.IsNullOrWhiteSpace(info.DisplayName), DialectNames.GetDialectName(info.Dialect), info.DisplayName) & StringTable.ReadString(2105) & DialectNames.GetDialectName(info.Dialect))
    End Function

End Class
