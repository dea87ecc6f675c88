Partial Friend NotInheritable Class TableSelectionForm
    Inherits System.Windows.Forms.Form

    Private allTables As List(Of TableInfo)
    ' Checks are remembered by QualifiedName, ignoring case, so a table the search hides keeps its
    ' check.
    Private ReadOnly checkedNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New()
        InitializeComponent()
        ApplyLocalization()
        allTables = New List(Of TableInfo)()
    End Sub

    Public Sub New(ByVal schema As DatabaseSchema, ByVal queryTables As IEnumerable(Of QueryTable))
        Me.New()
        allTables = schema.Tables.ToList()
        ' Runs the filter once with the empty search box so every schema table is listed before
        ' the user types.
        txtSearch_TextChanged(Nothing, EventArgs.Empty)
    End Sub

    Public ReadOnly Property CheckedTables As List(Of TableInfo)
        Get
            Return allTables.Where(Function(t) checkedNames.Contains(t.QualifiedName)).ToList()
        End Get
    End Property

    Private Sub ApplyLocalization()
        Text = _
            Localizer.Translate(StringTable.ReadString(42188), Text)
        btnOk.Text = _
            Localizer.Translate(StringTable.ReadString(42217), btnOk.Text)
        btnCancel.Text = _
            Localizer.Translate(StringTable.ReadString(35424), btnCancel.Text)
    End Sub

    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtSearch.TextChanged
        list.Items.Clear()

        ' A blank search shows all tables; otherwise the trimmed text is a case-insensitive
        ' substring match, so "ord" finds "dbo.Orders".
        For Each table In allTables.
                Where(Function(z) String.IsNullOrWhiteSpace(txtSearch.Text) OrElse
                                    z.QualifiedName.IndexOf(txtSearch.Text.Trim(), StringComparison.OrdinalIgnoreCase) >= 0)

            list.Items.Add(table, checkedNames.Contains(table.QualifiedName))
        Next
    End Sub

    Private Sub list_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) Handles list.ItemCheck
        Dim name As String = CType(list.Items(e.Index), TableInfo).QualifiedName
        If e.NewValue = CheckState.Checked Then
            checkedNames.Add(name)
        Else
            checkedNames.Remove(name)
        End If
    End Sub
End Class
