<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ResultsForm
	Inherits System.Windows.Forms.Form

	'Descartar substituições de formulário para limpar a lista de componentes.
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If components IsNot Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Exigido pelo Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ResultsForm))
		Me.grid = New System.Windows.Forms.DataGridView()
		Me.tool = New System.Windows.Forms.ToolStrip()
		Me.status = New System.Windows.Forms.StatusStrip()
		Me.statusLabel = New System.Windows.Forms.ToolStripStatusLabel()
		Me.modeLabel = New System.Windows.Forms.ToolStripStatusLabel()
		Me.btnSaveChanges = New System.Windows.Forms.ToolStripButton()
		Me.btnUndoChanges = New System.Windows.Forms.ToolStripButton()
		Me.btnAddRow = New System.Windows.Forms.ToolStripButton()
		Me.btnDeleteRow = New System.Windows.Forms.ToolStripButton()
		Me.btnCopyExcel = New System.Windows.Forms.ToolStripButton()
		Me.btnCopyCsv = New System.Windows.Forms.ToolStripButton()
		Me.btnSaveCsv = New System.Windows.Forms.ToolStripButton()
		Me.btnCopyHtml = New System.Windows.Forms.ToolStripButton()
		Me.btnSaveHtml = New System.Windows.Forms.ToolStripButton()
		CType(Me.grid, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.tool.SuspendLayout()
		Me.status.SuspendLayout()
		Me.SuspendLayout()
		'
		'grid
		'
		Me.grid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.DisplayedCells
		Me.grid.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
		Me.grid.Dock = System.Windows.Forms.DockStyle.Fill
		Me.grid.Location = New System.Drawing.Point(0, 25)
		Me.grid.Name = "grid"
		Me.grid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
		Me.grid.Size = New System.Drawing.Size(1084, 564)
		Me.grid.TabIndex = 0
		'
		'tool
		'
		Me.tool.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
		Me.tool.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnSaveChanges, Me.btnUndoChanges, Me.btnAddRow, Me.btnDeleteRow, Me.btnCopyExcel, Me.btnCopyCsv, Me.btnSaveCsv, Me.btnCopyHtml, Me.btnSaveHtml})
		Me.tool.Location = New System.Drawing.Point(0, 0)
		Me.tool.Name = "tool"
		Me.tool.Size = New System.Drawing.Size(1084, 25)
		Me.tool.TabIndex = 2
		'
		'status
		'
		Me.status.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.statusLabel, Me.modeLabel})
		Me.status.Location = New System.Drawing.Point(0, 589)
		Me.status.Name = "status"
		Me.status.Size = New System.Drawing.Size(1084, 22)
		Me.status.TabIndex = 1
		'
		'statusLabel
		'
		Me.statusLabel.Name = "statusLabel"
		Me.statusLabel.Size = New System.Drawing.Size(0, 17)
		'
		'modeLabel
		'
		Me.modeLabel.Name = "modeLabel"
		Me.modeLabel.Size = New System.Drawing.Size(0, 17)
		'
		'btnSaveChanges
		'
		Me.btnSaveChanges.Image = CType(resources.GetObject("btnSaveChanges.Image"), System.Drawing.Image)
		Me.btnSaveChanges.Name = "btnSaveChanges"
		Me.btnSaveChanges.Size = New System.Drawing.Size(111, 22)
		Me.btnSaveChanges.Text = "Salvar alteracoes"
		'
		'btnUndoChanges
		'
		Me.btnUndoChanges.Image = ToolbarImages.table_select_row
		Me.btnUndoChanges.Name = "btnUndoChanges"
		Me.btnUndoChanges.Size = New System.Drawing.Size(125, 22)
		Me.btnUndoChanges.Text = "Desfazer alteracoes"
		'
		'btnAddRow
		'
		Me.btnAddRow.Image = ToolbarImages.table_row_insert
		Me.btnAddRow.Name = "btnAddRow"
		Me.btnAddRow.Size = New System.Drawing.Size(85, 22)
		Me.btnAddRow.Text = "Adicionar"
		'
		'btnDeleteRow
		'
		Me.btnDeleteRow.Image = ToolbarImages.table_row_delete
		Me.btnDeleteRow.Name = "btnDeleteRow"
		Me.btnDeleteRow.Size = New System.Drawing.Size(89, 22)
		Me.btnDeleteRow.Text = "Remover"
		'
		'btnCopyExcel
		'
		Me.btnCopyExcel.Image = ToolbarImages.table_excel
		Me.btnCopyExcel.Name = "btnCopyExcel"
		Me.btnCopyExcel.Size = New System.Drawing.Size(107, 22)
		Me.btnCopyExcel.Text = "Copiar Excel"
		'
		'btnCopyCsv
		'
		Me.btnCopyCsv.Image = ToolbarImages.page_copy
		Me.btnCopyCsv.Name = "btnCopyCsv"
		Me.btnCopyCsv.Size = New System.Drawing.Size(82, 22)
		Me.btnCopyCsv.Text = "Copiar CSV"
		'
		'btnSaveCsv
		'
		Me.btnSaveCsv.Image = ToolbarImages.cell_copy
		Me.btnSaveCsv.Name = "btnSaveCsv"
		Me.btnSaveCsv.Size = New System.Drawing.Size(87, 22)
		Me.btnSaveCsv.Text = "Salvar CSV"
		'
		'btnCopyHtml
		'
		Me.btnCopyHtml.Image = ToolbarImages.html_valid
		Me.btnCopyHtml.Name = "btnCopyHtml"
		Me.btnCopyHtml.Size = New System.Drawing.Size(94, 22)
		Me.btnCopyHtml.Text = "Copiar HTML"
		'
		'btnSaveHtml
		'
		Me.btnSaveHtml.Image = CType(resources.GetObject("btnSaveHtml.Image"), System.Drawing.Image)
		Me.btnSaveHtml.Name = "btnSaveHtml"
		Me.btnSaveHtml.Size = New System.Drawing.Size(99, 22)
		Me.btnSaveHtml.Text = "Salvar HTML"
		'
		'ResultsForm
		'
		Me.ClientSize = New System.Drawing.Size(1084, 611)
		Me.Controls.Add(Me.grid)
		Me.Controls.Add(Me.status)
		Me.Controls.Add(Me.tool)
		Me.MinimumSize = New System.Drawing.Size(700, 400)
		Me.Name = "ResultsForm"
		Me.ShowIcon = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "Resultados"
		CType(Me.grid, System.ComponentModel.ISupportInitialize).EndInit()
		Me.tool.ResumeLayout(False)
		Me.tool.PerformLayout()
		Me.status.ResumeLayout(False)
		Me.status.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub

	Friend WithEvents grid As System.Windows.Forms.DataGridView
    Friend WithEvents tool As System.Windows.Forms.ToolStrip
    Friend WithEvents btnSaveChanges As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnUndoChanges As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnAddRow As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDeleteRow As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnCopyExcel As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnCopyCsv As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnCopyHtml As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSaveCsv As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSaveHtml As System.Windows.Forms.ToolStripButton
    Friend WithEvents status As System.Windows.Forms.StatusStrip
	Friend WithEvents statusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents modeLabel As System.Windows.Forms.ToolStripStatusLabel
End Class
