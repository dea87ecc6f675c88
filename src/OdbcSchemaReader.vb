Imports IxviVik

''' <summary>
''' Reads the tables, views and columns of an ODBC source through the connection's GetSchema
''' collections.
''' </summary>
Friend NotInheritable Class OdbcSchemaReader

    Inherits SchemaReaderBase

    ''' <summary>
    ''' Opening the connection tests the connection string; the result shows which driver and
    ''' database were reached.
    ''' </summary>
    Public Overrides Function DescribeConnection(Cs As String) As String
        Using C As New Odbc.OdbcConnection(Cs)
            C.Open()
            Return C.Driver & " / " & C.Database
        End Using
    End Function

    Public Overrides Sub CheckQuery(Cs As String, Q As String)
        Using C As New Odbc.OdbcConnection(Cs)
            Using M As New Odbc.OdbcCommand(Q, C)
                C.Open()
                ' SchemaOnly checks the query and reads its result shape without fetching rows.
                M.ExecuteReader(CommandBehavior.SchemaOnly).Close()
            End Using
        End Using
    End Sub

    Public Overrides Function ReadSchema(Cs As String) As DatabaseSchema
        Dim Schema As New DatabaseSchema()

        Using C As New Odbc.OdbcConnection(Cs)
            C.Open()

            Dim ST = C.GetSchema("Tables")

            ' The Tables collection holds tables only; views come from the Views collection.
            For Each R As DataRow In ST.Rows.Cast(Of DataRow)().Concat(C.GetSchema("Views").Rows.Cast(Of DataRow)())
                Dim TableType As String = ReadString(R, "TABLE_TYPE")
                ' This is a substring test, so any type containing TABLE or VIEW is kept; rows
                ' with an empty type are skipped.
                If TableType.IndexOf("TABLE", StringComparison.OrdinalIgnoreCase) >= 0 _
                    OrElse TableType.IndexOf("VIEW", StringComparison.OrdinalIgnoreCase) >= 0 Then

                    Dim Name As String = ReadString(R, "TABLE_NAME")
                    If Name.Length = 0 Then
                        Continue For
                    End If
                    Dim SchemaName As String = ReadString(R, "TABLE_SCHEM")
                    ' Drivers that report TABLE_OWNER instead of TABLE_SCHEM still get a schema
                    ' name.
                    If SchemaName.Length = 0 Then
                        SchemaName = ReadString(R, "TABLE_OWNER")
                    End If

                    Schema.Tables.Add(New TableInfo With {
                        .SchemaName = SchemaName,
                        .Name = Name,
                        .IsView = (TableType.IndexOf("VIEW", StringComparison.OrdinalIgnoreCase) >= 0)
                    })
                End If
            Next

            Dim SC = C.GetSchema("Columns")

            For Each R As DataRow In SC.Rows
                Dim TN As String = ReadString(R, "TABLE_NAME")
                Dim SchemaName As String = ReadString(R, "TABLE_SCHEM")
                If SchemaName.Length = 0 Then
                    SchemaName = ReadString(R, "TABLE_OWNER")
                End If
                Dim TT = Schema.FindTable(SchemaName, TN)
                If TT Is Nothing Then
                    ' If the schema does not match, the first table with the same name in any
                    ' schema is used.
                    TT = Schema.Tables.Find(Function(tx) String.Equals(tx.Name, TN, StringComparison.OrdinalIgnoreCase))
                End If
                If TT IsNot Nothing Then
                    Dim TD As String = ReadString(R, "TYPE_NAME")
                    If TD.Length = 0 Then
                        TD = ReadString(R, "DATA_TYPE")
                    End If

                    ' The length comes from COLUMN_SIZE, in characters, then CHAR_OCTET_LENGTH, then
                    ' ParseTopCount on the type text.
                    Dim Ln As Integer? = ReadNullableInt(R, "COLUMN_SIZE")
                    If Ln Is Nothing Then
                        Ln = ReadNullableInt(R, "CHAR_OCTET_LENGTH")
                    End If
                    If Ln Is Nothing Then
                        Ln = ParseTopCount(TD)
                    End If
                    ' NULLABLE is 0 for a column that takes no nulls; a missing or null NULLABLE
                    ' counts as nullable, and a missing ORDINAL_POSITION gives 0.
                    TT.Columns.Add(New ColumnInfo With {
                        .Name = ReadString(R, "COLUMN_NAME"),
                        .DataType = TD,
                        .DisplayDataType = DialectFunctionMapper.ConvertTypeToDialect(DatabaseDialect.Odbc, TD),
                        .CharacterMaximumLength = Ln,
                        .IsNullable = Not String.Equals(ReadString(R, "NULLABLE"), "0", StringComparison.Ordinal),
                        .Ordinal = ReadInt(R, "ORDINAL_POSITION")
                    })
                End If
            Next

            ' The Indexes collection needs a table name, so it is read a table at a time. If it
            ' fails, that table's keys stay unmarked and the tables are still returned. Every
            ' indexed column is marked as indexed, and a column of a unique index as a key.
            For Each TT In Schema.Tables
                Try

                    Dim SC2 = C.GetSchema("Indexes", New String() {Nothing, If(TT.SchemaName.Length = 0, Nothing, TT.SchemaName), TT.Name})
                    For Each R As DataRow In SC2.Rows
                        Dim CN As String = ReadString(R, "COLUMN_NAME")
                        Dim CT = TT.Columns.Find(Function(tx) String.Equals(tx.Name, CN, StringComparison.OrdinalIgnoreCase))
                        If CT IsNot Nothing Then
                            CT.IsPrimaryKey = CT.IsPrimaryKey OrElse ReadInt(R, "NON_UNIQUE") = 0
                            CT.IsIndexed = True
                        End If
                    Next
                Catch
                End Try
            Next

        End Using
        Return Schema
    End Function


    Private Shared Function ReadString(R As DataRow, CN As String) As String
        If R.Table.Columns.Contains(CN) AndAlso Not R.IsNull(CN) Then
            Return Convert.ToString(R(CN))
        End If
        Return String.Empty
    End Function

    Private Shared Function ReadInt(R As DataRow, CN As String) As Integer
        If R.Table.Columns.Contains(CN) AndAlso Not R.IsNull(CN) Then
            Dim T As Integer
            If Integer.TryParse(Convert.ToString(R(CN)), T) Then
                Return T
            End If
        End If
        ' Nothing here means 0, which also covers text that cannot be parsed.
        Return Nothing
    End Function

End Class
