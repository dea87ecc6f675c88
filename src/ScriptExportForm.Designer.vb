Partial Friend NotInheritable Class ScriptExportForm

    Private ReadOnly pathTextBox As New TextBox()
    Private ReadOnly browseButton As New Button()

End Class
