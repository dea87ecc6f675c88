<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TableSelectionForm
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

    Friend WithEvents txtSearch As System.Windows.Forms.TextBox
    Friend WithEvents list As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnOk As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Private FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtSearch = New System.Windows.Forms.TextBox()
        Me.list = New System.Windows.Forms.CheckedListBox()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.FlowLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'txtSearch
        '
        Me.txtSearch.Dock = System.Windows.Forms.DockStyle.Top
        Me.txtSearch.Location = New System.Drawing.Point(0, 0)
        Me.txtSearch.Name = StringTable.ReadString(37237)
        Me.txtSearch.Size = New System.Drawing.Size(520, 20)
        Me.txtSearch.TabIndex = 0
        '
        'list
        '
        Me.list.CheckOnClick = True
        Me.list.Dock = System.Windows.Forms.DockStyle.Fill
        Me.list.Location = New System.Drawing.Point(0, 20)
        Me.list.Name = StringTable.ReadString(42081)
        Me.list.Size = New System.Drawing.Size(520, 444)
        Me.list.TabIndex = 1
        '
        'btnOk
        '
        Me.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOk.Location = New System.Drawing.Point(401, 11)
        Me.btnOk.Name = StringTable.ReadString(38030)
        Me.btnOk.Size = New System.Drawing.Size(100, 23)
        Me.btnOk.TabIndex = 1
        Me.btnOk.Text = StringTable.ReadString(42090)
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(295, 11)
        Me.btnCancel.Name = StringTable.ReadString(35239)
        Me.btnCancel.Size = New System.Drawing.Size(100, 23)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = StringTable.ReadString(35258)
        '
        'FlowLayoutPanel1
        '
        Me.FlowLayoutPanel1.Controls.Add(Me.btnOk)
        Me.FlowLayoutPanel1.Controls.Add(Me.btnCancel)
        Me.FlowLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.FlowLayoutPanel1.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.FlowLayoutPanel1.Location = New System.Drawing.Point(0, 464)
        Me.FlowLayoutPanel1.Name = StringTable.ReadString(42107)
        Me.FlowLayoutPanel1.Padding = New System.Windows.Forms.Padding(8)
        Me.FlowLayoutPanel1.Size = New System.Drawing.Size(520, 48)
        Me.FlowLayoutPanel1.TabIndex = 2
        '
        'TableSelectionForm
        '
        Me.AcceptButton = Me.btnOk
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(520, 512)
        Me.Controls.Add(Me.list)
        Me.Controls.Add(Me.txtSearch)
        Me.Controls.Add(Me.FlowLayoutPanel1)
        Me.Name = StringTable.ReadString(42128)
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = StringTable.ReadString(42155)
        Me.FlowLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
