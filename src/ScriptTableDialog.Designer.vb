Partial Friend NotInheritable Class ScriptTableDialog
    Inherits Form

    Private ReadOnly _nameTextBox As New TextBox()
    Private ReadOnly _typeComboBox As New ComboBox()
    Private ReadOnly _notNullCheckBox As New CheckBox()
    Private ReadOnly _typeHintLabel As New Label()
End Class
