Friend NotInheritable Partial Class QueryDesignerForm
    Inherits System.Windows.Forms.Form

    Private Sub OnImportDataClick(sender As Object, e As EventArgs) Handles btnImportData.Click

        ' Checked before the wizard is built, because the wizard is constructed with _connection.
        ' Without a connection the user gets a notice and nothing else runs.
        If _connection Is Nothing Then
            IxviVik.SharedTaskDialog.MsgOk(Localizer.GetString(StringTable.ReadString(68637), StringTable.ReadString(68674)), IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Localizer.GetString(StringTable.ReadString(68785), StringTable.ReadString(68806)), Me)
            Return
        End If

        ' Import passes SwitchState.Off to the wizard and export passes SwitchState.On. A form
        ' shown with ShowDialog is not disposed when it closes, so Using releases it.
        Using wizard As New CopyWizard(_connection, SwitchState.Off)
            wizard.ShowDialog(Me)

            ' Success comes from CopyCompleted, not the dialog result. The reconnect therefore
            ' runs only when a copy actually finished, whichever way the dialog closed.
            If wizard.CopyCompleted Then
                ' Reconnecting refreshes the connection so that imported tables and data show up.
                ConnectToDatabase()
            End If
        End Using

    End Sub

    Private Sub OnExportDataClick(sender As Object, e As EventArgs) Handles btnExportData.Click

        If _connection Is Nothing Then
            IxviVik.SharedTaskDialog.MsgOk(Localizer.GetString(StringTable.ReadString(68837), StringTable.ReadString(68874)), IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Localizer.GetString(StringTable.ReadString(68989), StringTable.ReadString(69010)), Me)
            Return
        End If
        ' Export opens the wizard in the opposite direction from import.
        Dim wizard As New CopyWizard(_connection, SwitchState.On)

        Try
            wizard.ShowDialog(Me)
        Finally
            If wizard IsNot Nothing Then
                wizard.Dispose()
            End If
        End Try

    End Sub

End Class
