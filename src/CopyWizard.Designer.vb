Partial Class CopyWizard
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtSource As New TextBox
    Private ReadOnly txtTarget As New TextBox
    Private ReadOnly btnBrowseSource As New Button
    Private ReadOnly btnBrowseTarget As New Button
    Private ReadOnly lstTables As New CheckedListBox
    Private ReadOnly btnSelectAll As New Button
    Private ReadOnly btnSelectNone As New Button
    Private ReadOnly rbAppend As New RadioButton
    Private ReadOnly rbReplace As New RadioButton
    Private ReadOnly btnCopy As New Button
    Private ReadOnly btnCancel As New Button
    Private ReadOnly lblStatus As New Label
    Private ReadOnly prgProgress As New ProgressBar

End Class
