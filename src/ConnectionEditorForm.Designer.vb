Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ConnectionEditorForm
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cboSaved = New System.Windows.Forms.ComboBox()
        Me.cboDialect = New System.Windows.Forms.ComboBox()
        Me.txtConnection = New System.Windows.Forms.TextBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.btnBrowseSystemDatabase = New System.Windows.Forms.Button()
        Me.btnTest = New System.Windows.Forms.Button()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnOk = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblSaved = New System.Windows.Forms.Label()
        Me.lblType = New System.Windows.Forms.Label()
        Me.lblConnection = New System.Windows.Forms.Label()
        Me.lblHost = New System.Windows.Forms.Label()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.lblDatabase = New System.Windows.Forms.Label()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblSystemDatabase = New System.Windows.Forms.Label()
        Me.txtHost = New System.Windows.Forms.TextBox()
        Me.cboOdbcDsn = New System.Windows.Forms.ComboBox()
        Me.lblOdbcLoading = New System.Windows.Forms.Label()
        Me.prgOdbcLoading = New System.Windows.Forms.ProgressBar()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.txtDatabase = New System.Windows.Forms.TextBox()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.txtSystemDatabase = New System.Windows.Forms.TextBox()
        Me.chkIntegratedSecurity = New System.Windows.Forms.CheckBox()
        Me.grpParameters = New System.Windows.Forms.GroupBox()
        Me.parametersLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.grpParameters.SuspendLayout()
        Me.parametersLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'cboSaved
        '
        Me.cboSaved.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboSaved.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSaved.Location = New System.Drawing.Point(150, 16)
        Me.cboSaved.Name = "cboSaved"
        Me.cboSaved.Size = New System.Drawing.Size(568, 21)
        Me.cboSaved.TabIndex = 1
        '
        'cboDialect
        '
        Me.cboDialect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDialect.Items.AddRange(New Object() {"SQL Server", "Microsoft Access", "MySQL", "PostgreSQL", "SQLite", "ODBC"})
        Me.cboDialect.Location = New System.Drawing.Point(150, 55)
        Me.cboDialect.Name = "cboDialect"
        Me.cboDialect.Size = New System.Drawing.Size(240, 21)
        Me.cboDialect.TabIndex = 4
        '
        'txtConnection
        '
        Me.txtConnection.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtConnection.Location = New System.Drawing.Point(150, 324)
        Me.txtConnection.Multiline = True
        Me.txtConnection.Name = "txtConnection"
        Me.txtConnection.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtConnection.Size = New System.Drawing.Size(646, 82)
        Me.txtConnection.TabIndex = 9
        '
        'btnBrowse
        '
        Me.btnBrowse.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.btnBrowse.Location = New System.Drawing.Point(569, 8)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(48, 20)
        Me.btnBrowse.TabIndex = 3
        Me.btnBrowse.Text = "..."
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'btnBrowseSystemDatabase
        '
        Me.btnBrowseSystemDatabase.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.btnBrowseSystemDatabase.Location = New System.Drawing.Point(495, 156)
        Me.btnBrowseSystemDatabase.Name = "btnBrowseSystemDatabase"
        Me.btnBrowseSystemDatabase.Size = New System.Drawing.Size(48, 20)
        Me.btnBrowseSystemDatabase.TabIndex = 15
        Me.btnBrowseSystemDatabase.Text = "..."
        Me.btnBrowseSystemDatabase.UseVisualStyleBackColor = True
        '
        'btnTest
        '
        Me.btnTest.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnTest.Location = New System.Drawing.Point(150, 420)
        Me.btnTest.Name = "btnTest"
        Me.btnTest.Size = New System.Drawing.Size(150, 32)
        Me.btnTest.TabIndex = 10
        Me.btnTest.Text = "Test connection"
        Me.btnTest.UseVisualStyleBackColor = True
        '
        'btnDelete
        '
        Me.btnDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDelete.Location = New System.Drawing.Point(724, 16)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(72, 21)
        Me.btnDelete.TabIndex = 2
        Me.btnDelete.Text = "Delete"
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnOk
        '
        Me.btnOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOk.Location = New System.Drawing.Point(590, 420)
        Me.btnOk.Name = "btnOk"
        Me.btnOk.Size = New System.Drawing.Size(100, 32)
        Me.btnOk.TabIndex = 11
        Me.btnOk.Text = "OK"
        Me.btnOk.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(696, 420)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 32)
        Me.btnCancel.TabIndex = 12
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblSaved
        '
        Me.lblSaved.AutoSize = True
        Me.lblSaved.Location = New System.Drawing.Point(16, 20)
        Me.lblSaved.Name = "lblSaved"
        Me.lblSaved.Size = New System.Drawing.Size(99, 13)
        Me.lblSaved.TabIndex = 0
        Me.lblSaved.Text = "Saved connections"
        '
        'lblType
        '
        Me.lblType.AutoSize = True
        Me.lblType.Location = New System.Drawing.Point(16, 59)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(75, 13)
        Me.lblType.TabIndex = 3
        Me.lblType.Text = "Database type"
        '
        'lblConnection
        '
        Me.lblConnection.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblConnection.AutoSize = True
        Me.lblConnection.Location = New System.Drawing.Point(16, 328)
        Me.lblConnection.Name = "lblConnection"
        Me.lblConnection.Size = New System.Drawing.Size(89, 13)
        Me.lblConnection.TabIndex = 8
        Me.lblConnection.Text = "Connection string"
        '
        'lblHost
        '
        Me.lblHost.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblHost.AutoSize = True
        Me.lblHost.Location = New System.Drawing.Point(3, 11)
        Me.lblHost.Name = "lblHost"
        Me.lblHost.Size = New System.Drawing.Size(62, 13)
        Me.lblHost.TabIndex = 0
        Me.lblHost.Text = "Server/Host"
        '
        'lblPort
        '
        Me.lblPort.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblPort.AutoSize = True
        Me.lblPort.Location = New System.Drawing.Point(495, 47)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(32, 13)
        Me.lblPort.TabIndex = 6
        Me.lblPort.Text = "Port"
        '
        'lblDatabase
        '
        Me.lblDatabase.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblDatabase.AutoSize = True
        Me.lblDatabase.Location = New System.Drawing.Point(3, 47)
        Me.lblDatabase.Name = "lblDatabase"
        Me.lblDatabase.Size = New System.Drawing.Size(53, 13)
        Me.lblDatabase.TabIndex = 4
        Me.lblDatabase.Text = "Database"
        '
        'lblUser
        '
        Me.lblUser.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblUser.AutoSize = True
        Me.lblUser.Location = New System.Drawing.Point(3, 83)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(39, 13)
        Me.lblUser.TabIndex = 8
        Me.lblUser.Text = "Usuario"
        '
        'lblPassword
        '
        Me.lblPassword.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(495, 83)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(53, 13)
        Me.lblPassword.TabIndex = 10
        Me.lblPassword.Text = "Password"
        '
        'lblSystemDatabase
        '
        Me.lblSystemDatabase.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblSystemDatabase.AutoSize = True
        Me.lblSystemDatabase.Location = New System.Drawing.Point(3, 160)
        Me.lblSystemDatabase.Name = "lblSystemDatabase"
        Me.lblSystemDatabase.Size = New System.Drawing.Size(66, 13)
        Me.lblSystemDatabase.TabIndex = 13
        Me.lblSystemDatabase.Text = "Base Sistema"
        '
        'txtHost
        '
        Me.txtHost.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtHost.Location = New System.Drawing.Point(495, 8)
        Me.txtHost.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.txtHost.Name = "txtHost"
        Me.txtHost.Size = New System.Drawing.Size(68, 20)
        Me.txtHost.TabIndex = 2
        '
        'cboOdbcDsn
        '
        Me.cboOdbcDsn.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cboOdbcDsn.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOdbcDsn.FormattingEnabled = True
        Me.cboOdbcDsn.Location = New System.Drawing.Point(135, 6)
        Me.cboOdbcDsn.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.cboOdbcDsn.Name = "cboOdbcDsn"
        Me.cboOdbcDsn.Size = New System.Drawing.Size(354, 21)
        Me.cboOdbcDsn.TabIndex = 1
        Me.cboOdbcDsn.Visible = False
        '
        'lblOdbcLoading
        '
        Me.lblOdbcLoading.AutoSize = True
        Me.lblOdbcLoading.Location = New System.Drawing.Point(410, 59)
        Me.lblOdbcLoading.Name = "lblOdbcLoading"
        Me.lblOdbcLoading.Size = New System.Drawing.Size(141, 13)
        Me.lblOdbcLoading.TabIndex = 5
        Me.lblOdbcLoading.Text = "Loading ODBC data sources..."
        Me.lblOdbcLoading.Visible = False
        '
        'prgOdbcLoading
        '
        Me.prgOdbcLoading.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgOdbcLoading.Location = New System.Drawing.Point(566, 55)
        Me.prgOdbcLoading.MarqueeAnimationSpeed = 30
        Me.prgOdbcLoading.Name = "prgOdbcLoading"
        Me.prgOdbcLoading.Size = New System.Drawing.Size(230, 21)
        Me.prgOdbcLoading.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.prgOdbcLoading.TabIndex = 6
        Me.prgOdbcLoading.Visible = False
        '
        'txtPort
        '
        Me.txtPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPort.Location = New System.Drawing.Point(569, 44)
        Me.txtPort.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(188, 20)
        Me.txtPort.TabIndex = 7
        '
        'txtDatabase
        '
        Me.txtDatabase.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtDatabase.Location = New System.Drawing.Point(135, 44)
        Me.txtDatabase.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(354, 20)
        Me.txtDatabase.TabIndex = 5
        '
        'txtUser
        '
        Me.txtUser.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtUser.Location = New System.Drawing.Point(135, 80)
        Me.txtUser.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(354, 20)
        Me.txtUser.TabIndex = 9
        '
        'txtPassword
        '
        Me.txtPassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPassword.Location = New System.Drawing.Point(569, 80)
        Me.txtPassword.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(188, 20)
        Me.txtPassword.TabIndex = 11
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'txtSystemDatabase
        '
        Me.txtSystemDatabase.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtSystemDatabase.Location = New System.Drawing.Point(135, 156)
        Me.txtSystemDatabase.Margin = New System.Windows.Forms.Padding(3, 6, 3, 6)
        Me.txtSystemDatabase.Name = "txtSystemDatabase"
        Me.txtSystemDatabase.Size = New System.Drawing.Size(354, 20)
        Me.txtSystemDatabase.TabIndex = 14
        '
        'chkIntegratedSecurity
        '
        Me.chkIntegratedSecurity.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.chkIntegratedSecurity.AutoSize = True
        Me.chkIntegratedSecurity.Location = New System.Drawing.Point(135, 117)
        Me.chkIntegratedSecurity.Name = "chkIntegratedSecurity"
        Me.chkIntegratedSecurity.Size = New System.Drawing.Size(143, 17)
        Me.chkIntegratedSecurity.TabIndex = 12
        Me.chkIntegratedSecurity.Text = "Integrated security (SSPI)"
        Me.chkIntegratedSecurity.UseVisualStyleBackColor = True
        '
        'grpParameters
        '
        Me.grpParameters.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grpParameters.Controls.Add(Me.parametersLayout)
        Me.grpParameters.Location = New System.Drawing.Point(16, 91)
        Me.grpParameters.Name = "grpParameters"
        Me.grpParameters.Padding = New System.Windows.Forms.Padding(10)
        Me.grpParameters.Size = New System.Drawing.Size(780, 222)
        Me.grpParameters.TabIndex = 7
        Me.grpParameters.TabStop = False
        Me.grpParameters.Text = "Parameters"
        '
        'parametersLayout
        '
        Me.parametersLayout.ColumnCount = 4
        Me.parametersLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 132.0!))
        Me.parametersLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 65.0!))
        Me.parametersLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 74.0!))
        Me.parametersLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.parametersLayout.Controls.Add(Me.lblHost, 0, 0)
        Me.parametersLayout.Controls.Add(Me.txtHost, 1, 0)
        Me.parametersLayout.Controls.Add(Me.cboOdbcDsn, 1, 0)
        Me.parametersLayout.Controls.Add(Me.btnBrowse, 2, 0)
        Me.parametersLayout.Controls.Add(Me.lblPort, 2, 1)
        Me.parametersLayout.Controls.Add(Me.txtPort, 3, 1)
        Me.parametersLayout.Controls.Add(Me.lblDatabase, 0, 1)
        Me.parametersLayout.Controls.Add(Me.txtDatabase, 1, 1)
        Me.parametersLayout.Controls.Add(Me.lblUser, 0, 2)
        Me.parametersLayout.Controls.Add(Me.txtUser, 1, 2)
        Me.parametersLayout.Controls.Add(Me.lblPassword, 2, 2)
        Me.parametersLayout.Controls.Add(Me.txtPassword, 3, 2)
        Me.parametersLayout.Controls.Add(Me.chkIntegratedSecurity, 1, 3)
        Me.parametersLayout.Controls.Add(Me.lblSystemDatabase, 0, 4)
        Me.parametersLayout.Controls.Add(Me.txtSystemDatabase, 1, 4)
        Me.parametersLayout.Controls.Add(Me.btnBrowseSystemDatabase, 2, 4)
        Me.parametersLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.parametersLayout.Location = New System.Drawing.Point(10, 23)
        Me.parametersLayout.Name = "parametersLayout"
        Me.parametersLayout.RowCount = 5
        Me.parametersLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.parametersLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.parametersLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.parametersLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.parametersLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.parametersLayout.Size = New System.Drawing.Size(760, 189)
        Me.parametersLayout.TabIndex = 0
        '
        'DatabaseSelectorForm
        '
        Me.AcceptButton = Me.btnOk
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(812, 468)
        Me.Controls.Add(Me.lblSaved)
        Me.Controls.Add(Me.cboSaved)
        Me.Controls.Add(Me.btnDelete)
        Me.Controls.Add(Me.lblType)
        Me.Controls.Add(Me.cboDialect)
        Me.Controls.Add(Me.lblOdbcLoading)
        Me.Controls.Add(Me.prgOdbcLoading)
        Me.Controls.Add(Me.grpParameters)
        Me.Controls.Add(Me.lblConnection)
        Me.Controls.Add(Me.txtConnection)
        Me.Controls.Add(Me.btnTest)
        Me.Controls.Add(Me.btnOk)
        Me.Controls.Add(Me.btnCancel)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(828, 507)
        Me.Name = "DatabaseSelectorForm"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Database connection"
        Me.grpParameters.ResumeLayout(False)
        Me.parametersLayout.ResumeLayout(False)
        Me.parametersLayout.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cboSaved As ComboBox
    Friend WithEvents cboDialect As ComboBox
    Friend WithEvents txtConnection As TextBox
    Friend WithEvents btnBrowse As Button
    Friend WithEvents btnBrowseSystemDatabase As Button
    Friend WithEvents btnTest As Button
    Friend WithEvents btnDelete As Button
    Friend WithEvents btnOk As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblSaved As Label
    Friend WithEvents lblType As Label
    Friend WithEvents lblConnection As Label
    Friend WithEvents lblHost As Label
    Friend WithEvents lblPort As Label
    Friend WithEvents lblDatabase As Label
    Friend WithEvents lblUser As Label
    Friend WithEvents lblPassword As Label
    Friend WithEvents lblSystemDatabase As Label
    Friend WithEvents txtHost As TextBox
    Friend WithEvents cboOdbcDsn As ComboBox
    Friend WithEvents lblOdbcLoading As Label
    Friend WithEvents prgOdbcLoading As ProgressBar
    Friend WithEvents txtPort As TextBox
    Friend WithEvents txtDatabase As TextBox
    Friend WithEvents txtUser As TextBox
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents txtSystemDatabase As TextBox
    Friend WithEvents chkIntegratedSecurity As CheckBox
    Friend WithEvents grpParameters As GroupBox
    Friend WithEvents parametersLayout As TableLayoutPanel
End Class
