Imports IxviVik

''' <summary>
''' Dialog that wraps a user-typed query in a view statement and runs it on the given connection.
''' </summary>
Friend NotInheritable Class ScriptEditorForm

    Private ReadOnly _connection As ConnectionInfo

    Public Sub New(connection As ConnectionInfo)
        ' Rejected here rather than failing later on the first OK click.
        If connection Is Nothing Then
            Throw New ArgumentNullException(StringTable.ReadString(58578))
        End If
        _connection = connection
        Text = Localizer.Translate(StringTable.ReadString(58607), StringTable.ReadString(58628))
        StartPosition = FormStartPosition.CenterParent
        Width = 760
        Height = 560
        MinimumSize = New Size(620, 430)
        FormBorderStyle = FormBorderStyle.Fixed3D
        ShowIcon = False
        MinimizeBox = False
        MaximizeBox = False

        Dim viewNameLabel As New Label() With {
            .AutoSize = True,
            .Left = 12,
            .Top = 16,
            .Text = Localizer.Translate(StringTable.ReadString(58655), StringTable.ReadString(58672))
        }
        viewNameTextBox.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        ' Width is derived from the client area after sizing, giving a 12 px margin on each side.
        viewNameTextBox.SetBounds(12, 38, ClientSize.Width - 24, 24)

        Dim sqlLabel As New Label() With {
            .AutoSize = True,
            .Left = 12,
            .Top = 76,
            .Text = Localizer.Translate(StringTable.ReadString(58693), StringTable.ReadString(58716))
        }
        sqlTextBox.AcceptsReturn = True
        sqlTextBox.AcceptsTab = True
        sqlTextBox.Multiline = True
        sqlTextBox.ScrollBars = ScrollBars.Both
        sqlTextBox.WordWrap = False
        sqlTextBox.Font = New Font(StringTable.ReadString(34988), 10)
        sqlTextBox.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        ' Top 98 plus height ClientSize.Height - 154 ends 56 px above the bottom; the buttons
        ' start 44 px up, leaving a 12 px gap.
        sqlTextBox.SetBounds(12, 98, ClientSize.Width - 24, ClientSize.Height - 154)

        okDialogButton.Text = Localizer.Translate(StringTable.ReadString(54392), StringTable.ReadString(54760))
        okDialogButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        ' With 88 px width, OK ends at ClientSize.Width - 108 and Cancel at ClientSize.Width - 14,
        ' 6 px apart.
        okDialogButton.SetBounds(ClientSize.Width - 196, ClientSize.Height - 44, 88, 28)
        AddHandler okDialogButton.Click, AddressOf OkDialogButton_Click

        cancelDialogButton.Text = Localizer.Translate(StringTable.ReadString(35424), StringTable.ReadString(35258))
        cancelDialogButton.DialogResult = DialogResult.Cancel
        cancelDialogButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        cancelDialogButton.SetBounds(ClientSize.Width - 102, ClientSize.Height - 44, 88, 28)

        Controls.AddRange(New Control() {viewNameLabel, viewNameTextBox, sqlLabel, sqlTextBox, okDialogButton, cancelDialogButton})
        AcceptButton = okDialogButton
        CancelButton = cancelDialogButton
    End Sub

    Private Sub OkDialogButton_Click(sender As Object, e As EventArgs)
        Try
            Dim viewName = viewNameTextBox.Text.Trim()
            ' Stripped before the empty check, so text made only of trailing markers counts as
            ' empty.
            Dim query = StripTrailingSemicolons(sqlTextBox.Text)

            ' Checks run in this order and only the first failure is reported.
            If viewName.Length = 0 Then
                Throw New InvalidOperationException(Localizer.Translate(StringTable.ReadString(57934), StringTable.ReadString(57967)))
            End If

            If query.Length = 0 Then
                Throw New InvalidOperationException(Localizer.Translate(StringTable.ReadString(58026), StringTable.ReadString(58057)))
            End If

            If Not IsSelectQuery(query) Then
                Throw New InvalidOperationException(Localizer.Translate(StringTable.ReadString(58130), StringTable.ReadString(58169)))
            End If

            Dim sql = BuildCreateViewSql(_connection.Dialect, viewName, query)
            DatabaseHelper.ExecuteCommand(_connection, sql)
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(58294), StringTable.ReadString(58317)), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Text, Me)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Translate(StringTable.ReadString(58372), StringTable.ReadString(58403)), Me)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing becomes empty. Each pass drops one trailing character and trims, so repeated markers
    ''' separated by whitespace are all removed.
    ''' </summary>
    Private Shared Function StripTrailingSemicolons(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Dim result = value.Trim()
        While result.EndsWith(StringTable.ReadString(42425), StringComparison.Ordinal)
            result = result.Substring(0, result.Length - 1).TrimEnd()
        End While
        Return result
    End Function

    Private Shared Function IsSelectQuery(query As String) As Boolean
        ' Only the start is tested, against two prefixes and ignoring case; the rest of the query
        ' is not checked.
        Dim trimmed = query.TrimStart()
        Return trimmed.StartsWith(StringTable.ReadString(42939), StringComparison.OrdinalIgnoreCase) OrElse trimmed.StartsWith(StringTable.ReadString(34277), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function BuildCreateViewSql(dialect As DatabaseDialect, viewName As String, query As String) As String
        Dim quotedName = QuoteQualifiedName(dialect, viewName)
        ' The query follows the header on its own line, unchanged.
        Return StringTable.ReadString(58448) & quotedName & StringTable.ReadString(58473) & Environment.NewLine & query
    End Function

    Private Shared Function QuoteQualifiedName(dialect As DatabaseDialect, value As String) As String
        ' Each dotted part is trimmed and quoted separately, so "a . b" becomes two quoted parts;
        ' an empty part, as from a leading, trailing or doubled dot, throws.
        Dim parts = value.Split("."c)
        Dim quotedParts As New List(Of String)()
        For Each part In parts
            Dim trimmedPart = part.Trim()
            If trimmedPart.Length = 0 Then
                Throw New InvalidOperationException(Localizer.Translate(StringTable.ReadString(58480), StringTable.ReadString(58511)))
            End If
            quotedParts.Add(DatabaseHelper.QuoteIdentifier(dialect, trimmedPart))
        Next
        Return String.Join(StringTable.ReadString(2112), quotedParts.ToArray())
    End Function

End Class
