Friend MustInherit Class SchemaReaderBase
    Implements IKeyValueStore

    Public MustOverride Function ReadSchema(ByVal connectionString As String) As DatabaseSchema Implements IKeyValueStore.ReadSchema
    Public MustOverride Function DescribeConnection(ByVal connectionString As String) As String Implements IKeyValueStore.DescribeConnection
    Public MustOverride Sub CheckQuery(ByVal connectionString As String, ByVal sql As String) Implements IKeyValueStore.CheckQuery

    ''' <summary>
    ''' DBNull becomes an empty string, so callers never get Nothing for a null field.
    ''' </summary>
    Protected Shared Function ReadString(ByVal record As IDataRecord, ByVal ordinal As Integer) As String
        If record.IsDBNull(ordinal) Then
            Return String.Empty
        End If

        Return Convert.ToString(record.GetValue(ordinal))
    End Function

    Protected Shared Function ReadNullableInt(ByVal record As IDataRecord, ByVal ordinal As Integer) As Integer?
        If record.IsDBNull(ordinal) Then
            Return Nothing
        End If

        ' A value that cannot be converted to a 64-bit integer also gives Nothing instead of an
        ' error.
        Try
            Dim value As Int64 = Convert.ToInt64(record.GetValue(ordinal))

            ' Only 1 to Integer.MaxValue is kept. For example, 255 gives 255, while 0, -1 and
            ' 3000000000 give Nothing.
            If value <= 0 OrElse value > Integer.MaxValue Then
                Return Nothing
            End If

            Return CInt(value)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Protected Shared Function ReadNullableInt(ByVal row As DataRow, ByVal columnName As String) As Integer?
        ' A missing row, an absent column and a null field all mean no value.
        If row Is Nothing OrElse Not row.Table.Columns.Contains(columnName) OrElse row.IsNull(columnName) Then
            Return Nothing
        End If

        Try
            Dim value As Int64 = Convert.ToInt64(row(columnName))

            If value <= 0 OrElse value > Integer.MaxValue Then
                Return Nothing
            End If

            Return CInt(value)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the first argument inside the first parentheses, so "(10, 2)" gives 10. Missing or
    ''' empty parentheses, text that is not a number, and zero or negative counts give Nothing.
    ''' </summary>
    Protected Shared Function ParseTopCount(ByVal text As String) As Integer?
        Dim source As String = If(text, String.Empty)
        Dim openParenIndex As Integer = source.IndexOf("("c)
        If openParenIndex < 0 Then
            Return Nothing
        End If

        Dim closeParenIndex As Integer = source.IndexOf(")"c, openParenIndex + 1)
        If closeParenIndex <= openParenIndex + 1 Then
            Return Nothing
        End If

        Dim countText As String = source.Substring(openParenIndex + 1, closeParenIndex - openParenIndex - 1).Trim()
        Dim commaIndex As Integer = countText.IndexOf(","c)
        If commaIndex >= 0 Then
            countText = countText.Substring(0, commaIndex).Trim()
        End If

        ' This one fixed word, compared case-insensitively, also means no count.
        If String.Equals(countText, StringTable.ReadString(2194), StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Dim count As Integer
        If Integer.TryParse(countText, count) AndAlso count > 0 Then
            Return count
        End If

        Return Nothing
    End Function

End Class
