''' <summary>
''' Index metadata.
''' </summary>
Friend NotInheritable Class IndexDefinition
        Public Sub New()
            Name = String.Empty
            ' Columns starts as an empty list, so callers can add names without a null check.
            Columns = New Generic.List(Of String)()
        End Sub
        Public Property Name As String
        Public Property IsUnique As Boolean
        Public Property IsPrimaryKey As Boolean
        Public Property Columns As Generic.List(Of String)
End Class
