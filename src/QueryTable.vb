Friend NotInheritable Class QueryTable

    Public Sub New()
        ' Each instance gets its own Id, so the same schema table added twice stays
        ' distinguishable.
        Me.Id = Guid.NewGuid()
        Me.AliasName = String.Empty
        Me.TableHint = String.Empty
        Me.Position = New Point(30, 30)
        Me.CardSize = New Size(245, 220)
    End Sub

    Public Property Id As Guid
    Public Property SchemaTable As TableInfo
    Public Property AliasName As String
    Public Property AliasIsAutomatic As Boolean
    Public Property TableHint As String
    Public Property Position As Point
    Public Property CardSize As Size

    ''' <summary>
    ''' A non-blank alias wins. Otherwise SchemaTable must be set, because its name is read
    ''' directly.
    ''' </summary>
    Public ReadOnly Property DisplayName() As String
        Get
            If String.IsNullOrWhiteSpace(AliasName) Then
                Return SchemaTable.Name
            End If
            Return AliasName
        End Get
    End Property

    ''' <summary>
    ''' The schema table's name; empty without a schema table.
    ''' </summary>
    Public ReadOnly Property TableName() As String
        Get
            Return If(SchemaTable Is Nothing, String.Empty, SchemaTable.Name)
        End Get
    End Property

    ''' <summary>
    ''' The schema table's schema; empty without a schema table.
    ''' </summary>
    Public ReadOnly Property SchemaName() As String
        Get
            Return If(SchemaTable Is Nothing, String.Empty, SchemaTable.SchemaName)
        End Get
    End Property

    Public ReadOnly Property QualifiedName() As String
        Get
            ' Without a schema table an empty string is returned, even when an alias is set.
            If SchemaTable Is Nothing Then
                Return String.Empty
            End If
            If String.IsNullOrWhiteSpace(AliasName) Then
                Return SchemaTable.Name
            End If
            Return SchemaTable.Name & StringTable.ReadString(2168) & AliasName & StringTable.ReadString(2127)
        End Get
    End Property

    Public Overrides Function ToString() As String
        If SchemaTable Is Nothing Then
            Return String.Empty
        End If

        ' The suffix is added only for an alias with non-whitespace text.
        Dim aliasText As String = If(Not String.IsNullOrWhiteSpace(AliasName), StringTable.ReadString(2173) & AliasName, String.Empty)
        Return SchemaTable.QualifiedName & aliasText
    End Function

End Class
