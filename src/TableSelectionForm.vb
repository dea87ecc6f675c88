Partial Friend NotInheritable Class TableSelectionForm
    Inherits System.Windows.Forms.Form

    Private allTables As List(Of TableInfo)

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
            Return list.CheckedItems.Cast(Of TableInfo)().ToList()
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
        ' Checks are remembered by QualifiedName, ignoring case, because Clear drops them with the
        ' items.
        Dim checked = list.CheckedItems.Cast(Of TableInfo)()
        Dim checkedNames = New HashSet(Of String)(checked.[Select](Function(t) t.QualifiedName),
                                                  StringComparer.OrdinalIgnoreCase)
        list.Items.Clear()

        ' A blank search shows all tables; otherwise the trimmed text is a case-insensitive
        ' substring match, so "ord" finds "dbo.Orders".
        For Each table In allTables.
                Where(Function(z) String.IsNullOrWhiteSpace(txtSearch.Text) OrElse
                                    z.QualifiedName.IndexOf(txtSearch.Text.Trim(), StringComparison.OrdinalIgnoreCase) >= 0)

            Dim index As Integer = list.Items.Add(table, checkedNames.Contains(table.QualifiedName))
        Next
    End Sub
End Class
