''' <summary>
''' Column metadata.
''' </summary>
Friend NotInheritable Class ColumnDefinition
        ''' <summary>
        ''' Every string property starts empty and DataType starts as String, so a new instance
        ''' never holds Nothing until a caller assigns it.
        ''' </summary>
        Public Sub New()
            Name = String.Empty
            DataType = GetType(String)
            ProviderTypeName = String.Empty
        End Sub
        Public Property Name As String
        Public Property DataType As System.Type
        Public Property ProviderTypeName As String

        Public Property Size As Integer
        Public Property Precision As Integer
        Public Property Scale As Integer

        Public Property AllowNull As Boolean
        Public Property IsIdentity As Boolean
        Public Property IsPrimaryKey As Boolean
        Public Property Ordinal As Integer
End Class
