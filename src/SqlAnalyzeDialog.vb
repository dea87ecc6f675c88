Partial Friend NotInheritable Class SqlAnalyzeDialog

    Public Sub New(sqlSeed As String)
        InitializeComponent()
        Text = Localizer.Translate(StringTable.ReadString(35334), StringTable.ReadString(35353))
        lblInfo.Text = Localizer.Translate(StringTable.ReadString(35382), StringTable.ReadString(35033))
        btnAnalyze.Text = Localizer.Translate(StringTable.ReadString(35409), StringTable.ReadString(35222))
        btnCancel.Text = Localizer.Translate(StringTable.ReadString(35424), StringTable.ReadString(35258))
        ' Pasted or seeded text goes through the same normalisation as SqlText, so the editor
        ' never shows mixed line endings.
        txtSql.Text = NormalizeSql(sqlSeed)
        txtSql.SelectAll()
    End Sub

    Public ReadOnly Property SqlText As String
        Get
            Return NormalizeSql(txtSql.Text)
        End Get
    End Property

    ''' <summary>
    ''' Both variants are first folded into one form and only then expanded to Environment.NewLine,
    ''' so no line break is converted twice. Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function NormalizeSql(value As String) As String
        If value Is Nothing Then
            Return String.Empty
        End If

        Dim normalized = value.Replace(StringTable.ReadString(35323), StringTable.ReadString(35328)).Replace(StringTable.ReadString(35331), StringTable.ReadString(35328))
        Return normalized.Replace(StringTable.ReadString(35328), Environment.NewLine)
    End Function

    Private Sub OnAnalyzeClick(sender As Object, e As EventArgs) Handles btnAnalyze.Click
        ' Whitespace-only input keeps the dialog open; only this handler sets OK.
        If String.IsNullOrWhiteSpace(txtSql.Text) Then
            IxviVik.SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(32299), StringTable.ReadString(32328)), IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Text, Me)
            Return
        End If

        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
