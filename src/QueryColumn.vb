Imports IxviVik

Friend NotInheritable Class QueryColumn

    Public Sub New()
        Me.SourceColumn = String.Empty
        Me.Expression = String.Empty
        Me.AliasName = String.Empty
        Me.Visible = True
        Me.Aggregate = String.Empty
        Me.Filter = String.Empty
        Me.OrFilter = String.Empty
        Me.Having = String.Empty
        Me.OrHaving = String.Empty
        Me.UpdateValue = String.Empty
    End Sub

    Public Property Table As QueryTable
    Public Property SourceColumn As String
    Public Property Expression As String
    Public Property AliasName As String
    Public Property AliasIsAutomatic As Boolean
    Public Property Visible As Boolean
    Public Property Aggregate As String
    Public Property GroupBy As Boolean
    Public Property Filter As String
    Public Property OrFilter As String
    Public Property Having As String
    Public Property OrHaving As String
    Public Property Sort As SortDirection
    Public Property SortOrder As Integer
    Public Property UpdateValue As String

    ''' <summary>True when a non-blank Expression stands in place of a source column.</summary>
    Public ReadOnly Property IsExpression As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(Expression)
        End Get
    End Property

    ''' <summary>
    ''' A non-blank Expression replaces the column entirely. With no table, the bare column name is
    ''' used. Otherwise the table's display name comes first, so an alias qualifies the column when
    ''' one is set.
    ''' </summary>
    Public ReadOnly Property SourceExpression() As String

        Get
            If Not String.IsNullOrWhiteSpace(Expression) Then
                Return Expression
            End If

            If Table Is Nothing Then
                Return SourceColumn
            End If

            Return Table.DisplayName & StringTable.ReadString(2112) & SourceColumn
        End Get

    End Property

End Class
