Partial Class GenerateScriptForm
    Inherits Form

    Private ReadOnly tableComboBox As New ComboBox()
    Private ReadOnly indexNameTextBox As New TextBox()
    Private ReadOnly columnsCheckedListBox As New CheckedListBox()
    Private ReadOnly uniqueCheckBox As New CheckBox()
End Class
