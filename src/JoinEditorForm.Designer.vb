<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class JoinEditorForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents cboType As System.Windows.Forms.ComboBox
    Friend WithEvents txtCondition As System.Windows.Forms.TextBox
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblJoin As System.Windows.Forms.Label
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents lblExtra As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.cboType = New System.Windows.Forms.ComboBox()
        Me.txtCondition = New System.Windows.Forms.TextBox()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblJoin = New System.Windows.Forms.Label()
        Me.lblType = New System.Windows.Forms.Label()
        Me.lblExtra = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblJoin
        '
        Me.lblJoin.AutoSize = True
        Me.lblJoin.Location = New System.Drawing.Point(16, 18)
        '
        'lblType
        '
        Me.lblType.Text = StringTable.ReadString(42224)
        Me.lblType.AutoSize = True
        Me.lblType.Location = New System.Drawing.Point(16, 58)
        '
        'cboType
        '
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.Items.AddRange(New Object() {StringTable.ReadString(31409), StringTable.ReadString(31369), StringTable.ReadString(31388)})
        Me.cboType.Location = New System.Drawing.Point(130, 54)
        Me.cboType.Width = 200
        '
        'lblExtra
        '
        Me.lblExtra.Text = StringTable.ReadString(42243)
        Me.lblExtra.AutoSize = True
        Me.lblExtra.Location = New System.Drawing.Point(16, 98)
        '
        'txtCondition
        '
        Me.txtCondition.Location = New System.Drawing.Point(16, 122)
        Me.txtCondition.Size = New System.Drawing.Size(488, 44)
        Me.txtCondition.Multiline = True
        '
        'btnOk
        '
        Me.btnOk.Text = StringTable.ReadString(890)
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.Location = New System.Drawing.Point(304, 178)
        Me.btnOk.Size = New System.Drawing.Size(95, 30)
        '
        'btnCancel
        '
        Me.btnCancel.Text = StringTable.ReadString(35258)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(409, 178)
        Me.btnCancel.Size = New System.Drawing.Size(95, 30)
        '
        'JoinEditorForm
        '
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblJoin, Me.lblType, Me.cboType, Me.lblExtra, Me.txtCondition, Me.btnOk, Me.btnCancel})
        Me.AcceptButton = Me.btnOk
        Me.CancelButton = Me.btnCancel
        Me.Text = StringTable.ReadString(42286)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.ClientSize = New System.Drawing.Size(520, 220)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
