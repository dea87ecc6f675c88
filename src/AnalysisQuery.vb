Friend NotInheritable Class AnalysisQuery

    ''' <summary>
    ''' Text properties start empty, never Nothing; TargetTable stays Nothing until assigned.
    ''' </summary>
    Public Sub New()
        CommandSql = String.Empty
        CountSql = String.Empty
    End Sub

    Public Property CommandSql As String
    Public Property CountSql As String
    Public Property TargetTable As QueryTable

End Class
