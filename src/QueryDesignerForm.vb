Imports System.IO
Imports System.Data.Odbc
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports Npgsql

Partial Friend NotInheritable Class QueryDesignerForm
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me._components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(QueryDesignerForm))
        Me.Toolbar = New System.Windows.Forms.ToolStrip()
        Me.MenuSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnFile = New System.Windows.Forms.ToolStripDropDownButton()
        Me.btnNewSession = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnOpenSession = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnSaveSession = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnCreate = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnCreateDatabase = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnCreateTable = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnCreateIndex = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnCreateView = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnImportData = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnExportData = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSeparator13 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnExecuteProfiler = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnConnect = New System.Windows.Forms.ToolStripButton()
        Me.btnRefreshTree = New System.Windows.Forms.ToolStripButton()
        Me.MenuSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnAddTables = New System.Windows.Forms.ToolStripButton()
        Me.btnAutoJoin = New System.Windows.Forms.ToolStripButton()
        Me.btnQuoteOnlySpaces = New System.Windows.Forms.ToolStripButton()
        Me.btnIncludeSchema = New System.Windows.Forms.ToolStripButton()
        Me.MenuSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.lblCommandType = New System.Windows.Forms.ToolStripLabel()
        Me.cboCommand = New System.Windows.Forms.ToolStripComboBox()
        Me.lblTarget = New System.Windows.Forms.ToolStripLabel()
        Me.cboTarget = New System.Windows.Forms.ToolStripComboBox()
        Me.cboDistinct = New System.Windows.Forms.ToolStripButton()
        Me.lblTop = New System.Windows.Forms.ToolStripLabel()
        Me.txtTop = New System.Windows.Forms.ToolStripTextBox()
        Me.btnFunctions = New System.Windows.Forms.ToolStripButton()
        Me.MenuSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnSql = New System.Windows.Forms.ToolStripDropDownButton()
        Me.btnGenerateSQL = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnValidate = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnCopySQL = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnImportSql = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnFormatSql = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnExecute = New System.Windows.Forms.ToolStripButton()
        Me.btnCancelQuery = New System.Windows.Forms.ToolStripButton()
        Me.btnClear = New System.Windows.Forms.ToolStripButton()
        Me.MenuSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.lblLanguage = New System.Windows.Forms.ToolStripLabel()
        Me.cboLanguage = New System.Windows.Forms.ToolStripComboBox()
        Me.btnHelp = New System.Windows.Forms.ToolStripButton()
        Me.tree = New System.Windows.Forms.TreeView()
        Me.treeImages = New System.Windows.Forms.ImageList(Me._components)
        Me.status = New System.Windows.Forms.StatusStrip()
        Me.statusProgramLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.statusLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.statusHostLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.statusDatabaseLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.statusUserLabel = New System.Windows.Forms.ToolStripStatusLabel()
        Me.splitOuter = New System.Windows.Forms.SplitContainer()
        Me.splitMain = New System.Windows.Forms.SplitContainer()
        Me.diagram = New DiagramCanvas()
        Me.splitLower = New System.Windows.Forms.SplitContainer()
        Me.grid = New IxviVik.BufferedDataGridView()
        Me.ColTable = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColField = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColAlias = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColUpdateValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColAggregate = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.ColGroupBy = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.ColFilter = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColOrFilter = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColHaving = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColOrHaving = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColSort = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.ColSortOrder = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.ColVisible = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.editor = New SqlEditorControl()
        Me.Toolbar.SuspendLayout()
        Me.status.SuspendLayout()
        CType(Me.splitOuter, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitOuter.Panel1.SuspendLayout()
        Me.splitOuter.Panel2.SuspendLayout()
        Me.splitOuter.SuspendLayout()
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitMain.Panel1.SuspendLayout()
        Me.splitMain.Panel2.SuspendLayout()
        Me.splitMain.SuspendLayout()
        CType(Me.splitLower, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.splitLower.Panel1.SuspendLayout()
        Me.splitLower.Panel2.SuspendLayout()
        Me.splitLower.SuspendLayout()
        CType(Me.grid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Toolbar
        '
        Me.Toolbar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.Toolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuSeparator1, Me.btnFile, Me.btnConnect, Me.btnRefreshTree, Me.MenuSeparator2, Me.btnAddTables, Me.btnAutoJoin, Me.btnQuoteOnlySpaces, Me.btnIncludeSchema, Me.MenuSeparator3, Me.lblCommandType, Me.cboCommand, Me.lblTarget, Me.cboTarget, Me.cboDistinct, Me.lblTop, Me.txtTop, Me.btnFunctions, Me.MenuSeparator4, Me.btnSql, Me.MenuSeparator5, Me.btnExecute, Me.btnCancelQuery, Me.btnClear, Me.MenuSeparator6, Me.lblLanguage, Me.cboLanguage, Me.btnHelp})
        Me.Toolbar.Location = New System.Drawing.Point(0, 0)
        Me.Toolbar.Name = "tool"
        Me.Toolbar.Size = New System.Drawing.Size(1775, 25)
        Me.Toolbar.TabIndex = 0
        '
        'MenuSeparator1
        '
        Me.MenuSeparator1.Name = "TsSep1"
        Me.MenuSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'btnFile
        '
        Me.btnFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnNewSession, Me.MenuSeparator7, Me.btnOpenSession, Me.MenuSeparator8, Me.btnSaveSession, Me.MenuSeparator11, Me.btnCreate, Me.MenuSeparator12, Me.btnImportData, Me.btnExportData, Me.MenuSeparator13, Me.btnExecuteProfiler, Me.MenuSeparator14, Me.btnExit})
        Me.btnFile.Image = CType(resources.GetObject("btnFile.Image"), System.Drawing.Image)
        Me.btnFile.Name = "btnFile"
        Me.btnFile.Size = New System.Drawing.Size(54, 22)
        Me.btnFile.Text = "File"
        Me.btnFile.ToolTipText = "File menu"
        '
        'btnNewSession
        '
        Me.btnNewSession.Name = "btnNewSession"
        Me.btnNewSession.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.btnNewSession.Size = New System.Drawing.Size(162, 22)
        Me.btnNewSession.Text = "New session"
        Me.btnNewSession.ToolTipText = "Start a new session, which clears the workspace"
        '
        'MenuSeparator7
        '
        Me.MenuSeparator7.Name = "TsSep7"
        Me.MenuSeparator7.Size = New System.Drawing.Size(159, 6)
        '
        'btnOpenSession
        '
        Me.btnOpenSession.Name = "btnOpenSession"
        Me.btnOpenSession.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.btnOpenSession.Size = New System.Drawing.Size(162, 22)
        Me.btnOpenSession.Text = "Open session ..."
        Me.btnOpenSession.ToolTipText = "Open a session"
        '
        'MenuSeparator8
        '
        Me.MenuSeparator8.Name = "TsSep8"
        Me.MenuSeparator8.Size = New System.Drawing.Size(159, 6)
        '
        'btnSaveSession
        '
        Me.btnSaveSession.Name = "btnSaveSession"
        Me.btnSaveSession.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.btnSaveSession.Size = New System.Drawing.Size(162, 22)
        Me.btnSaveSession.Text = "Save session ..."
        Me.btnSaveSession.ToolTipText = "Save the session"
        '
        'MenuSeparator11
        '
        Me.MenuSeparator11.Name = "TsSep11"
        Me.MenuSeparator11.Size = New System.Drawing.Size(159, 6)
        '
        'btnCreate
        '
        Me.btnCreate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnCreateDatabase, Me.btnCreateTable, Me.btnCreateIndex, Me.btnCreateView})
        Me.btnCreate.Name = "btnCreate"
        Me.btnCreate.Size = New System.Drawing.Size(162, 22)
        Me.btnCreate.Text = "Create"
        '
        'btnCreateDatabase
        '
        Me.btnCreateDatabase.Name = "btnCreateDatabase"
        Me.btnCreateDatabase.Size = New System.Drawing.Size(122, 22)
        Me.btnCreateDatabase.Text = "Database..."
        '
        'btnCreateTable
        '
        Me.btnCreateTable.Name = "btnCreateTable"
        Me.btnCreateTable.Size = New System.Drawing.Size(122, 22)
        Me.btnCreateTable.Text = "Table ..."
        '
        'btnCreateIndex
        '
        Me.btnCreateIndex.Name = "btnCreateIndex"
        Me.btnCreateIndex.Size = New System.Drawing.Size(122, 22)
        Me.btnCreateIndex.Text = "Index ..."
        '
        'btnCreateView
        '
        Me.btnCreateView.Name = "btnCreateView"
        Me.btnCreateView.Size = New System.Drawing.Size(122, 22)
        Me.btnCreateView.Text = "View ..."
        '
        'MenuSeparator12
        '
        Me.MenuSeparator12.Name = "TsSep12"
        Me.MenuSeparator12.Size = New System.Drawing.Size(159, 6)
        '
        'btnImportData
        '
        Me.btnImportData.Name = "btnImportData"
        Me.btnImportData.Size = New System.Drawing.Size(162, 22)
        Me.btnImportData.Text = "Import data ..."
        '
        'btnExportData
        '
        Me.btnExportData.Name = "btnExportData"
        Me.btnExportData.Size = New System.Drawing.Size(162, 22)
        Me.btnExportData.Text = "Export data ..."
        '
        'MenuSeparator13
        '
        Me.MenuSeparator13.Name = "TsSep13"
        Me.MenuSeparator13.Size = New System.Drawing.Size(159, 6)
        '
        'btnExecuteProfiler
        '
        Me.btnExecuteProfiler.Name = "btnExecuteProfiler"
        Me.btnExecuteProfiler.Size = New System.Drawing.Size(162, 22)
        Me.btnExecuteProfiler.Text = "Execute Profiler"
        '
        'MenuSeparator14
        '
        Me.MenuSeparator14.Name = "TsSep14"
        Me.MenuSeparator14.Size = New System.Drawing.Size(159, 6)
        '
        'btnExit
        '
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(162, 22)
        Me.btnExit.Text = "Exit"
        '
        'btnConnect
        '
        Me.btnConnect.Image = CType(resources.GetObject("btnConnect.Image"), System.Drawing.Image)
        Me.btnConnect.Name = "btnConnect"
        Me.btnConnect.Size = New System.Drawing.Size(73, 22)
        Me.btnConnect.Text = "C&onnect"
        '
        'btnRefreshTree
        '
        Me.btnRefreshTree.Image = CType(resources.GetObject("btnRefreshTree.Image"), System.Drawing.Image)
        Me.btnRefreshTree.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnRefreshTree.Name = "btnRefreshTree"
        Me.btnRefreshTree.Size = New System.Drawing.Size(79, 22)
        Me.btnRefreshTree.Text = "Refresh"
        Me.btnRefreshTree.ToolTipText = "Refresh object tree"
        '
        'MenuSeparator2
        '
        Me.MenuSeparator2.Name = "TsSep2"
        Me.MenuSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'btnAddTables
        '
        Me.btnAddTables.Image = Global.ToolbarImages.table_insert
        Me.btnAddTables.Name = "btnAddTables"
        Me.btnAddTables.Size = New System.Drawing.Size(76, 22)
        Me.btnAddTables.Text = "&Tables..."
        '
        'btnAutoJoin
        '
        Me.btnAutoJoin.Image = Global.ToolbarImages.sql_join_left
        Me.btnAutoJoin.Name = "btnAutoJoin"
        Me.btnAutoJoin.Size = New System.Drawing.Size(108, 22)
        Me.btnAutoJoin.Text = "Auto-&Join..."
        '
        'btnQuoteOnlySpaces
        '
        Me.btnQuoteOnlySpaces.Checked = True
        Me.btnQuoteOnlySpaces.CheckOnClick = True
        Me.btnQuoteOnlySpaces.CheckState = System.Windows.Forms.CheckState.Checked
        Me.btnQuoteOnlySpaces.Image = Global.ToolbarImages.regular_expression_delimiter
        Me.btnQuoteOnlySpaces.Name = "btnQuoteOnlySpaces"
        Me.btnQuoteOnlySpaces.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.btnQuoteOnlySpaces.Size = New System.Drawing.Size(89, 22)
        Me.btnQuoteOnlySpaces.Text = "Q&uotes..."
        Me.btnQuoteOnlySpaces.ToolTipText = "Only quote keywords and fields containing spaces"
        '
        'btnIncludeSchema
        '
        Me.btnIncludeSchema.CheckOnClick = True
        Me.btnIncludeSchema.Name = "btnIncludeSchema"
        Me.btnIncludeSchema.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.btnIncludeSchema.Size = New System.Drawing.Size(74, 22)
        Me.btnIncludeSchema.Text = "&Schema"
        Me.btnIncludeSchema.ToolTipText = "Include schema in object references (ie schema.mytable)"
        '
        'MenuSeparator3
        '
        Me.MenuSeparator3.Name = "TsSep3"
        Me.MenuSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'lblCommandType
        '
        Me.lblCommandType.Image = Global.ToolbarImages.sql_join_inner
        Me.lblCommandType.Name = "lblCommandType"
        Me.lblCommandType.Size = New System.Drawing.Size(50, 22)
        Me.lblCommandType.Text = "Select"
        '
        'cboCommand
        '
        Me.cboCommand.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCommand.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cboCommand.Items.AddRange(New Object() {"SELECT", "UPDATE", "DELETE"})
        Me.cboCommand.Name = "cboCommand"
        Me.cboCommand.Size = New System.Drawing.Size(121, 25)
        '
        'lblTarget
        '
        Me.lblTarget.Name = "lblTarget"
        Me.lblTarget.Size = New System.Drawing.Size(43, 22)
        Me.lblTarget.Text = "Target"
        '
        'cboTarget
        '
        Me.cboTarget.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTarget.Enabled = False
        Me.cboTarget.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cboTarget.Name = "cboTarget"
        Me.cboTarget.Size = New System.Drawing.Size(121, 25)
        Me.cboTarget.ToolTipText = "Target table in INSERT and UPDATE statements"
        '
        'cboDistinct
        '
        Me.cboDistinct.CheckOnClick = True
        Me.cboDistinct.Name = "cboDistinct"
        Me.cboDistinct.Size = New System.Drawing.Size(62, 22)
        Me.cboDistinct.Text = "DISTINCT"
        '
        'lblTop
        '
        Me.lblTop.Name = "lblTop"
        Me.lblTop.Size = New System.Drawing.Size(32, 22)
        Me.lblTop.Text = "Limit"
        '
        'txtTop
        '
        Me.txtTop.Name = "txtTop"
        Me.txtTop.Size = New System.Drawing.Size(50, 25)
        Me.txtTop.ToolTipText = "SQL Limit, ie data 'TOP ..'"
        '
        'btnFunctions
        '
        Me.btnFunctions.Image = Global.ToolbarImages.sqlfunction
        Me.btnFunctions.Name = "btnFunctions"
        Me.btnFunctions.Size = New System.Drawing.Size(72, 22)
        Me.btnFunctions.Text = "F&unctions"
        '
        'MenuSeparator4
        '
        Me.MenuSeparator4.Name = "TsSep4"
        Me.MenuSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'btnSql
        '
        Me.btnSql.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnGenerateSQL, Me.btnValidate, Me.MenuSeparator9, Me.btnCopySQL, Me.MenuSeparator10, Me.btnImportSql, Me.btnFormatSql})
        Me.btnSql.Image = Global.ToolbarImages.check_boxes
        Me.btnSql.Name = "btnSql"
        Me.btnSql.Size = New System.Drawing.Size(57, 22)
        Me.btnSql.Text = "S&QL"
        '
        'btnGenerateSQL
        '
        Me.btnGenerateSQL.Name = "btnGenerateSQL"
        Me.btnGenerateSQL.Size = New System.Drawing.Size(195, 22)
        Me.btnGenerateSQL.Text = "(Re-)Generate"
        '
        'btnValidate
        '
        Me.btnValidate.Name = "btnValidate"
        Me.btnValidate.Size = New System.Drawing.Size(195, 22)
        Me.btnValidate.Text = "Validate"
        '
        'MenuSeparator9
        '
        Me.MenuSeparator9.Name = "TsSqp9"
        Me.MenuSeparator9.Size = New System.Drawing.Size(192, 6)
        '
        'btnCopySQL
        '
        Me.btnCopySQL.Name = "btnCopySQL"
        Me.btnCopySQL.Size = New System.Drawing.Size(195, 22)
        Me.btnCopySQL.Text = "Copy to clipboard"
        '
        'MenuSeparator10
        '
        Me.MenuSeparator10.Name = "TsSep10"
        Me.MenuSeparator10.Size = New System.Drawing.Size(192, 6)
        '
        'btnImportSql
        '
        Me.btnImportSql.Name = "btnImportSql"
        Me.btnImportSql.Size = New System.Drawing.Size(195, 22)
        Me.btnImportSql.Text = "Import SQL ..."
        '
        'btnFormatSql
        '
        Me.btnFormatSql.Checked = True
        Me.btnFormatSql.CheckOnClick = True
        Me.btnFormatSql.CheckState = System.Windows.Forms.CheckState.Checked
        Me.btnFormatSql.Name = "btnFormatSql"
        Me.btnFormatSql.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.btnFormatSql.Size = New System.Drawing.Size(195, 22)
        Me.btnFormatSql.Text = "Format SQL"
        '
        'MenuSeparator5
        '
        Me.MenuSeparator5.Name = "TsSep5"
        Me.MenuSeparator5.Size = New System.Drawing.Size(6, 25)
        '
        'btnExecute
        '
        Me.btnExecute.Image = Global.ToolbarImages.script_go
        Me.btnExecute.Name = "btnExecute"
        Me.btnExecute.Size = New System.Drawing.Size(94, 22)
        Me.btnExecute.Text = "E&xecute"
        Me.btnExecute.ToolTipText = "Execute SQL on a database"
        '
        'btnCancelQuery
        '
        Me.btnCancelQuery.Enabled = False
        Me.btnCancelQuery.Image = Global.ToolbarImages.script_red
        Me.btnCancelQuery.Name = "btnCancelQuery"
        Me.btnCancelQuery.Size = New System.Drawing.Size(101, 22)
        Me.btnCancelQuery.Text = "Cance&l query"
        Me.btnCancelQuery.ToolTipText = "Cancel current query"
        '
        'btnClear
        '
        Me.btnClear.Image = Global.ToolbarImages.script
        Me.btnClear.Name = "btnClear"
        Me.btnClear.Size = New System.Drawing.Size(95, 22)
        Me.btnClear.Text = "Clea&r SQL"
        '
        'MenuSeparator6
        '
        Me.MenuSeparator6.Name = "TsSep6"
        Me.MenuSeparator6.Size = New System.Drawing.Size(6, 25)
        '
        'lblLanguage
        '
        Me.lblLanguage.Image = CType(resources.GetObject("lblLanguage.Image"), System.Drawing.Image)
        Me.lblLanguage.Name = "lblLanguage"
        Me.lblLanguage.Size = New System.Drawing.Size(62, 22)
        Me.lblLanguage.Text = "Language"
        '
        'cboLanguage
        '
        Me.cboLanguage.AutoSize = False
        Me.cboLanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLanguage.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.cboLanguage.Items.AddRange(New Object() {"TSQL", "SQLite"})
        Me.cboLanguage.Name = "cboLanguage"
        Me.cboLanguage.Size = New System.Drawing.Size(100, 23)
        '
        'btnHelp
        '
        Me.btnHelp.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.btnHelp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnHelp.Image = CType(resources.GetObject("btnHelp.Image"), System.Drawing.Image)
        Me.btnHelp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(23, 22)
        '
        'tree
        '
        Me.tree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tree.HideSelection = False
        Me.tree.ImageIndex = 0
        Me.tree.ImageList = Me.treeImages
        Me.tree.Location = New System.Drawing.Point(0, 0)
        Me.tree.Name = "tree"
        Me.tree.SelectedImageIndex = 0
        Me.tree.Size = New System.Drawing.Size(192, 612)
        Me.tree.TabIndex = 0
        '
        'treeImages
        '
        Me.treeImages.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.treeImages.ImageSize = New System.Drawing.Size(16, 16)
        Me.treeImages.TransparentColor = System.Drawing.Color.Transparent
        '
        'status
        '
        Me.status.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.statusProgramLabel, Me.statusLabel, Me.statusHostLabel, Me.statusDatabaseLabel, Me.statusUserLabel})
        Me.status.Location = New System.Drawing.Point(0, 637)
        Me.status.Name = "status"
        Me.status.Size = New System.Drawing.Size(1775, 24)
        Me.status.TabIndex = 2
        '
        'statusProgramLabel
        '
        Me.statusProgramLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Right
        Me.statusProgramLabel.Name = "statusProgramLabel"
        Me.statusProgramLabel.Size = New System.Drawing.Size(106, 19)
        Me.statusProgramLabel.Text = "TORRARIO-SQL Designer"
        '
        'statusLabel
        '
        Me.statusLabel.Name = "statusLabel"
        Me.statusLabel.Size = New System.Drawing.Size(1480, 19)
        Me.statusLabel.Spring = True
        Me.statusLabel.Text = "Ready"
        Me.statusLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'statusHostLabel
        '
        Me.statusHostLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.statusHostLabel.Name = "statusHostLabel"
        Me.statusHostLabel.Size = New System.Drawing.Size(47, 19)
        Me.statusHostLabel.Text = "HostXXX"
        '
        'statusDatabaseLabel
        '
        Me.statusDatabaseLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.statusDatabaseLabel.Name = "statusDatabaseLabel"
        Me.statusDatabaseLabel.Size = New System.Drawing.Size(70, 19)
        Me.statusDatabaseLabel.Text = "Database"
        '
        'statusUserLabel
        '
        Me.statusUserLabel.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.Left
        Me.statusUserLabel.Name = "statusUserLabel"
        Me.statusUserLabel.Size = New System.Drawing.Size(57, 19)
        Me.statusUserLabel.Text = "UserXXX"
        '
        'splitOuter
        '
        Me.splitOuter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitOuter.Location = New System.Drawing.Point(0, 25)
        Me.splitOuter.Name = "splitOuter"
        '
        'splitOuter.Panel1
        '
        Me.splitOuter.Panel1.Controls.Add(Me.tree)
        Me.splitOuter.Panel1MinSize = 180
        '
        'splitOuter.Panel2
        '
        Me.splitOuter.Panel2.Controls.Add(Me.splitMain)
        Me.splitOuter.Size = New System.Drawing.Size(1775, 612)
        Me.splitOuter.SplitterDistance = 192
        Me.splitOuter.TabIndex = 1
        '
        'splitMain
        '
        Me.splitMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitMain.Location = New System.Drawing.Point(0, 0)
        Me.splitMain.Name = "splitMain"
        Me.splitMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitMain.Panel1
        '
        Me.splitMain.Panel1.Controls.Add(Me.diagram)
        '
        'splitMain.Panel2
        '
        Me.splitMain.Panel2.Controls.Add(Me.splitLower)
        Me.splitMain.Size = New System.Drawing.Size(1579, 612)
        Me.splitMain.SplitterDistance = 237
        Me.splitMain.TabIndex = 0
        '
        'diagram
        '
        Me.diagram.AllowDrop = True
        Me.diagram.AutoScroll = True
        Me.diagram.BackColor = System.Drawing.Color.WhiteSmoke
        Me.diagram.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.diagram.Dock = System.Windows.Forms.DockStyle.Fill
        Me.diagram.Location = New System.Drawing.Point(0, 0)
        Me.diagram.Name = "diagram"
        Me.diagram.Size = New System.Drawing.Size(1579, 237)
        Me.diagram.TabIndex = 0
        '
        'splitLower
        '
        Me.splitLower.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splitLower.Location = New System.Drawing.Point(0, 0)
        Me.splitLower.Name = "splitLower"
        Me.splitLower.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splitLower.Panel1
        '
        Me.splitLower.Panel1.Controls.Add(Me.grid)
        '
        'splitLower.Panel2
        '
        Me.splitLower.Panel2.Controls.Add(Me.editor)
        Me.splitLower.Size = New System.Drawing.Size(1579, 371)
        Me.splitLower.SplitterDistance = 260
        Me.splitLower.TabIndex = 0
        '
        'grid
        '
        Me.grid.AllowDrop = True
        Me.grid.AllowUserToAddRows = False
        Me.grid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColTable, Me.ColField, Me.ColAlias, Me.ColUpdateValue, Me.ColAggregate, Me.ColGroupBy, Me.ColFilter, Me.ColOrFilter, Me.ColHaving, Me.ColOrHaving, Me.ColSort, Me.ColSortOrder, Me.ColVisible})
        Me.grid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grid.Location = New System.Drawing.Point(0, 0)
        Me.grid.Name = "grid"
        Me.grid.RowHeadersVisible = False
        Me.grid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grid.Size = New System.Drawing.Size(1579, 260)
        Me.grid.TabIndex = 0
        '
        'ColTable
        '
        Me.ColTable.HeaderText = "Table"
        Me.ColTable.Name = "ColTable"
        Me.ColTable.ReadOnly = True
        Me.ColTable.Width = 105
        '
        'ColField
        '
        Me.ColField.HeaderText = "Field"
        Me.ColField.Name = "ColField"
        Me.ColField.Width = 210
        '
        'ColAlias
        '
        Me.ColAlias.HeaderText = "Alias"
        Me.ColAlias.Name = "ColAlias"
        '
        'ColUpdateValue
        '
        Me.ColUpdateValue.HeaderText = "Value"
        Me.ColUpdateValue.Name = "ColUpdateValue"
        Me.ColUpdateValue.Visible = False
        Me.ColUpdateValue.Width = 180
        '
        'ColAggregate
        '
        Me.ColAggregate.HeaderText = "Function"
        Me.ColAggregate.Items.AddRange(New Object() {"", "Count", "Sum", "Avg", "Min", "Max"})
        Me.ColAggregate.Name = "ColAggregate"
        Me.ColAggregate.Width = 80
        '
        'ColGroupBy
        '
        Me.ColGroupBy.HeaderText = "Group"
        Me.ColGroupBy.Name = "ColGroupBy"
        Me.ColGroupBy.Width = 70
        '
        'ColFilter
        '
        Me.ColFilter.HeaderText = "Filter"
        Me.ColFilter.Name = "ColFilter"
        Me.ColFilter.Width = 150
        '
        'ColOrFilter
        '
        Me.ColOrFilter.HeaderText = "Or"
        Me.ColOrFilter.Name = "ColOrFilter"
        Me.ColOrFilter.Width = 140
        '
        'ColHaving
        '
        Me.ColHaving.HeaderText = "Having"
        Me.ColHaving.Name = "ColHaving"
        Me.ColHaving.Width = 140
        '
        'ColOrHaving
        '
        Me.ColOrHaving.HeaderText = "Or"
        Me.ColOrHaving.Name = "ColOrHaving"
        Me.ColOrHaving.Width = 140
        '
        'ColSort
        '
        Me.ColSort.HeaderText = "Sort"
        Me.ColSort.Items.AddRange(New Object() {"", "Asc", "Desc"})
        Me.ColSort.Name = "ColSort"
        Me.ColSort.Width = 80
        '
        'ColSortOrder
        '
        Me.ColSortOrder.HeaderText = "#"
        Me.ColSortOrder.Name = "ColSortOrder"
        Me.ColSortOrder.ReadOnly = True
        Me.ColSortOrder.Visible = False
        Me.ColSortOrder.Width = 45
        '
        'ColVisible
        '
        Me.ColVisible.HeaderText = "Show"
        Me.ColVisible.Name = "ColVisible"
        Me.ColVisible.Width = 60
        '
        'editor
        '
        Me.editor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.editor.Location = New System.Drawing.Point(0, 0)
        Me.editor.Name = "editor"
        Me.editor.Size = New System.Drawing.Size(1579, 107)
        Me.editor.EditorText = ""
        Me.editor.HighlightingEnabled = True
        Me.editor.TabIndex = 0
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1775, 661)
        Me.Controls.Add(Me.splitOuter)
        Me.Controls.Add(Me.status)
        Me.Controls.Add(Me.Toolbar)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MinimumSize = New System.Drawing.Size(1100, 700)
        Me.Name = "MainForm"
        Me.Text = "TORRARIO-SQL Designer"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.Toolbar.ResumeLayout(False)
        Me.Toolbar.PerformLayout()
        Me.status.ResumeLayout(False)
        Me.status.PerformLayout()
        Me.splitOuter.Panel1.ResumeLayout(False)
        Me.splitOuter.Panel2.ResumeLayout(False)
        CType(Me.splitOuter, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitOuter.ResumeLayout(False)
        Me.splitMain.Panel1.ResumeLayout(False)
        Me.splitMain.Panel2.ResumeLayout(False)
        CType(Me.splitMain, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitMain.ResumeLayout(False)
        Me.splitLower.Panel1.ResumeLayout(False)
        Me.splitLower.Panel2.ResumeLayout(False)
        CType(Me.splitLower, System.ComponentModel.ISupportInitialize).EndInit()
        Me.splitLower.ResumeLayout(False)
        CType(Me.grid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
