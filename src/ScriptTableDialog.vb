Imports System.Globalization
Imports IxviVik

''' <summary>
''' Modal dialog that adds one column to _table over the _connection with a single ALTER
''' TABLE. DialogResult becomes OK only after the command has run without an exception.
''' </summary>
Friend NotInheritable Class ScriptTableDialog

    Private ReadOnly _connection As ConnectionInfo
    Private ReadOnly _table As TableInfo
    Private _typeHintCardVisible As Boolean

    Public Sub New(ByVal connection As ConnectionInfo, ByVal table As TableInfo)
        Me._connection = connection
        Me._table = table

        Me.Text = Localizer.GetString("addColumnDialog.title", "Add column")
        Me.Width = 560
        Me.Height = 270
        Me.FormBorderStyle = FormBorderStyle.Fixed3D
        Me.ShowIcon = False
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent

        Dim nameLabel As New Label() With {.Left = 12, .Top = 18, .Width = 125, .Text = Localizer.GetString(StringTable.ReadString(57448), StringTable.ReadString(57459))}
        Dim tableBox As New TextBox() With {.Left = 145, .Top = 14, .Width = 380, .ReadOnly = True, .Text = Me._table.QualifiedName}
        Dim colNameLabel As New Label() With {.Left = 12, .Top = 55, .Width = 125, .Text = Localizer.GetString("addColumnDialog.prompt.columnName", "Column name:")}
        Me._nameTextBox.SetBounds(145, 51, 380, 24)

        Dim dataTypeLabel As New Label() With {.Left = 12, .Top = 92, .Width = 125, .Text = Localizer.GetString("addColumnDialog.prompt.dataType", "Data type:")}
        Me._typeComboBox.SetBounds(145, 88, 380, 24)
        ' DropDown style lets the user type a type that is not in the list, such as one with a
        ' length. The hint and the SQL both use the typed text.
        Me._typeComboBox.DropDownStyle = ComboBoxStyle.DropDown
        Me._typeComboBox.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        Me._typeComboBox.AutoCompleteSource = AutoCompleteSource.ListItems
        ' The list depends on the dialect. An unlisted dialect yields an empty list, so the
        ' user must type the type.
        For Each dataType As String In GetSupportedDataTypes(Me._connection.Dialect)
            Me._typeComboBox.Items.Add(dataType)
        Next
        ' Guard needed because setting SelectedIndex to 0 on an empty list throws
        ' ArgumentOutOfRangeException.
        If Me._typeComboBox.Items.Count > 0 Then
            Me._typeComboBox.SelectedIndex = 0
        End If

        Me._notNullCheckBox.SetBounds(145, 124, 220, 24)
        Me._notNullCheckBox.Text = Localizer.GetString("addColumnDialog.option.notNull", "Not null")
        Me._notNullCheckBox.Checked = True
        Me._typeHintLabel.SetBounds(12, 154, 513, 24)
        Me._typeHintLabel.AutoEllipsis = True

        Dim okButton As New Button() With {.Left = 337, .Top = 188, .Width = 90, .Text = Localizer.GetString("common.button.ok", "OK")}
        Dim cancelButton As New Button() With {.Left = 435, .Top = 188, .Width = 90, .Text = Localizer.GetString("common.button.cancel", "Cancel"), .DialogResult = DialogResult.Cancel}

        AddHandler okButton.Click, AddressOf OkButtonOnClick
        ' These handlers are attached after SelectedIndex is set above, so that first
        ' selection raised no hint update. The call at the end of the constructor covers it.
        AddHandler Me._typeComboBox.TextChanged, AddressOf TypeComboBoxOnTextChanged
        AddHandler Me._nameTextBox.TextChanged, AddressOf TypeComboBoxOnTextChanged

        Me.Controls.AddRange(New Control() {nameLabel, tableBox, colNameLabel, Me._nameTextBox, dataTypeLabel, Me._typeComboBox, Me._notNullCheckBox, Me._typeHintLabel, okButton, cancelButton})
        ' Enter runs OkButtonOnClick. The OK button has no DialogResult of its own, so the
        ' form stays open until the handler sets one. Cancel closes it without any handler.
        Me.AcceptButton = okButton
        Me.CancelButton = cancelButton
        UpdateTypeHint()
    End Sub

    Private Sub TypeComboBoxOnTextChanged(ByVal sender As Object, ByVal e As EventArgs)
        UpdateTypeHint()
    End Sub

    Private Sub UpdateTypeHint()
        ' An empty or blank type shows a fixed placeholder instead of a suggestion.
        Dim selectedType As String = Me._typeComboBox.Text.Trim()
        Dim typeLabel As String = Localizer.GetString("addColumnDialog.typeHint.prefix", StringTable.ReadString(55197))
        If selectedType.Length = 0 Then
            Me._typeHintLabel.Text = typeLabel & StringTable.ReadString(55216)
            Return
        End If

        Me._typeHintLabel.Text = typeLabel & " " & selectedType & " - " & GetDataTypeSuggestion(selectedType)
    End Sub

    Private Sub OkButtonOnClick(ByVal sender As Object, ByVal e As EventArgs)
        ' Checks run in this order: blank input, the forbidden token in the type, then a
        ' duplicate name. Each failure, and any exception from executing the command, lands in
        ' the Catch below. It is shown as a message and the dialog stays open for correction.
        Try
            Dim columnName As String = Me._nameTextBox.Text.Trim()
            Dim dataType As String = Me._typeComboBox.Text.Trim()
            If columnName.Length = 0 OrElse dataType.Length = 0 Then
                Throw New InvalidOperationException(Localizer.GetString("addColumnDialog.error.nameEmpty", "Column name cannot be empty."))
            End If

            ' Rejects a type text that contains this token anywhere, ignoring case.
            If dataType.IndexOf(StringTable.ReadString(56349), StringComparison.OrdinalIgnoreCase) >= 0 Then
                Throw New InvalidOperationException(String.Format(CultureInfo.CurrentCulture, Localizer.GetString(StringTable.ReadString(56362), StringTable.ReadString(56403)), columnName))
            End If

            ' Duplicate check runs against the cached column list, ordinal and
            ' case-insensitive. "ID" clashes with "Id". It is only as current as the TableInfo
            ' passed in.
            If Me._table.Columns.Any(Function(c) String.Equals(c.Name, columnName, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException(String.Format(CultureInfo.CurrentCulture, Localizer.GetString("addColumnDialog.error.duplicateFormat", "Column '{0}' already exists."), columnName))
            End If

            ' Adds the schema only when SchemaName is non-blank, and quotes each part
            ' separately. Schema "dbo" with table "Orders" gives quoted(dbo) & "." &
            ' quoted(Orders).
            Dim tableNameQuoted As String = If(String.IsNullOrWhiteSpace(Me._table.SchemaName), DatabaseHelper.QuoteIdentifier(Me._connection.Dialect, Me._table.Name), DatabaseHelper.QuoteIdentifier(Me._connection.Dialect, Me._table.SchemaName) & "." & DatabaseHelper.QuoteIdentifier(Me._connection.Dialect, Me._table.Name))
            ' Nothing else inserts spaces around this clause, so the clause string must supply
            ' its own.
            Dim addClause As String = If(Me._connection.Dialect = DatabaseDialect.MicrosoftAccess, StringTable.ReadString(57269), StringTable.ReadString(57258))
            ' The column name is quoted for the dialect. The data type is appended exactly as
            ' typed, after trimming.
            Dim sql As String = "ALTER TABLE " & tableNameQuoted & addClause & DatabaseHelper.QuoteIdentifier(Me._connection.Dialect, columnName) & " " & dataType
            ' For Access no nullability clause is appended, so the checkbox only changes the
            ' SQL for other dialects.
            If Me._connection.Dialect <> DatabaseDialect.MicrosoftAccess Then
                sql &= If(Me._notNullCheckBox.Checked, " NOT NULL", StringTable.ReadString(48152))
            End If

            DatabaseHelper.ExecuteCommand(Me._connection, sql)
            SharedTaskDialog.MsgOk(Localizer.GetString("addColumnDialog.success.changeAppliedFormat", "Change applied to file:"), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Me.Text, Me)
            ' Setting DialogResult on a modal form closes it. This is reached only after the
            ' command and the success message.
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.GetString("addColumnDialog.error.caption", StringTable.ReadString(57405)), Me)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new array on each call, or an empty one for an unlisted dialect.
    ''' </summary>
    Private Shared Function GetSupportedDataTypes(ByVal dialect As DatabaseDialect) As String()
        Select Case dialect
            Case DatabaseDialect.MicrosoftAccess
                Return New String() {StringTable.ReadString(48905), StringTable.ReadString(48868), StringTable.ReadString(12445), StringTable.ReadString(48760), StringTable.ReadString(54769), StringTable.ReadString(54780), StringTable.ReadString(54791), StringTable.ReadString(54812), StringTable.ReadString(54821), StringTable.ReadString(30317)}
            Case DatabaseDialect.SqlServer
                Return New String() {StringTable.ReadString(48898), StringTable.ReadString(48868), StringTable.ReadString(27576), StringTable.ReadString(48885), StringTable.ReadString(48905), StringTable.ReadString(54769), StringTable.ReadString(54780), StringTable.ReadString(54840), StringTable.ReadString(48620), StringTable.ReadString(54869), StringTable.ReadString(54880)}
            Case DatabaseDialect.MySql
                Return New String() {StringTable.ReadString(54907), StringTable.ReadString(48868), StringTable.ReadString(27576), StringTable.ReadString(48885), StringTable.ReadString(54769), StringTable.ReadString(48775), StringTable.ReadString(54916), StringTable.ReadString(54943), StringTable.ReadString(54970), StringTable.ReadString(54991), StringTable.ReadString(30317)}
            Case DatabaseDialect.PostgreSql
                Return New String() {StringTable.ReadString(2982), StringTable.ReadString(3185), StringTable.ReadString(3194), StringTable.ReadString(3216), StringTable.ReadString(3244), StringTable.ReadString(3290), StringTable.ReadString(55012), StringTable.ReadString(55039), StringTable.ReadString(2253), StringTable.ReadString(3500), StringTable.ReadString(2421)}
            Case DatabaseDialect.SQLite
                Return New String() {StringTable.ReadString(55066), StringTable.ReadString(48868), StringTable.ReadString(27576), StringTable.ReadString(12445), StringTable.ReadString(55081), StringTable.ReadString(48775), StringTable.ReadString(55094), StringTable.ReadString(54943), StringTable.ReadString(48620), StringTable.ReadString(54869), StringTable.ReadString(30317)}
            Case Else
                Return New String() {}
        End Select
    End Function

    Private Function GetDataTypeSuggestion(ByVal dataType As String) As String
        ' Normalizes before matching. "nvarchar (100)" becomes "NVARCHAR": trimmed,
        ' upper-cased with the invariant culture, and cut at the first "(".
        Dim normalized As String = dataType.Trim().ToUpperInvariant()
        Dim openParenIndex As Integer = normalized.IndexOf("("c)
        If openParenIndex >= 0 Then
            normalized = normalized.Substring(0, openParenIndex).Trim()
        End If

        ' Checked before the Select because the same entry also appears in a later Case. For
        ' Access it must get this hint instead of that Case's one.
        If Me._connection.Dialect = DatabaseDialect.MicrosoftAccess AndAlso normalized = StringTable.ReadString(48905) Then
            Return StringTable.ReadString(55232)
        End If

        Select Case normalized
            Case StringTable.ReadString(48898), StringTable.ReadString(54907), StringTable.ReadString(55066)
                Return StringTable.ReadString(55232)
            Case StringTable.ReadString(55281)
                Return StringTable.ReadString(55627)
            Case StringTable.ReadString(48868), StringTable.ReadString(55296)
                Return StringTable.ReadString(55670)
            Case StringTable.ReadString(27576), StringTable.ReadString(12445), StringTable.ReadString(55305), StringTable.ReadString(48629), StringTable.ReadString(55314)
                Return StringTable.ReadString(55717)
            Case StringTable.ReadString(48885), StringTable.ReadString(55341)
                Return StringTable.ReadString(55764)
            Case StringTable.ReadString(48905), StringTable.ReadString(55081), StringTable.ReadString(48788)
                Return StringTable.ReadString(55807)
            Case StringTable.ReadString(54769), StringTable.ReadString(48775), StringTable.ReadString(55350), StringTable.ReadString(55383)
                Return StringTable.ReadString(55856)
            Case StringTable.ReadString(48760), StringTable.ReadString(48605), StringTable.ReadString(54780), StringTable.ReadString(55396), StringTable.ReadString(55417)
                Return StringTable.ReadString(55907)
            Case StringTable.ReadString(27129), StringTable.ReadString(30317), StringTable.ReadString(55434), StringTable.ReadString(54880), StringTable.ReadString(48914)
                Return StringTable.ReadString(55962)
            Case StringTable.ReadString(55453), StringTable.ReadString(55462), StringTable.ReadString(55473), StringTable.ReadString(55488), StringTable.ReadString(48620), StringTable.ReadString(55505), StringTable.ReadString(54812), StringTable.ReadString(48644), StringTable.ReadString(54970), StringTable.ReadString(55516)
                Return StringTable.ReadString(56013)
            Case StringTable.ReadString(55525), StringTable.ReadString(55538), StringTable.ReadString(54869), StringTable.ReadString(54821), StringTable.ReadString(48596), StringTable.ReadString(54991), StringTable.ReadString(55557), StringTable.ReadString(55574)
                Return StringTable.ReadString(56064)
            Case StringTable.ReadString(55585), StringTable.ReadString(55618)
                Return StringTable.ReadString(56115)
            ' Any type not matched above gets a generic hint rather than an empty label.
            Case Else
                Return StringTable.ReadString(56158)
        End Select
    End Function
End Class
