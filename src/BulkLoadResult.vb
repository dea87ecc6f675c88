''' <summary>
''' This holds the outcome of a bulk copy: rows copied, whether a table was created, and the number
''' of indexes created.
''' </summary>
Friend NotInheritable Class BulkLoadResult
        Public Property RowsCopied As Integer
        Public Property TableCreated As Boolean
        Public Property IndexesCreated As Integer
End Class
