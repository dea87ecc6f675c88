Imports System.IO
Imports System.Reflection

Public Class CreateDialogsTests

    <Fact>
    Public Sub CreateDatabaseMakesTheSQLiteFile()
        Dim file = Path.Combine(Path.GetTempPath(), "qd_new_" & Guid.NewGuid().ToString("N") & ".db")
        Using dialog As New ScriptExportForm(New ConnectionInfo With {.Dialect = DatabaseDialect.SQLite, .ConnectionString = "Data Source=" & file})
            ' The path box is set by reflection to the same file that the connection string names.
            CType(GetType(ScriptExportForm).GetField("pathTextBox", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dialog), TextBox).Text = file
            Dim shown = SessionTests.CloseMessages(Sub() GetType(ScriptExportForm).GetMethod("OkButton_Click", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(dialog, New Object() {Nothing, EventArgs.Empty}))
            ' Success is reported and the dialog closes with OK.
            Assert.Equal({StringTable.ReadString(54436)}, shown)
            Assert.Equal(DialogResult.OK, dialog.DialogResult)
        End Using
        ' The file is checked only after the dialog has been disposed, and it is still on disk, so
        ' it is deleted here.
        Assert.True(IO.File.Exists(file))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub AddingAColumnIsRefusedForOdbc()
        Using owner As New Form()
            Dim odbc As New ConnectionInfo With {.Dialect = DatabaseDialect.Odbc, .ConnectionString = "DSN=none"}
            Dim changed As Boolean
            Dim controller = TableDialogController.Create(owner, Function() odbc, Sub() changed = True)
            ' CloseMessages runs the action and returns the text of each message box shown;
            ' exactly one message, the refusal, must appear.
            Dim shown = SessionTests.CloseMessages(Sub() controller.AddColumn(New TableInfo With {.Name = "t"}))
            Assert.Equal({StringTable.ReadString(53369)}, shown)
            ' The change callback is never called, so the refusal reports no change.
            Assert.False(changed)
        End Using
    End Sub

End Class
