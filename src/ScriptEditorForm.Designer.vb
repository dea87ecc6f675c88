Partial Class ScriptEditorForm
    Inherits Form

    Private ReadOnly viewNameTextBox As New TextBox()
    Private ReadOnly sqlTextBox As New TextBox()
    Private ReadOnly okDialogButton As New Button()
    Private ReadOnly cancelDialogButton As New Button()
End Class
