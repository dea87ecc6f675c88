<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class FunctionPickerForm
    Inherits System.Windows.Forms.Form

    '''<summary>
    '''Required designer variable.
    '''</summary>
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lstFunctions As ListView
    Friend WithEvents txtSearch As TextBox
    Friend WithEvents txtDescription As TextBox
    Friend WithEvents btnInsert As Button
    Friend WithEvents btnCancel As Button
    Private pnlSearch As Panel
    Private pnlFooter As Panel
    Private buttonPanel As FlowLayoutPanel
    Friend WithEvents lblSearch As Label
    Friend WithEvents colFunction As ColumnHeader
    Friend WithEvents colSyntax As ColumnHeader
    Friend WithEvents colCategory As ColumnHeader
    Friend WithEvents colType As ColumnHeader

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub


    Private Sub InitializeComponent()


        'UI panels and controls

        Me.lstFunctions = New System.Windows.Forms.ListView
        Me.colFunction = New System.Windows.Forms.ColumnHeader
        Me.colSyntax = New System.Windows.Forms.ColumnHeader
        Me.colCategory = New System.Windows.Forms.ColumnHeader
        Me.colType = New System.Windows.Forms.ColumnHeader
        Me.txtSearch = New System.Windows.Forms.TextBox
        Me.txtDescription = New System.Windows.Forms.TextBox
        Me.btnInsert = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.pnlSearch = New System.Windows.Forms.Panel
        Me.lblSearch = New System.Windows.Forms.Label
        Me.pnlFooter = New System.Windows.Forms.Panel
        Me.buttonPanel = New System.Windows.Forms.FlowLayoutPanel
        Me.pnlSearch.SuspendLayout()
        Me.pnlFooter.SuspendLayout()
        Me.buttonPanel.SuspendLayout()
        Me.SuspendLayout()

        '
        'lstFunctions
        '
        Me.lstFunctions.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colFunction, Me.colSyntax, Me.colCategory, Me.colType})
        Me.lstFunctions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstFunctions.FullRowSelect = True
        Me.lstFunctions.HideSelection = False
        Me.lstFunctions.Location = New System.Drawing.Point(0, 40)
        Me.lstFunctions.Name = "lstFunctions"
        Me.lstFunctions.Size = New System.Drawing.Size(764, 356)
        Me.lstFunctions.TabIndex = 0
        Me.lstFunctions.UseCompatibleStateImageBehavior = False
        Me.lstFunctions.View = System.Windows.Forms.View.Details
        '
        'colFunction
        '
        Me.colFunction.Text = "Function"
        Me.colFunction.Width = 130
        '
        'colSyntax
        '
        Me.colSyntax.Text = "Syntax"
        Me.colSyntax.Width = 285
        '
        'colCategory
        '
        Me.colCategory.Text = "Category"
        Me.colCategory.Width = 120
        '
        'colType
        '
        Me.colType.Text = "Type"
        Me.colType.Width = 110
        '
        'txtSearch
        '
        Me.txtSearch.Location = New System.Drawing.Point(60, 8)
        Me.txtSearch.Name = "txtSearch"
        Me.txtSearch.Size = New System.Drawing.Size(400, 20)
        Me.txtSearch.TabIndex = 1
        '
        'txtDescription
        '
        Me.txtDescription.BackColor = System.Drawing.SystemColors.Window
        Me.txtDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtDescription.Location = New System.Drawing.Point(8, 8)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.ReadOnly = True
        Me.txtDescription.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtDescription.Size = New System.Drawing.Size(748, 71)
        Me.txtDescription.TabIndex = 0
        '
        'btnInsert
        '
        Me.btnInsert.Location = New System.Drawing.Point(645, 3)
        Me.btnInsert.Name = "btnInsert"
        Me.btnInsert.Size = New System.Drawing.Size(100, 23)
        Me.btnInsert.TabIndex = 0
        Me.btnInsert.Text = "Insert"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(539, 3)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(100, 23)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        '
        'pnlSearch
        '
        Me.pnlSearch.Controls.Add(Me.lblSearch)
        Me.pnlSearch.Controls.Add(Me.txtSearch)
        Me.pnlSearch.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSearch.Location = New System.Drawing.Point(0, 0)
        Me.pnlSearch.Name = "pnlSearch"
        Me.pnlSearch.Padding = New System.Windows.Forms.Padding(8)
        Me.pnlSearch.Size = New System.Drawing.Size(764, 40)
        Me.pnlSearch.TabIndex = 2
        '
        'lblSearch
        '
        Me.lblSearch.AutoSize = True
        Me.lblSearch.Location = New System.Drawing.Point(8, 12)
        Me.lblSearch.Name = "lblSearch"
        Me.lblSearch.Size = New System.Drawing.Size(38, 13)
        Me.lblSearch.TabIndex = 0
        Me.lblSearch.Text = "Search"
        '
        'pnlFooter
        '
        Me.pnlFooter.Controls.Add(Me.txtDescription)
        Me.pnlFooter.Controls.Add(Me.buttonPanel)
        Me.pnlFooter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlFooter.Location = New System.Drawing.Point(0, 396)
        Me.pnlFooter.Name = "pnlFooter"
        Me.pnlFooter.Padding = New System.Windows.Forms.Padding(8)
        Me.pnlFooter.Size = New System.Drawing.Size(764, 125)
        Me.pnlFooter.TabIndex = 1
        '
        'buttonPanel
        '
        Me.buttonPanel.Controls.Add(Me.btnInsert)
        Me.buttonPanel.Controls.Add(Me.btnCancel)
        Me.buttonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.buttonPanel.FlowDirection = System.Windows.Forms.FlowDirection.RightToLeft
        Me.buttonPanel.Location = New System.Drawing.Point(8, 79)
        Me.buttonPanel.Name = "buttonPanel"
        Me.buttonPanel.Size = New System.Drawing.Size(748, 38)
        Me.buttonPanel.TabIndex = 1
        '
        'FunctionPickerForm
        '
        Me.AcceptButton = Me.btnInsert
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(764, 521)
        Me.Controls.Add(Me.lstFunctions)
        Me.Controls.Add(Me.pnlFooter)
        Me.Controls.Add(Me.pnlSearch)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(650, 450)
        Me.Name = "SqlFunctionsCatalogDialog"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.pnlSearch.ResumeLayout(False)
        Me.pnlSearch.PerformLayout()
        Me.pnlFooter.ResumeLayout(False)
        Me.pnlFooter.PerformLayout()
        Me.buttonPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
