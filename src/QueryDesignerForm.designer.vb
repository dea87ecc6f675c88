<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend NotInheritable Class QueryDesignerForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents diagram As DiagramCanvas
    Friend WithEvents editor As SqlEditorControl

    Private _components As System.ComponentModel.IContainer

    Friend WithEvents Toolbar As System.Windows.Forms.ToolStrip
    Friend WithEvents btnConnect As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnAddTables As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnAutoJoin As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnFunctions As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSql As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnValidate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnImportSql As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnFormatSql As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnExecute As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnCancelQuery As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnClear As System.Windows.Forms.ToolStripButton
    Friend WithEvents cboDistinct As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnQuoteOnlySpaces As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnIncludeSchema As System.Windows.Forms.ToolStripButton
    Friend WithEvents txtTop As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents cboCommand As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents cboTarget As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents lblCommandType As System.Windows.Forms.ToolStripLabel
    Friend WithEvents lblTarget As System.Windows.Forms.ToolStripLabel
    Friend WithEvents lblTop As System.Windows.Forms.ToolStripLabel
    Friend WithEvents lblLanguage As System.Windows.Forms.ToolStripLabel
    Friend WithEvents cboLanguage As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents tree As System.Windows.Forms.TreeView
    Friend WithEvents treeImages As System.Windows.Forms.ImageList
    Friend WithEvents grid As IxviVik.BufferedDataGridView
    Friend WithEvents status As System.Windows.Forms.StatusStrip
    Friend WithEvents statusLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents statusProgramLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents statusHostLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents statusDatabaseLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents statusUserLabel As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents splitOuter As System.Windows.Forms.SplitContainer
    Friend WithEvents splitMain As System.Windows.Forms.SplitContainer
    Friend WithEvents splitLower As System.Windows.Forms.SplitContainer
    Friend WithEvents MenuSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnFile As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnNewSession As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnOpenSession As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnSaveSession As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnGenerateSQL As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnCopySQL As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnImportData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnExportData As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSeparator13 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnRefreshTree As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnCreate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnCreateDatabase As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnCreateTable As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnCreateIndex As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnCreateView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColTable As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColField As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColAlias As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColUpdateValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColAggregate As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents ColGroupBy As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents ColFilter As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColOrFilter As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColHaving As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColOrHaving As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColSort As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents ColSortOrder As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ColVisible As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents btnExecuteProfiler As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSeparator14 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnHelp As System.Windows.Forms.ToolStripButton

    Private ReadOnly _query As New QueryDefinition()
    Private _connection As ConnectionInfo
    Private _schema As DatabaseSchema
    Private _isLoading As Boolean
    Private _dragRowIndex As Integer = -1
    Private _dropTargetIndex As Integer = -1
    Private _dropAfterTarget As Boolean
    Private _dragStartPoint As System.Drawing.Point
    Private _dragRectangle As System.Drawing.Rectangle = System.Drawing.Rectangle.Empty
    Private _runningQuery As CancellableQuery
    Private _layoutRestored As Boolean
    Private _isSyncing As Boolean
    Private _documentPath As String = String.Empty
    Private _isDirty As Boolean
    Private _tableDialogs As TableDialogController = Nothing
    Private _contextMenu As System.Windows.Forms.ContextMenuStrip = Nothing
    Private _contextEditTableItem As System.Windows.Forms.ToolStripMenuItem = Nothing
    Private _contextAddToDiagramItem As System.Windows.Forms.ToolStripMenuItem = Nothing
    Private _contextDeleteItem As System.Windows.Forms.ToolStripMenuItem = Nothing

    Public Sub New()
        InitializeComponent()
        SetupGrid()
        Localizer.SetLanguage(IxviVik.UiSettingsStore.LoadLanguageName())
        ApplyLocalizedText()
        InitializeOptions()
        diagram.SetQuery(_query)
        editor.SetSchema(_schema, _query, DialectCatalog.ResolveDialectOrDefault(_connection))
        UpdateStatus()
        _tableDialogs = TableDialogController.Create(Me, AddressOf GetConnectionInfo, AddressOf ConnectToDatabase)
        BuildContextMenu()
    End Sub
End Class
