Imports IxviVik
Imports System.Data.SqlClient

Friend NotInheritable Class SqlServerSchemaReader
    Inherits SchemaReaderBase

    ''' <summary>
    ''' The length is compared only after the type name is trimmed and lowercased; a null type name
    ''' becomes empty and so returns Nothing.
    ''' </summary>
    Private Shared Function GetCharacterLength(
            dataType As String,
            maxLength As Integer) As Integer?
        Dim typeName = If(
            dataType,
            String.Empty).Trim().
            ToLowerInvariant()
        ' Zero or a negative length gives Nothing whatever the type.
        If maxLength <= 0 Then
            Return Nothing
        End If
        Select Case typeName
            Case StringTable.ReadString(2216), StringTable.ReadString(2242)
                ' For the first pair of type names the stored length is halved, so 100 gives 50;
                ' the second pair returns it unchanged.
                Return maxLength \ 2
            Case StringTable.ReadString(2201), StringTable.ReadString(2233)
                Return maxLength
            Case Else
                Return Nothing
        End Select
    End Function

    Public Overrides Function DescribeConnection(
            connectionString As String) As String

        Using connection = New SqlConnection(connectionString)
            ' Opening here means an unreachable server throws instead of returning a name.
            connection.Open()
            Return connection.DataSource + StringTable.ReadString(3561) + connection.Database
        End Using
    End Function

    Public Overrides Sub CheckQuery(
            connectionString As String,
            sql As String)
        Using connection = New SqlConnection(connectionString)
            ' The given script is placed on its own lines between two fixed pieces of text and run
            ' as one batch.
            Using command As New SqlCommand(
                StringTable.ReadString(3568) + Environment.NewLine + sql + _
                    Environment.NewLine +
                    StringTable.ReadString(3597), connection)
                connection.Open()
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Overrides Function ReadSchema(
            connectionString As String) _
            As DatabaseSchema

        Dim schema As New DatabaseSchema

        Using connection = New SqlConnection(connectionString)
            connection.Open()
            ' The three queries run one after another on one connection, and each reader is
            ' disposed before the next command runs, since a SqlConnection without multiple active
            ' result sets allows only one open reader.
            Using command As New SqlCommand(
                StringTable.ReadString(3628), connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        schema.Tables.Add(
                            New TableInfo With
                            {
                                .SchemaName = reader.GetString(0),
                                .Name = reader.GetString(1),
                                .IsView = reader.GetInt32(2) = 1
                            })
                    End While
                End Using
            End Using

            Using command As New SqlCommand(
                StringTable.ReadString(4032), connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        ' Tables must be loaded first, because each column row is attached through
                        ' FindTable; a column whose schema and table name match no loaded table is
                        ' dropped without error.
                        Dim tbl = _
                            schema.FindTable(
                                reader.GetString(0), reader.GetString(1))
                        If tbl IsNot Nothing Then _
                            tbl.Columns.Add(
                                New ColumnInfo With
                                {
                                    .Name = reader.GetString(2),
                                    .DataType = reader.GetString(3),
                                    .DisplayDataType =
                                    DialectFunctionMapper.ConvertTypeToDialect(
                                        DatabaseDialect.SqlServer, reader.GetString(3)),
                                    .IsNullable = reader.GetBoolean(4),
                                    .Ordinal = reader.GetInt32(5),
                                    .IsPrimaryKey = reader.GetInt32(6) = 1,
                                    .IsIndexed = reader.GetInt32(7) = 1,
                                    .IsIdentity = reader.GetBoolean(8),
                                    .IsComputed = reader.GetBoolean(9),
                                    .IsRowVersion = reader.GetInt32(10) = 1,
                                    .CharacterMaximumLength = _
                                        GetCharacterLength(reader.GetString(3), _
                                            Convert.ToInt32(reader.GetValue(11)))
                                })
                    End While
                End Using
            End Using

            Using command As New SqlCommand(
                StringTable.ReadString(6054), connection)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        schema.Relations.Add(
                            New ForeignKeyRelation With
                            {
                                .Name = reader.GetString(0),
                                .ParentSchema = reader.GetString(1),
                                .ParentTable = reader.GetString(2),
                                .ParentColumn = reader.GetString(3),
                                .ChildSchema = reader.GetString(4),
                                .ChildTable = reader.GetString(5),
                                .ChildColumn = reader.GetString(6)
                            })
                    End While
                End Using
            End Using
        End Using

        Return schema
    End Function
End Class
