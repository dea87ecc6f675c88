Friend Class DiagramCanvas
    Inherits Panel

    Public Event TableDropped(table As TableInfo, location As Point)
    Public Event ColumnActivated(table As QueryTable, column As ColumnInfo)
    Public Event QueryChanged()

End Class
