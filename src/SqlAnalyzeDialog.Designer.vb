Partial Friend NotInheritable Class SqlAnalyzeDialog
    Inherits Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents txtSql As TextBox
    Friend WithEvents lblInfo As Label
    Friend WithEvents btnAnalyze As Button
    Friend WithEvents btnCancel As Button

    Private Sub InitializeComponent()
        Me.txtSql = New System.Windows.Forms.TextBox()
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.btnAnalyze = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtSql
        '
        Me.txtSql.AcceptsReturn = True
        Me.txtSql.AcceptsTab = True
        Me.txtSql.Font = New System.Drawing.Font(StringTable.ReadString(34988), 10.0!)
        Me.txtSql.Location = New System.Drawing.Point(12, 50)
        Me.txtSql.Multiline = True
        Me.txtSql.Name = StringTable.ReadString(35005)
        Me.txtSql.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtSql.Size = New System.Drawing.Size(760, 410)
        Me.txtSql.TabIndex = 1
        Me.txtSql.WordWrap = False
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(12, 9)
        Me.lblInfo.Name = StringTable.ReadString(35018)
        Me.lblInfo.Size = New System.Drawing.Size(760, 38)
        Me.lblInfo.TabIndex = 0
        Me.lblInfo.Text = StringTable.ReadString(35033)
        '
        'btnAnalyze
        '
        Me.btnAnalyze.Location = New System.Drawing.Point(596, 472)
        Me.btnAnalyze.Name = StringTable.ReadString(35201)
        Me.btnAnalyze.Size = New System.Drawing.Size(85, 28)
        Me.btnAnalyze.TabIndex = 2
        Me.btnAnalyze.Text = StringTable.ReadString(35222)
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(687, 472)
        Me.btnCancel.Name = StringTable.ReadString(35239)
        Me.btnCancel.Size = New System.Drawing.Size(85, 28)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = StringTable.ReadString(35258)
        '
        'SqlAnalyzeDialog
        '
        Me.AcceptButton = Me.btnAnalyze
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(784, 512)
        Me.Controls.Add(Me.lblInfo)
        Me.Controls.Add(Me.txtSql)
        Me.Controls.Add(Me.btnAnalyze)
        Me.Controls.Add(Me.btnCancel)
        Me.MinimizeBox = False
        Me.Name = StringTable.ReadString(35273)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = StringTable.ReadString(35300)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
