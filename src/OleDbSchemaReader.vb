Imports System.Data.OleDb

''' <summary>
''' Reads tables, views and column details through the OLE DB schema rowsets of one connection. It
''' can also check a query without fetching rows.
''' </summary>
Friend NotInheritable Class OleDbSchemaReader
Inherits SchemaReaderBase

    Public Overrides Function DescribeConnection(connectionString As String) As String
        Using connection As New OleDbConnection(connectionString)
            connection.Open()
            ' Opening first makes a file that cannot be opened throw here, instead of a name being
            ' returned for it.
            Return connection.DataSource
        End Using
    End Function

    Public Overrides Sub CheckQuery(connectionString As String,
                                  sql As String)
        Using connection As New OleDbConnection(connectionString)
            Using command As New OleDbCommand(sql,
                                              connection)
                connection.Open()
                ' Rows are never read. Invalid SQL surfaces as an exception from ExecuteReader,
                ' and that exception is the only result of the check.
                Using reader As OleDbDataReader =
                          command.ExecuteReader(CommandBehavior.SchemaOnly)
                End Using
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Failures listing tables or columns abort the whole call. Primary key and index failures are
    ''' swallowed, so those flags stay False.
    ''' </summary>
    Public Overrides Function ReadSchema(connectionString As String) As DatabaseSchema
        Dim schema As New DatabaseSchema

        Using connection As New OleDbConnection(connectionString)
            connection.Open()

            'Tables
            Dim tablesTable As DataTable = connection.GetOleDbSchemaTable(
                OleDbSchemaGuid.Tables, New Object(3) {})

            ' The all-Nothing restriction array returns every table type. The test below keeps
            ' only two of them.
            If tablesTable IsNot Nothing Then
                For Each r As DataRow In tablesTable.Rows
                    Dim tableType As String = Convert.ToString(r(StringTable.ReadString(7246)))
                    Dim tableName As String = Convert.ToString(r(StringTable.ReadString(7267)))
                    ' The second accepted type is the one that marks the entry as a view.
                    If tableType = StringTable.ReadString(7288) OrElse tableType = StringTable.ReadString(7299) Then
                        'Hide internal tables
                        If Not tableName.StartsWith(StringTable.ReadString(7308), StringComparison.OrdinalIgnoreCase) Then
                            ' Names with the hidden prefix were skipped above, and that prefix
                            ' test ignores case.
                            Dim table As New TableInfo With {
                                    .Name = tableName,
                                    .IsView = (tableType = StringTable.ReadString(7299))
                                }
                            schema.Tables.Add(table)
                        End If
                    End If
                Next
            End If

            'Columns
            For Each t As TableInfo In schema.Tables
                ' The table name goes in restriction slot 2 of four, so each table costs one
                ' schema call.
                Dim columnsTable As DataTable = connection.GetOleDbSchemaTable(
                    OleDbSchemaGuid.Columns, New Object(3) {Nothing, Nothing, t.Name, Nothing})

                If columnsTable IsNot Nothing Then
                    For Each row As DataRow In columnsTable.Rows
                        ' Nullability defaults to True when the rowset has no such column.
                        ' Identity is set by either the flag column or the AutoNumber bit.
                        t.Columns.Add(New ColumnInfo With {
                                          .Name = Convert.ToString(row(StringTable.ReadString(7317))),
                                          .DataType = Convert.ToString(row(StringTable.ReadString(7340))),
                                          .DisplayDataType = GetDisplayDataType(row),
                                          .IsNullable = If(columnsTable.Columns.Contains(StringTable.ReadString(7359)),
                                                           Convert.ToBoolean(row(StringTable.ReadString(7359))), True),
                                          .Ordinal = Convert.ToInt32(row(StringTable.ReadString(7382))),
                                          .IsIdentity = (ReadBoolean(row, StringTable.ReadString(7415))) OrElse (IsAutoNumber(row))
                                      })
                    Next
                    ' Columns end up in position order whatever order the rowset returns them in.
                    t.Columns.Sort(Function(first As ColumnInfo,
                                            second As ColumnInfo) _
                                               first.Ordinal.CompareTo(
                                               second.Ordinal))
                End If

                'Primary keys
                Try
                    ' This rowset takes three restrictions, with the table name in slot 2.
                    Dim primaryKeysTable As DataTable = connection.GetOleDbSchemaTable(
                        OleDbSchemaGuid.Primary_Keys, New Object(2) {Nothing, Nothing, t.Name})

                    If (primaryKeysTable IsNot Nothing) Then
                        For Each r As DataRow In primaryKeysTable.Rows
                            ' Names are matched case-insensitively. Key rows naming no known
                            ' column are ignored.
                            Dim column As ColumnInfo = t.Columns.Find(Function(x) String.Equals(x.Name, Convert.ToString(r(StringTable.ReadString(7317))), StringComparison.OrdinalIgnoreCase))
                            If (column IsNot Nothing) Then column.IsPrimaryKey = True
                        Next
                    End If
                Catch
                End Try

                'Indexes
                Try
                    ' This rowset takes five restrictions, with the table name in the last slot.
                    ' Any index, unique or not, marks its columns.
                    Dim indexesTable As DataTable = connection.GetOleDbSchemaTable(
                        OleDbSchemaGuid.Indexes, New Object(4) {Nothing, Nothing, Nothing, Nothing, t.Name})

                    If indexesTable IsNot Nothing Then
                        For Each rw As DataRow In indexesTable.Rows
                            Dim columnName As String = Convert.ToString(rw(StringTable.ReadString(7317)))
                            Dim column As ColumnInfo = t.Columns.Find(Function(x) String.Equals(x.Name, columnName, StringComparison.OrdinalIgnoreCase))
                            If column IsNot Nothing Then column.IsIndexed = True
                        Next
                    End If
                Catch
                End Try

                'Primary keys must be indexed
                For Each c As ColumnInfo In t.Columns
                    ' A key column is marked indexed even when the index lookup failed or listed
                    ' nothing.
                    If c.IsPrimaryKey Then c.IsIndexed = True
                Next
            Next
        End Using

        Return schema
    End Function

    Private Shared Function GetDisplayDataType(row As DataRow) As String
        ' Returns an empty string when the row has no type value.
        If row Is Nothing OrElse Not row.Table.Columns.Contains(StringTable.ReadString(7340)) OrElse row.IsNull(StringTable.ReadString(7340)) Then Return String.Empty

        Dim rawType As Object = row(StringTable.ReadString(7340))
        Dim typeCode As Integer
        ' A type that does not parse as an integer is shown exactly as stored.
        If Not Integer.TryParse(Convert.ToString(rawType), typeCode) Then
            ' Unknown format: return raw value
            Return Convert.ToString(rawType)
        End If

        Dim displayType As String
        Dim appendSize As Boolean = False
        Select Case CType(typeCode, OleDbType)
            Case OleDbType.SmallInt
                displayType = StringTable.ReadString(7448)
            Case OleDbType.Integer
                displayType = StringTable.ReadString(2715)
            Case OleDbType.Single
                displayType = StringTable.ReadString(2786)
            Case OleDbType.Double
                displayType = StringTable.ReadString(2799)
            Case OleDbType.Currency
                displayType = StringTable.ReadString(2769)
            Case OleDbType.Date, OleDbType.DBDate, OleDbType.DBTime, OleDbType.DBTimeStamp
                displayType = StringTable.ReadString(7475)
            Case OleDbType.Boolean
                displayType = StringTable.ReadString(7494)
            Case OleDbType.TinyInt, OleDbType.UnsignedTinyInt
                displayType = StringTable.ReadString(2689)
            Case OleDbType.BigInt, OleDbType.UnsignedBigInt
                displayType = StringTable.ReadString(7507)
            Case OleDbType.Guid
                displayType = StringTable.ReadString(2847)
            Case OleDbType.Decimal, OleDbType.Numeric, OleDbType.VarNumeric
                displayType = StringTable.ReadString(2754)
            Case OleDbType.Char, OleDbType.WChar, OleDbType.VarChar, OleDbType.VarWChar
                Dim desiredSize As Integer = GetCharacterLength(row)
                ' A length of zero or less, or a memo field, gives the long text name. Otherwise
                ' the sized text name is used.
                If desiredSize <= 0 OrElse IsMemoField(
                    row, typeCode, desiredSize) Then
                    displayType = StringTable.ReadString(2670)
                Else
                    displayType = StringTable.ReadString(2137)
                    appendSize = True
                End If
            Case OleDbType.LongVarChar, OleDbType.LongVarWChar
                displayType = StringTable.ReadString(2670)
            Case OleDbType.Binary, OleDbType.VarBinary
                displayType = StringTable.ReadString(2856)
            Case OleDbType.LongVarBinary
                displayType = StringTable.ReadString(7530)
            Case Else
                ' A code outside the enum prints as its number, so 9999 gives "9999".
                displayType = CType(typeCode, OleDbType).ToString()
        End Select

        If appendSize Then
            Dim size As Integer = GetCharacterLength(row)
            If size > 0 Then
                ' The length is placed between two fixed strings after the type name.
                displayType = displayType & StringTable.ReadString(2124) &
                                                     size.ToString() & StringTable.ReadString(2127)
            End If
        End If

        Return displayType
    End Function

    Private Shared Function GetCharacterLength(row As DataRow) As Integer
        ' The first of the two columns that is present, not null and parses as an integer wins.
        ' Zero means none did.
        For Each columnName As String In {StringTable.ReadString(7551), StringTable.ReadString(7600)}
            If row.Table.Columns.Contains(columnName) AndAlso
               Not row.IsNull(columnName) Then

                Dim count As Integer
                If Integer.TryParse(Convert.ToString(row(columnName)), count) Then _
                    Return count
            End If
        Next

        Return 0
    End Function

    Private Shared Function IsMemoField(row As DataRow,
                                        dataType As Integer,
                                        size As Integer) As Boolean

        Select Case CType(dataType, OleDbType)
            Case OleDbType.LongVarChar, OleDbType.LongVarWChar
                Return True ' Explicitly MEMO
        End Select

        ' A length of 256 counts as memo, while 255 is decided by the flag bit below.
        If size > 255 Then Return True ' Cannot fit into VARCHAR, must be MEMO
        If row IsNot Nothing AndAlso
           row.Table.Columns.Contains(StringTable.ReadString(7623)) AndAlso
           Not row.IsNull(StringTable.ReadString(7623)) Then

            Try
                Dim flags As Int64 = Convert.ToInt64(row(StringTable.ReadString(7623)))
                ' Bit 0x80 marks memo. A flag value that cannot be converted counts as not set.
                Return (flags And &H80L) <> 0L
            Catch
            End Try
        End If

        Return False
    End Function

    Private Shared Function ReadBoolean(row As DataRow,
                                        columnName As String) As Boolean

        ' A missing, null or unconvertible value reads as False.
        If row Is Nothing OrElse Not row.Table.Columns.Contains(columnName) OrElse
           row.IsNull(columnName) Then Return False

        Try
            Return Convert.ToBoolean(row(columnName))
        Catch
            Return False
        End Try
    End Function

    ' Detect AutoNumber columns (Integer type with column flags 90)
    Private Shared Function IsAutoNumber(row As DataRow) As Boolean
        If row Is Nothing Then Return False

        If row.Table.Columns.Contains(StringTable.ReadString(7340)) AndAlso Not row.IsNull(StringTable.ReadString(7340)) Then
            Dim typeCode As Integer
            ' Only OleDbType.Integer is checked for the AutoNumber bit.
            If Integer.TryParse(Convert.ToString(row(StringTable.ReadString(7340))), typeCode) AndAlso
               typeCode = OleDbType.Integer AndAlso
               row.Table.Columns.Contains(StringTable.ReadString(7623)) AndAlso Not row.IsNull(StringTable.ReadString(7623)) Then
                ' Bit 0x10 only marks a fixed length, which every integer column has; an AutoNumber
                ' column has flags 90 (0x5A). A flag value that cannot be converted throws here,
                ' unlike in IsMemoField.
                Return (Convert.ToInt64(row(StringTable.ReadString(7623))) = 90L)
            End If
        End If

        Return False
    End Function

End Class
