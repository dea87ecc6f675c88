Partial Friend NotInheritable Class JoinEditorForm

    Private editedJoin As QueryJoin

    Public Sub New()
        InitializeComponent()
        ApplyLocalization()
    End Sub

    Public Sub New(ByVal join As QueryJoin)
        Me.New()
        editedJoin = join
        lblJoin.Text = _
            join.LeftTable.DisplayName +
            StringTable.ReadString(2112) +
            join.LeftColumn +
            StringTable.ReadString(2187) +
            join.RightTable.DisplayName +
            StringTable.ReadString(2112) +
            join.RightColumn
        ' The combo item order must follow the join type numbering, since the value is used as the
        ' index both ways.
        cboType.SelectedIndex = join.JoinType
        txtCondition.Text = join.AdditionalCondition
    End Sub

    Private Sub ApplyLocalization()
        Text = _
            Localizer.Translate(StringTable.ReadString(42315), Text)
        lblType.Text = _
            Localizer.Translate(StringTable.ReadString(42344), lblType.Text)
        lblExtra.Text = _
            Localizer.Translate(StringTable.ReadString(42361), lblExtra.Text)
        btnCancel.Text = _
            Localizer.Translate(StringTable.ReadString(35424), btnCancel.Text)
    End Sub

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        ' Set only through the join constructor; the join is edited in place, so Cancel leaves it
        ' untouched.
        If Not editedJoin Is Nothing Then
            editedJoin.JoinType = CType(cboType.SelectedIndex, IxviVik.QueryJoinType)
            editedJoin.AdditionalCondition = txtCondition.Text.Trim()
        End If
    End Sub

End Class
