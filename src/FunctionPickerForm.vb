Imports IxviVik

Partial Friend NotInheritable Class FunctionPickerForm

    Private _dialect As DatabaseDialect
    Private ReadOnly _functions As New List(Of SqlFunctionInfo)
    Private _initializedLayout As Boolean

    Public ReadOnly Property SelectedSyntax As String
        Get
            ' This returns empty when nothing is selected or the Tag is not a SqlFunctionInfo.
            ' ItemActivated relies on that to refuse closing.
            If lstFunctions.SelectedItems.Count = 0 Then
                Return String.Empty
            End If

            Dim fn = TryCast(lstFunctions.SelectedItems(0).Tag, SqlFunctionInfo)
            Return If(fn Is Nothing, String.Empty, GetSyntax(fn))
        End Get
    End Property

    Public Sub New()
        _dialect = DatabaseDialect.SqlServer
        InitializeComponent()
    End Sub

    Public Sub New(dialect As DatabaseDialect)
        ' Me.New runs InitializeComponent and sets SqlServer first, and then the given dialect
        ' replaces it. The dialect must be set before Load, because SetupDialog reads it.
        Me.New()
        _dialect = dialect
    End Sub

    Private Sub OnLoad(sender As Object, e As EventArgs) Handles MyBase.Load
        SetupDialog()
    End Sub

    ' Entry point for post-construction setup; invoked from OnLoad event handler.
    Private Sub SetupDialog()
        ' Setup runs only once per instance, even if Load is raised again.
        If _initializedLayout Then
            Return
        End If

        _initializedLayout = True

        ApplyLocalizedText()
        Text = String.Format(Localizer.GetText(StringTable.ReadString(37459), StringTable.ReadString(37486)), DialectNames.GetDialectName(_dialect))
        ConfigureListView()
        LoadFunctions()
        PopulateList()
        txtSearch.Focus()
    End Sub

    Private Sub LoadFunctions()
        _functions.Clear()

        Dim items As List(Of SqlFunctionInfo) = DialectCatalog.GetSortedSnippets(_dialect)
        If items Is Nothing Then
            Return
        End If

        For Each fn In items
            ' Null entries are dropped so that later code can dereference fn without checks.
            If fn Is Nothing Then
                Continue For
            End If

            _functions.Add(fn)
        Next
    End Sub

    Private Sub ConfigureListView()
        lstFunctions.BeginUpdate()
        Try
            lstFunctions.View = View.Details
            lstFunctions.FullRowSelect = True
            lstFunctions.GridLines = True
            lstFunctions.HideSelection = False

            ' The columns set in the designer are replaced here with three columns.
            ' PopulateList adds exactly two sub-items per row to match them.
            lstFunctions.Columns.Clear()
            lstFunctions.Columns.Add(Localizer.GetText(StringTable.ReadString(37523), "Function"), 140, HorizontalAlignment.Left)
            lstFunctions.Columns.Add(Localizer.GetText(StringTable.ReadString(13507), "Syntax"), 300, HorizontalAlignment.Left)
            lstFunctions.Columns.Add(Localizer.GetText(StringTable.ReadString(37540), "Category"), 120, HorizontalAlignment.Left)

        Finally
            lstFunctions.EndUpdate()
        End Try
    End Sub

    Private Sub PopulateList()
        ' TextChanged can fire before SetupDialog runs, so filtering is skipped until then.
        ' SetupDialog sets the flag before calling PopulateList, so its own call still goes
        ' through.
        If Not _initializedLayout Then Return

        Dim filter = txtSearch.Text.Trim()
        lstFunctions.BeginUpdate()
        Try
            lstFunctions.Items.Clear()

            For Each fn In _functions
                If MatchesFilter(fn, filter) Then
                    Dim item = New ListViewItem(SafeString(fn.Name))
                    item.SubItems.Add(GetSyntax(fn))
                    item.SubItems.Add(FormatCategory(fn))
                    item.Tag = fn

                    lstFunctions.Items.Add(item)
                End If
            Next

        Finally
            lstFunctions.EndUpdate()
        End Try

        ' Selecting the first row raises SelectedIndexChanged, which fills the description.
        ' When nothing matches, the description shows a message instead.
        If lstFunctions.Items.Count > 0 Then
            lstFunctions.Items(0).Selected = True
            lstFunctions.Items(0).Focused = True
            lstFunctions.EnsureVisible(0)
        Else
            txtDescription.Text = Localizer.GetText(StringTable.ReadString(37557), StringTable.ReadString(37590))
        End If
    End Sub

    Private Function MatchesFilter(fn As SqlFunctionInfo, filter As String) As Boolean
        ' A blank filter lists everything. The filter was already trimmed by the caller.
        If String.IsNullOrWhiteSpace(filter) Then Return True

        ' Matching is a case-insensitive ordinal substring test against the name, syntax,
        ' description, and localized category.
        If SafeString(fn.Name).IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse GetSyntax(fn).IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse GetDescription(fn).IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return True
        End If

        Return FormatCategory(fn).IndexOf(filter, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    Private Shared Function SafeString(value As String) As String
        Return If(value Is Nothing, String.Empty, value)
    End Function

    Private Function BuildFunctionCall(fn As SqlFunctionInfo, syntax As String) As String
        ' The function's own dialect is used when it has one; otherwise the dialog's dialect
        ' is used.
        Dim sourceLabel = If(fn.Dialect.HasValue, fn.Dialect.Value.ToString(), _dialect.ToString())
        Return StringTable.ReadString(13543) & sourceLabel & StringTable.ReadString(2112) & SafeString(fn.Name).ToUpperInvariant() & StringTable.ReadString(2112) & syntax
    End Function

    Private Function GetSyntax(fn As SqlFunctionInfo) As String
        Return DialectCatalog.FormatSyntax(fn)
    End Function

    Private Function GetDescription(fn As SqlFunctionInfo) As String
        Return DialectCatalog.FormatDescription(fn)
    End Function

    Private Function FormatCategory(fn As SqlFunctionInfo) As String
        Dim category = SafeString(fn.Category)
        If category.Length = 0 Then Return String.Empty
        ' The lookup key is a prefix plus the raw category, and the raw category is used when
        ' no translation exists.
        Return Localizer.GetText(StringTable.ReadString(37649) & category, category)
    End Function

    Private Sub SearchChanged(sender As Object, e As EventArgs) Handles txtSearch.TextChanged
        PopulateList()
    End Sub

    Private Sub SelectionChanged(sender As Object, e As EventArgs) Handles lstFunctions.SelectedIndexChanged
        If lstFunctions.SelectedItems.Count = 0 Then
            txtDescription.Clear()
            Return
        End If

        Dim fn = TryCast(lstFunctions.SelectedItems(0).Tag, SqlFunctionInfo)
        If fn Is Nothing Then
            txtDescription.Clear()
            Return
        End If

        Dim category = String.Format(Localizer.GetText(StringTable.ReadString(37684), StringTable.ReadString(37723)), DialectNames.GetDialectName(_dialect))
        txtDescription.Text = GetSyntax(fn) _
            & Environment.NewLine & Environment.NewLine _
            & GetDescription(fn) _
            & Environment.NewLine & Environment.NewLine _
            & category
    End Sub

    ''' <summary>
    ''' The list's double-click and the Insert button share this handler, and Enter also reaches
    ''' it through AcceptButton. The dialog closes with OK only when there is a non-blank
    ''' syntax; otherwise it stays open.
    ''' </summary>
    Private Sub ItemActivated(sender As Object, e As EventArgs) Handles lstFunctions.DoubleClick, btnInsert.Click
        If Not String.IsNullOrWhiteSpace(SelectedSyntax) Then
            DialogResult = DialogResult.OK
            Close()
        End If
    End Sub

    Private Sub ApplyLocalizedText()
        lblSearch.Text = Localizer.GetText(StringTable.ReadString(37776), "Search")
        btnInsert.Text = Localizer.GetText(StringTable.ReadString(37789), "Insert")
        btnCancel.Text = Localizer.GetText(StringTable.ReadString(35424), "Cancel")
    End Sub

End Class
