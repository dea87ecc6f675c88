Imports IxviVik

''' <summary>
''' Reads one SELECT statement into a SavedQuery for the designer: a tokenizer, then a split of the
''' statement into its clauses at the top parenthesis level. Anything it cannot read throws a
''' FormatException, so the designer never gets half a design.
''' </summary>
Friend NotInheritable Class QueryParser

    Private Structure Token
        Public Text As String
        Public Start As Integer
        ''' <summary>Parenthesis depth; a "(" or ")" has the depth outside it.</summary>
        Public Depth As Integer
    End Structure

    ''' <summary>The clauses in the order SQL requires them; GROUP and ORDER are followed by BY.</summary>
    Private Shared ReadOnly ClauseWords As String() = {"FROM", "WHERE", "GROUP", "HAVING", "ORDER", "LIMIT"}

    ''' <summary>What may follow a plain column for it to count as the column of a condition.</summary>
    Private Shared ReadOnly ConditionOperators As String() = {"=", "<>", "!=", "<", ">", "<=", ">=", "LIKE", "NOT", "IN", "BETWEEN", "IS"}

    ''' <summary>Unquoted words that are never an identifier or an alias.</summary>
    Private Shared ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "SELECT", "FROM", "WHERE", "GROUP", "HAVING", "ORDER", "LIMIT", "BY", "AS", "ON", "JOIN", "INNER", "LEFT",
        "RIGHT", "OUTER", "CROSS", "FULL", "AND", "OR", "NOT", "IN", "IS", "LIKE", "BETWEEN", "NULL", "CASE", "WHEN",
        "THEN", "ELSE", "END", "DISTINCT", "TOP", "UNION", "WITH", "ASC", "DESC", "EXISTS"}

    Private ReadOnly _sql As String
    Private ReadOnly _tok As New List(Of Token)()

    Private Sub New(sql As String)
        _sql = If(sql, String.Empty)
        Tokenize()
    End Sub

    Public Shared Function Parse(sql As String) As SavedQuery
        Return New QueryParser(sql).ReadSelect()
    End Function

    ''' <summary>
    ''' The same as Parse, under the name the script-to-design switch uses.
    ''' </summary>
    Public Shared Function LoadFromSql(sql As String) As SavedQuery
        Return Parse(sql)
    End Function

    ''' <summary>
    ''' Splits the text into words, numbers, quoted identifiers, string literals and operators,
    ''' skipping comments. Unclosed quotes, comments or parentheses throw.
    ''' </summary>
    Private Sub Tokenize()
        Dim i = 0
        Dim depth = 0
        While i < _sql.Length
            Dim c = _sql(i)
            Dim start = i
            If Char.IsWhiteSpace(c) Then
                i += 1
                Continue While
            ElseIf c = "-"c AndAlso Peek(i + 1) = "-"c Then
                i = _sql.IndexOf(ControlChars.Lf, i)
                If i < 0 Then i = _sql.Length
                Continue While
            ElseIf c = "/"c AndAlso Peek(i + 1) = "*"c Then
                i = _sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                If i < 0 Then Throw New FormatException("The SQL has an unclosed comment.")
                i += 2
                Continue While
            ElseIf "'""`[".IndexOf(c) >= 0 Then
                ' A doubled closing character inside the quotes stands for itself.
                Dim close = If(c = "["c, "]"c, c)
                i += 1
                Do
                    If i >= _sql.Length Then Throw New FormatException($"The SQL has an unclosed {c} quote.")
                    If _sql(i) <> close Then
                        i += 1
                    ElseIf Peek(i + 1) = close Then
                        i += 2
                    Else
                        Exit Do
                    End If
                Loop
                i += 1
            ElseIf Char.IsLetterOrDigit(c) OrElse "_@#".IndexOf(c) >= 0 Then
                Dim number = Char.IsDigit(c)
                While i < _sql.Length AndAlso (Char.IsLetterOrDigit(_sql(i)) OrElse "_@#$".IndexOf(_sql(i)) >= 0 OrElse (number AndAlso _sql(i) = "."c))
                    i += 1
                End While
            ElseIf i + 1 < _sql.Length AndAlso {"<=", ">=", "<>", "!=", "||", "::"}.Contains(_sql.Substring(i, 2)) Then
                i += 2
            Else
                i += 1
            End If

            Dim text = _sql.Substring(start, i - start)
            If text = ")" Then
                depth -= 1
                If depth < 0 Then Throw New FormatException("The SQL has a ')' without its '('.")
            End If
            _tok.Add(New Token() With {.Text = text, .Start = start, .Depth = depth})
            If text = "(" Then depth += 1
        End While
        If depth <> 0 Then Throw New FormatException("The SQL has a '(' without its ')'.")
    End Sub

    Private Function Peek(i As Integer) As Char
        Return If(i < _sql.Length, _sql(i), ControlChars.NullChar)
    End Function

    Private Function ReadSelect() As SavedQuery
        While _tok.Count > 0 AndAlso _tok(_tok.Count - 1).Text = ";"
            _tok.RemoveAt(_tok.Count - 1)
        End While
        If Not Word(0, "SELECT") Then Throw New FormatException("Only a SELECT statement can be imported.")
        If _tok.Any(Function(t) t.Text = ";") Then Throw New FormatException("Only one statement can be imported.")

        Dim query As New SavedQuery()
        Dim i = 1
        If Word(i, "DISTINCT") Then
            query.Distinct = True
            i += 1
        End If
        If Word(i, "TOP") Then
            query.TopCount = ReadCount(i + 1)
            i += 2
        End If

        Dim marks As New List(Of Integer)()
        For k = i To _tok.Count - 1
            If _tok(k).Depth = 0 AndAlso Word(k, "UNION", "EXCEPT", "INTERSECT", "INTO", "OFFSET", "FETCH") Then Throw Unreadable(k)
            If _tok(k).Depth = 0 AndAlso Word(k, ClauseWords) Then marks.Add(k)
        Next
        If marks.Count = 0 OrElse Not Word(marks(0), "FROM") Then Throw New FormatException("The SELECT statement has no FROM clause.")
        If marks(0) = i Then Throw Unreadable(i)

        For Each part In Split(i, marks(0) - 1, ",")
            query.Columns.Add(ReadColumn(part(0), part(1)))
        Next

        Dim lastKind = -1
        For m = 0 To marks.Count - 1
            Dim kind = Array.IndexOf(ClauseWords, _tok(marks(m)).Text.ToUpperInvariant())
            Dim first = marks(m) + 1
            If kind = 2 OrElse kind = 4 Then
                If Not Word(first, "BY") Then Throw Unreadable(marks(m))
                first += 1
            End If
            Dim last = If(m + 1 < marks.Count, marks(m + 1), _tok.Count) - 1
            If kind <= lastKind OrElse last < first Then Throw Unreadable(marks(m))
            lastKind = kind

            Select Case kind
                Case 0
                    ReadFrom(query, first, last)
                Case 1
                    ReadConditions(query.Filters, first, last, False)
                Case 2
                    For Each part In Split(first, last, ",")
                        Dim entry As New GroupByEntry()
                        If Not TryColumn(part(0), part(1), entry.Qualifier, entry.ColumnName) Then entry.Expression = Text(part(0), part(1))
                        query.GroupBys.Add(entry)
                    Next
                Case 3
                    ReadConditions(query.Havings, first, last, False)
                Case 4
                    For Each part In Split(first, last, ",")
                        Dim entry As New SortEntry() With {.Direction = If(Word(part(1), "DESC"), SortDirection.Descending, SortDirection.Ascending)}
                        Dim exprLast = If(Word(part(1), "ASC", "DESC"), part(1) - 1, part(1))
                        If exprLast < part(0) Then Throw Unreadable(part(1))
                        If Not TryColumn(part(0), exprLast, entry.Qualifier, entry.ColumnName) Then entry.Expression = Text(part(0), exprLast)
                        query.Sorts.Add(entry)
                    Next
                Case Else
                    If last <> first Then Throw Unreadable(first)
                    query.TopCount = ReadCount(first)
            End Select
        Next
        Return query
    End Function

    Private Function ReadCount(k As Integer) As Integer
        Dim count As Integer
        If k >= _tok.Count OrElse Not Integer.TryParse(_tok(k).Text, count) Then Throw New FormatException("TOP and LIMIT need a whole number.")
        Return count
    End Function

    ''' <summary>
    ''' A select item: an alias after AS, or a bare name right after a value, is split off; a plain
    ''' [qualifier.]column fills Qualifier/ColumnName, anything else becomes the Expression.
    ''' </summary>
    Private Function ReadColumn(first As Integer, last As Integer) As ColumnEntry
        Dim entry As New ColumnEntry()
        Dim exprLast = last
        If last > first AndAlso IsIdent(last) Then
            Dim previous = _tok(last - 1).Text
            If Word(last - 1, "AS") Then
                exprLast = last - 2
            ElseIf (Char.IsLetterOrDigit(previous.Last()) OrElse ")]`'""_".IndexOf(previous.Last()) >= 0) AndAlso
                   (Not Keywords.Contains(previous) OrElse Word(last - 1, "END", "NULL")) Then
                exprLast = last - 1
            End If
            If exprLast < first Then Throw Unreadable(first)
            If exprLast < last Then entry.AliasName = Unquote(_tok(last).Text)
        End If
        If Not TryColumn(first, exprLast, entry.Qualifier, entry.ColumnName) Then entry.Expression = Text(first, exprLast)
        Return entry
    End Function

    ''' <summary>
    ''' Tables after FROM, a comma or CROSS JOIN are listed alone; after [INNER|LEFT|RIGHT [OUTER]]
    ''' JOIN the ON condition becomes a JoinEntry.
    ''' </summary>
    Private Sub ReadFrom(query As SavedQuery, first As Integer, last As Integer)
        Dim k = first
        Dim joinType As QueryJoinType? = Nothing
        Do
            Dim table = ReadTable(k)
            query.Tables.Add(table)
            If joinType.HasValue Then
                If Not Word(k, "ON") OrElse k >= last Then Throw Unreadable(k)
                Dim onEnd = k + 1
                While onEnd <= last AndAlso Not (_tok(onEnd).Depth = 0 AndAlso (_tok(onEnd).Text = "," OrElse Word(onEnd, "JOIN", "INNER", "LEFT", "RIGHT", "CROSS", "FULL")))
                    onEnd += 1
                End While
                query.Joins.Add(ReadJoin(k + 1, onEnd - 1, joinType.Value, table))
                k = onEnd
            End If
            If k > last Then Exit Do

            If _tok(k).Text = "," OrElse (Word(k, "CROSS") AndAlso Word(k + 1, "JOIN")) Then
                joinType = Nothing
                k += If(_tok(k).Text = ",", 1, 2)
                Continue Do
            End If
            joinType = If(Word(k, "LEFT"), QueryJoinType.LeftJoin, If(Word(k, "RIGHT"), QueryJoinType.RightJoin, QueryJoinType.InnerJoin))
            If Word(k, "LEFT", "RIGHT") AndAlso Word(k + 1, "OUTER") Then
                k += 2
            ElseIf Word(k, "LEFT", "RIGHT", "INNER") Then
                k += 1
            End If
            If Not Word(k, "JOIN") Then Throw Unreadable(k)
            k += 1
        Loop
    End Sub

    ''' <summary>
    ''' [schema.]table [[AS] alias] [WITH (hint)]; TableHint holds the text inside the parentheses.
    ''' k moves past what was read.
    ''' </summary>
    Private Function ReadTable(ByRef k As Integer) As TableEntry
        If Not IsIdent(k) Then Throw Unreadable(k)
        Dim table As New TableEntry() With {.TableName = Unquote(_tok(k).Text)}
        k += 1
        While Word(k, ".") AndAlso IsIdent(k + 1)
            table.SchemaName = table.TableName
            table.TableName = Unquote(_tok(k + 1).Text)
            k += 2
        End While
        If Word(k, "AS") AndAlso Not IsIdent(k + 1) Then Throw Unreadable(k)
        If Word(k, "AS") Then k += 1
        If IsIdent(k) Then
            table.AliasName = Unquote(_tok(k).Text)
            k += 1
        End If
        If Word(k, "WITH") AndAlso Word(k + 1, "(") Then
            Dim close = k + 2
            While _tok(close).Text <> ")" OrElse _tok(close).Depth <> _tok(k).Depth
                close += 1
            End While
            If close = k + 2 Then Throw Unreadable(k)
            table.TableHint = Text(k + 2, close - 1)
            k = close + 1
        End If
        Return table
    End Function

    ''' <summary>
    ''' The first ANDed part of the form q.a = q.b gives the columns; the other parts stay as
    ''' AdditionalCondition. Columns written from the joined table's side invert LEFT and RIGHT, so
    ''' the join keeps its meaning with Left = the column left of "=".
    ''' </summary>
    Private Function ReadJoin(first As Integer, last As Integer, joinType As QueryJoinType, table As TableEntry) As JoinEntry
        While Wraps(first, last)
            first += 1
            last -= 1
        End While
        If Split(first, last, "OR").Count > 1 Then Throw New FormatException("A JOIN condition with a top-level OR cannot be imported.")

        Dim parts = Split(first, last, "AND")
        Dim join As New JoinEntry()
        Dim equality = parts.FirstOrDefault(Function(p) p(1) - p(0) = 6 AndAlso _tok(p(0) + 3).Text = "=" AndAlso
                                                TryColumn(p(0), p(0) + 2, join.LeftQualifier, join.LeftColumn) AndAlso
                                                TryColumn(p(0) + 4, p(1), join.RightQualifier, join.RightColumn))
        If equality Is Nothing Then Throw New FormatException("Each JOIN needs an ON condition comparing two qualified columns with '='.")
        join.AdditionalCondition = String.Join(" AND ", parts.Where(Function(p) p IsNot equality).Select(Function(p) Text(p(0), p(1))))

        Dim joined = If(String.IsNullOrEmpty(table.AliasName), table.TableName, table.AliasName)
        If String.Equals(join.LeftQualifier, joined, StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(join.RightQualifier, joined, StringComparison.OrdinalIgnoreCase) AndAlso joinType <> QueryJoinType.InnerJoin Then
            joinType = If(joinType = QueryJoinType.LeftJoin, QueryJoinType.RightJoin, QueryJoinType.LeftJoin)
        End If
        join.JoinType = joinType
        Return join
    End Function

    ''' <summary>
    ''' Splits a WHERE or HAVING at top-level AND/OR. A parenthesised single condition is unwrapped,
    ''' and a parenthesised group of ORs that is itself ORed on (or stands alone), as the designer
    ''' writes its OR filters, is read as OR conditions.
    ''' </summary>
    Private Sub ReadConditions(target As List(Of QueryCondition), first As Integer, last As Integer, useOr As Boolean)
        Dim parts = Split(first, last, "AND", "OR")
        For Each part In parts
            Dim isOr = If(part(2) < 0, useOr, Word(part(2), "OR"))
            Dim inner = If(Wraps(part(0), part(1)), Split(part(0) + 1, part(1) - 1, "AND", "OR"), Nothing)
            If inner IsNot Nothing AndAlso (isOr OrElse parts.Count = 1 OrElse inner.Count = 1) AndAlso inner.Skip(1).All(Function(p) Word(p(2), "OR")) Then
                ReadConditions(target, part(0) + 1, part(1) - 1, isOr OrElse inner.Count > 1)
                Continue For
            End If

            Dim condition As New QueryCondition() With {.UseOr = isOr}
            Dim columnLast = part(0)
            While columnLast + 2 <= part(1) AndAlso _tok(columnLast + 1).Text = "."
                columnLast += 2
            End While
            If columnLast < part(1) AndAlso Word(columnLast + 1, ConditionOperators) AndAlso
               TryColumn(part(0), columnLast, condition.Qualifier, condition.ColumnName) Then
                condition.Condition = Text(columnLast + 1, part(1))
            Else
                condition.Expression = Text(part(0), part(1))
            End If
            target.Add(condition)
        Next
    End Sub

    ''' <summary>
    ''' Splits tokens first..last at the top-level separator words. Each part is {first, last,
    ''' index of the separator before it or -1}. The AND of a BETWEEN does not split; an empty part
    ''' throws.
    ''' </summary>
    Private Function Split(first As Integer, last As Integer, ParamArray separators As String()) As List(Of Integer())
        Dim parts As New List(Of Integer())()
        Dim depth = If(first <= last, _tok(first).Depth, 0)
        Dim start = first
        Dim separator = -1
        Dim between = False
        For k = first To last + 1
            Dim atSeparator = k > last OrElse (_tok(k).Depth = depth AndAlso Word(k, separators))
            If k <= last AndAlso _tok(k).Depth = depth AndAlso Word(k, "BETWEEN") Then between = True
            If atSeparator AndAlso between AndAlso Word(k, "AND") Then
                between = False
            ElseIf atSeparator Then
                If k = start Then Throw Unreadable(k)
                parts.Add({start, k - 1, separator})
                separator = k
                start = k + 1
            End If
        Next
        Return parts
    End Function

    ''' <summary>
    ''' True when first..last is a plain column with up to two qualifying parts; the qualifier is
    ''' the part right before the column, without its quotes.
    ''' </summary>
    Private Function TryColumn(first As Integer, last As Integer, ByRef qualifier As String, ByRef column As String) As Boolean
        If (last - first) Mod 2 <> 0 OrElse last - first > 4 OrElse last < first Then Return False
        For k = first To last
            If If((k - first) Mod 2 = 0, Not IsIdent(k), _tok(k).Text <> ".") Then Return False
        Next
        column = Unquote(_tok(last).Text)
        qualifier = If(last > first, Unquote(_tok(last - 2).Text), String.Empty)
        Return True
    End Function

    Private Function Wraps(first As Integer, last As Integer) As Boolean
        Return last > first AndAlso _tok(first).Text = "(" AndAlso _tok(last).Text = ")" AndAlso
               Enumerable.Range(first + 1, last - first - 1).All(Function(k) _tok(k).Depth > _tok(first).Depth)
    End Function

    ''' <summary>Whether token k is, unquoted, one of the words (or symbols), ignoring case.</summary>
    Private Function Word(k As Integer, ParamArray words As String()) As Boolean
        Return k >= 0 AndAlso k < _tok.Count AndAlso words.Any(Function(w) String.Equals(w, _tok(k).Text, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function IsIdent(k As Integer) As Boolean
        If k < 0 OrElse k >= _tok.Count Then Return False
        Dim s = _tok(k).Text
        Return "[""`".IndexOf(s(0)) >= 0 OrElse ((Char.IsLetter(s(0)) OrElse "_@#".IndexOf(s(0)) >= 0) AndAlso Not Keywords.Contains(s))
    End Function

    Private Shared Function Unquote(s As String) As String
        If "[""`".IndexOf(s(0)) < 0 Then Return s
        Dim close = If(s(0) = "["c, "]", s(0).ToString())
        Return s.Substring(1, s.Length - 2).Replace(close & close, close)
    End Function

    ''' <summary>The original text of tokens first..last, spacing kept.</summary>
    Private Function Text(first As Integer, last As Integer) As String
        Return _sql.Substring(_tok(first).Start, _tok(last).Start + _tok(last).Text.Length - _tok(first).Start)
    End Function

    Private Function Unreadable(k As Integer) As Exception
        If k >= _tok.Count Then Return New FormatException("The SQL statement ends too early.")
        Return New FormatException($"The SQL statement cannot be read near '{Text(k, Math.Min(k + 4, _tok.Count - 1))}'.")
    End Function

End Class
