Imports IxviVik

Friend NotInheritable Class QueryDefinition

    Public Sub New()
        Me.CommandType = QueryCommandType.SelectCommand
        Me.Tables = New List(Of QueryTable)
        Me.Joins = New List(Of QueryJoin)
        Me.Columns = New List(Of QueryColumn)
    End Sub

    Public Property CommandType As QueryCommandType
    Public Property TargetTableId As Guid?
    Public Property Distinct As Boolean
    Public Property TopCount As Integer?
    Public Property Tables As List(Of QueryTable)
    Public Property Joins As List(Of QueryJoin)
    Public Property Columns As List(Of QueryColumn)

    ''' <summary>
    ''' The lists are cleared in place rather than replaced, so code holding these list references
    ''' sees them emptied. The other settings go back to their constructor defaults.
    ''' </summary>
    Public Sub Reset()
        Me.Tables.Clear()
        Me.Joins.Clear()
        Me.Columns.Clear()
        Me.CommandType = QueryCommandType.SelectCommand
        Me.TargetTableId = Nothing
        Me.Distinct = False
        Me.TopCount = Nothing
    End Sub

End Class
