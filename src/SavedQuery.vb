Imports IxviVik

''' <summary>
''' A SELECT statement taken apart by QueryParser: the parts the designer rebuilds its query from.
''' Texts start empty rather than Nothing.
''' </summary>
Friend NotInheritable Class SavedQuery
    Public Property Tables As List(Of TableEntry) = New List(Of TableEntry)()
    Public Property Joins As List(Of JoinEntry) = New List(Of JoinEntry)()
    Public Property Columns As List(Of ColumnEntry) = New List(Of ColumnEntry)()
    Public Property GroupBys As List(Of GroupByEntry) = New List(Of GroupByEntry)()
    Public Property Filters As List(Of QueryCondition) = New List(Of QueryCondition)()
    Public Property Havings As List(Of QueryCondition) = New List(Of QueryCondition)()
    Public Property Sorts As List(Of SortEntry) = New List(Of SortEntry)()
    Public Property Distinct As Boolean
    Public Property TopCount As Integer?
End Class

Friend NotInheritable Class TableEntry
    Public Property SchemaName As String = String.Empty
    Public Property TableName As String = String.Empty
    Public Property AliasName As String = String.Empty
    Public Property TableHint As String = String.Empty
End Class

Friend NotInheritable Class JoinEntry
    Public Property LeftQualifier As String = String.Empty
    Public Property LeftColumn As String = String.Empty
    Public Property RightQualifier As String = String.Empty
    Public Property RightColumn As String = String.Empty
    Public Property JoinType As QueryJoinType
    Public Property AdditionalCondition As String = String.Empty
End Class

Friend NotInheritable Class ColumnEntry
    Public Property Expression As String = String.Empty
    Public Property Qualifier As String = String.Empty
    Public Property ColumnName As String = String.Empty
    Public Property AliasName As String = String.Empty
End Class

Friend NotInheritable Class GroupByEntry
    Public Property Expression As String = String.Empty
    Public Property Qualifier As String = String.Empty
    Public Property ColumnName As String = String.Empty
End Class

Friend NotInheritable Class SortEntry
    Public Property Expression As String = String.Empty
    Public Property Qualifier As String = String.Empty
    Public Property ColumnName As String = String.Empty
    Public Property Direction As SortDirection
End Class

''' <summary>
''' One WHERE or HAVING condition: the condition text after the column, the column it applies to
''' (or an expression), and whether it joins the previous one with OR.
''' </summary>
Friend NotInheritable Class QueryCondition
    Public Property Condition As String = String.Empty
    Public Property Qualifier As String = String.Empty
    Public Property ColumnName As String = String.Empty
    Public Property Expression As String = String.Empty
    Public Property UseOr As Boolean
End Class
