Imports QueryDesigner
Namespace Global.IxviVik
''' <summary>
''' Serializable so it can be carried as drag-and-drop data. A column is identified by its table
''' instance Id plus the column name.
''' </summary>
<Serializable()> Friend NotInheritable Class ColumnDragData

    Private _TableId As Guid
    Private _ColumnName As String

    Public ReadOnly Property TableId() As Guid
        Get
            Return _TableId
        End Get
    End Property

    Public ReadOnly Property ColumnName() As String
        Get
            Return _ColumnName
        End Get
    End Property

    Public Sub New(ByVal tableId As Guid, ByVal columnName As String)
        Me._TableId = tableId
        Me._ColumnName = columnName
    End Sub

End Class
End Namespace
