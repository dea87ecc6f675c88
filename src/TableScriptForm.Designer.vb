Partial Class TableScriptForm
    Inherits Form

    Private ReadOnly _tableNameTextBox As New TextBox()
    Private ReadOnly _columnsGrid As New DataGridView()
    Private ReadOnly _typeColumn As New DataGridViewComboBoxColumn()
    Private ReadOnly _primaryKeyHeader As New Label()
    Private ReadOnly _deleteButton As New Button()

End Class
