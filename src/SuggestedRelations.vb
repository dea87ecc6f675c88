Imports IxviVik

Friend NotInheritable Class RelationInfo
    Public Property TargetSchema As String = String.Empty
    Public Property TargetTable As String = String.Empty
    Public Property SourceColumn As String = String.Empty
    Public Property TargetColumn As String = String.Empty
    Public Property JoinType As QueryJoinType
End Class
