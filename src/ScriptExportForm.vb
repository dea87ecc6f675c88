Imports IxviVik

Partial Friend NotInheritable Class ScriptExportForm
    Inherits Form

    Private ReadOnly connectionInfo As ConnectionInfo

    Public Sub New(ByVal connection As ConnectionInfo)
        connectionInfo = connection
        Text = Localizer.Translate(StringTable.ReadString(54587), StringTable.ReadString(54616))
        FormBorderStyle = FormBorderStyle.Fixed3D
        ShowIcon = False
        MinimizeBox = False
        MaximizeBox = False
        Width = 560
        Height = 175
        StartPosition = FormStartPosition.CenterParent

        Dim promptLabel = New Label() With {.Left = 12, .Top = 18, .Width = 510}
        With promptLabel
            .Text = If(connectionInfo.Dialect <> DatabaseDialect.SQLite AndAlso connectionInfo.Dialect <> DatabaseDialect.MicrosoftAccess,
                Localizer.Translate(StringTable.ReadString(54649), StringTable.ReadString(54674)),
                Localizer.Translate(StringTable.ReadString(54701), StringTable.ReadString(39542)))
        End With

        With pathTextBox
            .SetBounds(12, 42, 430, 24)
        End With
        With browseButton
            .SetBounds(448, 40, 84, 27)
            .Text = Localizer.Translate(StringTable.ReadString(54726), StringTable.ReadString(54739))
            ' The Browse button appears only for SQLite and Microsoft Access, the same dialects
            ' that get the file-path prompt above.
            .Visible = connectionInfo.Dialect = DatabaseDialect.SQLite OrElse connectionInfo.Dialect = DatabaseDialect.MicrosoftAccess
        End With
        AddHandler browseButton.Click, AddressOf BrowseButton_Click

        Dim okButton = New Button() With {.Left = 350, .Top = 86, .Width = 88, .Text = Localizer.Translate(StringTable.ReadString(54392), StringTable.ReadString(54760))}
        Dim cancelButtonControl = New Button() With {.Left = 444, .Top = 86, .Width = 88, .Text = Localizer.Translate(StringTable.ReadString(35424), StringTable.ReadString(35258)), .DialogResult = DialogResult.Cancel}
        ' The OK button has no DialogResult, so the form stays open until creation succeeds.
        AddHandler okButton.Click, AddressOf OkButton_Click

        Controls.AddRange(New Control() {promptLabel, pathTextBox, browseButton, okButton, cancelButtonControl})
        AcceptButton = okButton
        CancelButton = cancelButtonControl
    End Sub

    Private Sub BrowseButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' A save dialog is used because the database file does not exist yet; the text box changes
        ' only when the user confirms.
        Using saveDialog = New SaveFileDialog()
            ' Any dialect other than SQLite gets the first filter, which here means Access.
            saveDialog.Filter = Localizer.Translate(If(connectionInfo.Dialect <> DatabaseDialect.SQLite, StringTable.ReadString(41137), StringTable.ReadString(41263)), StringTable.ReadString(If(connectionInfo.Dialect <> DatabaseDialect.SQLite, 41170, 41296)))
            If saveDialog.ShowDialog(Me) = DialogResult.OK Then
                pathTextBox.Text = saveDialog.FileName
            End If
        End Using
    End Sub

    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Surrounding spaces are trimmed from the name. Any exception is shown and the dialog
            ' stays open for another try.
            DatabaseHelper.CreateDatabase(connectionInfo, pathTextBox.Text.Trim())
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(54405), StringTable.ReadString(54436)), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Text, Me)
            ' Setting DialogResult closes a modal form, so this runs only after success.
            DialogResult = DialogResult.OK
        Catch ex As Exception
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Translate(StringTable.ReadString(54497), StringTable.ReadString(54536)), Me)
        End Try
    End Sub

End Class
