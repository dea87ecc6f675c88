Imports IxviVik

Friend NotInheritable Class QueryJoin

    Public Sub New()
        Me.LeftColumn = String.Empty
        Me.RightColumn = String.Empty
        ' New joins are inner joins until changed.
        Me.JoinType = QueryJoinType.InnerJoin
        Me.AdditionalCondition = String.Empty
    End Sub

    Public Property LeftTable As QueryTable
    Public Property LeftColumn As String
    Public Property RightTable As QueryTable
    Public Property RightColumn As String
    Public Property JoinType As QueryJoinType
    Public Property AdditionalCondition As String

    ''' <summary>
    ''' LeftTable and RightTable must both be set before this is called.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return JoinType.ToString & StringTable.ReadString(2182) & LeftTable.DisplayName & StringTable.ReadString(2112) & LeftColumn & StringTable.ReadString(2187) & RightTable.DisplayName & StringTable.ReadString(2112) & RightColumn
    End Function

End Class
