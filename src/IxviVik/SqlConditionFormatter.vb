Imports QueryDesigner
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Global.IxviVik
''' <summary>
''' Static helpers that turn free-form filter text such as "&gt; 5 OR 7" into SQL predicates against
''' a given column expression, quoting text and formatting dates according to a data type name and a
''' dialect.
''' </summary>
Public NotInheritable Class SqlConditionFormatter
    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' With no data type, IsDateTimeType and IsStringOrDateType both see an empty name, so values
    ''' pass through unquoted and are not parsed as dates. SQL Server is the fixed dialect for both
    ''' public overloads.
    ''' </summary>
    Public Shared Function FormatForExpression(ByVal expressionSql As String, ByVal conditionText As String) As String
        Return BuildCondition(expressionSql, conditionText, String.Empty, DatabaseDialect.SqlServer)
    End Function

    ''' <summary>
    ''' The data type name, e.g. "nvarchar(50)" or "datetime2", decides whether bare values get
    ''' quoted or turned into dialect date literals.
    ''' </summary>
    Public Shared Function FormatForExpression(ByVal expressionSql As String, ByVal conditionText As String, ByVal dataType As String) As String
        Return BuildCondition(expressionSql, conditionText, dataType, DatabaseDialect.SqlServer)
    End Function

    ''' <summary>
    ''' Splits the condition on top-level AND/OR, formats each piece against expressionSql, then
    ''' rejoins the pieces with the same connectors. Example: expression t.Qty and text "&gt; 5 OR
    ''' 7" give parts "&gt; 5" and "7" joined by OR. The second part borrows "&gt;", and the result
    ''' is "(t.Qty &gt; 5 OR t.Qty &gt; 7)".
    ''' </summary>
    Friend Shared Function BuildCondition( _
        ByVal expressionSql As String, _
        ByVal conditionText As String, _
        ByVal dataType As String, _
        ByVal targetDialect As DatabaseDialect) As String

        If String.IsNullOrWhiteSpace(conditionText) Then
            Return String.Empty
        End If

        ' Without a left-hand side there is nothing to compare against, so the condition text is
        ' returned trimmed on its own.
        If String.IsNullOrWhiteSpace(expressionSql) Then
            Return conditionText.Trim()
        End If

        Dim targetSql As List(Of String) = New List(Of String)()
        Dim operators As List(Of String) = New List(Of String)()
        SplitConditionExpressions(conditionText.Trim(), targetSql, operators)

        If targetSql.Count = 0 Then
            Return expressionSql & " " & conditionText.Trim()
        End If

        ' The operator on the first part is the default for later parts that are bare values. When
        ' the first part is itself a bare value, "=" is used, so "'A' OR 'B'" becomes "x = 'A' OR
        ' x = 'B'".
        Dim firstOperator As String = FindOperatorPrefix(targetSql(0))
        If String.IsNullOrWhiteSpace(firstOperator) Then
            firstOperator = "="
        End If

        Dim resultBuilder As StringBuilder = New StringBuilder()
        For index As Integer = 0 To targetSql.Count - 1
            If index > 0 Then
                ' Connectors come back from MatchLogicalOperatorToken in upper case, so a
                ' lower-case "or" in the input still appears here as OR and is found by the
                ' Contains check below.
                resultBuilder.Append(" ").Append(operators(index - 1)).Append(" ")
            End If

            resultBuilder.Append(BuildConditionForSingleExpression( _
                expressionSql, targetSql(index), firstOperator, dataType, targetDialect))
        Next

        ' An OR inside one filter is wrapped, so the AND that joins it to other filters cannot split it.
        If operators.Contains("OR") Then Return "(" & resultBuilder.ToString() & ")"
        Return resultBuilder.ToString()
    End Function

    ''' <summary>
    ''' Tries the shapes in a fixed order: a BETWEEN range, then a parenthesised OR list, then a
    ''' leading operator, then a bare value. Anything else, such as a full predicate "t.Other IS
    ''' NULL", is returned unchanged. The BETWEEN and OR-list checks run before the generic operator
    ''' branch because both texts also start with an operator.
    ''' </summary>
    Private Shared Function BuildConditionForSingleExpression( _
        ByVal expressionSql As String, _
        ByVal targetSql As String, _
        ByVal inferredPrefix As String, _
        ByVal dataType As String, _
        ByVal targetDialect As DatabaseDialect) As String

        Dim current As String = targetSql.Trim()
        ' An empty part, e.g. from text that begins with AND, yields the bare expression.
        If current.Length = 0 Then
            Return expressionSql
        End If

        Dim splitBetween As String = TrySplitBetweenCondition(expressionSql, current, dataType, targetDialect)
        If splitBetween.Length > 0 Then
            Return splitBetween
        End If

        Dim explicit As String = TryExpandOrList(expressionSql, current, dataType, targetDialect)
        If explicit.Length > 0 Then
            Return explicit
        End If

        If StartsWithOperator(current) Then
            Dim op As String = FindOperatorPrefix(current)
            ' Cutting op.Length characters works because FindOperatorPrefix upper-cases without
            ' changing length and current is already trimmed; "like 'a%'" gives op "LIKE" and
            ' operand "'a%'". Operators with no operand, such as IS NULL, produce "x IS NULL" with
            ' no trailing space.
            Dim operand As String = current.Substring(op.Length).Trim()
            Return expressionSql & " " & op & If(operand.Length > 0, " " & ReplaceStringLiteralsIfMissing(op, operand, dataType, targetDialect), String.Empty)
        End If

        If LooksLikeLiteral(current) OrElse LooksLikeFinalValue(current) Then
            ' A bare value gets the inferred operator, so "7" after "> 5 OR" becomes "x > 7", and
            ' a number on a numeric column stays unquoted.
            Return expressionSql & " " & inferredPrefix & " " & FormatLiteralForType(current, dataType, targetDialect)
        End If

        Return current
    End Function

    ''' <summary>
    ''' Rebuilds "[NOT] BETWEEN low AND high" with each bound formatted for the data type. The match
    ''' is case-insensitive and the output keywords are upper case. Example for a varchar column:
    ''' "between A and C" becomes "x BETWEEN 'A' AND 'C'".
    ''' </summary>
    Private Shared Function TrySplitBetweenCondition( _
        ByVal expressionSql As String, _
        ByVal targetSql As String, _
        ByVal dataType As String, _
        ByVal targetDialect As DatabaseDialect) As String

        ' The lazy second group stops at the first AND. So in "BETWEEN 1 AND 5 AND 9" the low
        ' bound is "1", and everything after that AND, "5 AND 9", is the high bound.
        Dim match As Match = Regex.Match(targetSql.Trim(), "^(NOT\s+)?BETWEEN\s+(.+?)\s+AND\s+(.+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not match.Success Then
            Return String.Empty
        End If

        ' Group 1 keeps the whitespace matched after NOT, which supplies the space before BETWEEN;
        ' it is empty when NOT is absent.
        Dim prefix As String = match.Groups(1).Value.ToUpperInvariant()
        Dim range As String = match.Groups(2).Value.Trim()
        If range.Length = 0 Then
            Return String.Empty
        End If

        Dim parts As List(Of String) = New List(Of String) From {range, match.Groups(3).Value}
        If parts.Count = 0 Then
            Return String.Empty
        End If

        Dim formattedParts As List(Of String) = New List(Of String)()
        For Each part As String In parts
            Dim operand As String = part.Trim()
            If operand.Length = 0 Then
                Continue For
            End If

            formattedParts.Add(FormatLiteralForType(operand, dataType, targetDialect))
        Next

        If formattedParts.Count = 0 Then
            Return String.Empty
        End If

        Return expressionSql & " " & prefix & "BETWEEN " & String.Join(" AND ", formattedParts)
    End Function

    ''' <summary>
    ''' Splits an IN list on commas that lie outside single-quoted strings, treating a doubled quote
    ''' inside a string as an escaped quote. Example: "'a,b', 'it''s', 3" yields "'a,b'", "'it''s'"
    ''' and "3". Items are trimmed, and there is always at least one item, which is an empty string
    ''' for empty input.
    ''' </summary>
    Private Shared Function SplitList(ByVal value As String) As List(Of String)
        Dim result As List(Of String) = New List(Of String)()
        Dim builder As StringBuilder = New StringBuilder()
        Dim inString As Boolean = False
        Dim index As Integer = 0

        While index < value.Length
            Dim current As Char = value(index)

            If current = "'"c Then
                builder.Append(current)
                If inString Then
                    ' A doubled quote inside a string keeps the scan inside it: both characters
                    ' are copied and the string state is not toggled.
                    If index + 1 < value.Length AndAlso value(index + 1) = "'"c Then
                        builder.Append("'"c)
                        index += 2
                        Continue While
                    End If
                End If

                inString = Not inString
            ElseIf current = ","c AndAlso Not inString Then
                result.Add(builder.ToString().Trim())
                builder.Clear()
            Else
                builder.Append(current)
            End If

            index += 1
        End While

        result.Add(builder.ToString().Trim())
        Return result
    End Function

    ''' <summary>
    ''' Expands "op (v1 OR v2 ...)" into one comparison per value, e.g. "= ('A' OR 'B')" on a
    ''' varchar column becomes "(x = 'A' OR x = 'B')". It returns an empty string, so the caller
    ''' falls through, when any of these hold: no leading operator, no enclosing parentheses, only
    ''' one alternative (as with a comma list), any AND connector, or any alternative that is not
    ''' literal-like.
    ''' </summary>
    Private Shared Function TryExpandOrList( _
        ByVal expressionSql As String, _
        ByVal targetSql As String, _
        ByVal dataType As String, _
        ByVal targetDialect As DatabaseDialect) As String

        Dim trimmed As String = targetSql.Trim()
        Dim keyword As String = FindOperatorPrefix(trimmed)
        If String.IsNullOrWhiteSpace(keyword) Then
            Return String.Empty
        End If

        Dim suffix As String = trimmed.Substring(keyword.Length).Trim()

        If suffix.Length < 2 OrElse suffix(0) <> "("c OrElse suffix(suffix.Length - 1) <> ")"c Then
            Return String.Empty
        End If

        Dim inner As String = suffix.Substring(1, suffix.Length - 2).Trim()
        If inner.Length = 0 Then
            Return String.Empty
        End If

        Dim parts As List(Of String) = New List(Of String)()
        Dim separators As List(Of String) = New List(Of String)()
        SplitConditionExpressions(inner, parts, separators)
        If parts.Count <= 1 Then
            Return String.Empty
        End If

        For Each separator As String In separators
            If Not String.Equals(separator, "OR", StringComparison.OrdinalIgnoreCase) Then
                Return String.Empty
            End If
        Next

        Dim builder As StringBuilder = New StringBuilder()
        builder.Append("(")
        For index As Integer = 0 To parts.Count - 1
            Dim literal As String = parts(index).Trim()
            ' An alternative may repeat the equals sign, as in "(=1 OR =2)". The sign is dropped
            ' so that the value alone is tested and formatted.
            If literal.StartsWith("=", StringComparison.Ordinal) Then
                literal = literal.Substring(1).Trim()
            End If

            If Not LooksLikeLiteral(literal) AndAlso Not LooksLikeFinalValue(literal) Then
                Return String.Empty
            End If

            If index > 0 Then
                builder.Append(" OR ")
            End If

            builder.Append(expressionSql).Append(" ").Append(keyword).Append(" ").Append(FormatLiteralForType(literal, dataType, targetDialect))
        Next

        builder.Append(")")
        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Formats the operand that follows an explicit operator: an IN list item by item, BETWEEN
    ''' bounds one at a time, and anything else as a single value.
    ''' </summary>
    Private Shared Function ReplaceStringLiteralsIfMissing( _
        ByVal operatorText As String, _
        ByVal value As String, _
        ByVal dataType As String, _
        ByVal targetDialect As DatabaseDialect) As String

        Dim keyword As String = operatorText.Trim().ToUpperInvariant()
        Dim suffix As String = value.Trim()

        If keyword = "IN" OrElse keyword = "NOT IN" Then
            If suffix.Length >= 2 AndAlso suffix(0) = "("c AndAlso suffix(suffix.Length - 1) = ")"c Then
                ' For varchar, "IN (A, 'B')" becomes "('A', 'B')". The items are rejoined with ",
                ' " whatever spacing the input had.
                Dim items As List(Of String) = SplitList(suffix.Substring(1, suffix.Length - 2))
                Dim formattedItems As List(Of String) = New List(Of String)()
                For Each item As String In items
                    formattedItems.Add(FormatLiteralForType(item, dataType, targetDialect))
                Next

                Return "(" & String.Join(", ", formattedItems) & ")"
            End If
        End If

        If keyword = "BETWEEN" OrElse keyword = "NOT BETWEEN" Then
            ' Adding 5 skips the five characters of " AND ". An operand with no single-spaced AND
            ' is formatted whole below.
            Dim andIndex As Integer = suffix.IndexOf(" AND ", StringComparison.OrdinalIgnoreCase)
            If andIndex > 0 Then
                Dim left As String = suffix.Substring(0, andIndex).Trim()
                Dim right As String = suffix.Substring(andIndex + 5).Trim()
                Return FormatLiteralForType(left, dataType, targetDialect) & " AND " & FormatLiteralForType(right, dataType, targetDialect)
            End If
        End If

        ' LIKE patterns are formatted as one value, so wildcard characters are left as typed.
        If keyword = "LIKE" OrElse keyword = "NOT LIKE" Then
            Return FormatLiteralForType(suffix, dataType, targetDialect)
        End If

        Return FormatLiteralForType(suffix, dataType, targetDialect)
    End Function

    ''' <summary>
    ''' Decides how one value is written. Date types are parsed and re-rendered for the dialect, and
    ''' text types are quoted. Every other type, including an unknown or empty one, leaves the value
    ''' as typed.
    ''' </summary>
    Private Shared Function FormatLiteralForType( _
        ByVal value As String, _
        ByVal dataType As String, _
        ByVal targetDialect As DatabaseDialect) As String

        Dim trimmed As String = value.Trim()
        If trimmed.Length = 0 Then
            Return trimmed
        End If

        If IsDateTimeType(dataType) Then
            Dim parsedDate As DateTime
            If TryParseDateLiteral(trimmed, parsedDate) Then
                Return FormatDateTimeLiteral(parsedDate, targetDialect, LiteralSuggestsTime(trimmed, dataType))
            End If

            ' A date-typed value that does not parse, such as a function call, is passed through
            ' untouched rather than quoted.
            Return trimmed
        End If

        If Not IsStringOrDateType(dataType) Then
            Return trimmed
        End If

        ' Values already quoted, boolean-like words, #-delimited values and anything containing
        ' parentheses or " OR " are kept as typed, so expressions are not turned into strings.
        If trimmed.StartsWith("'", StringComparison.Ordinal) AndAlso trimmed.EndsWith("'", StringComparison.Ordinal) Then
            Return trimmed
        End If

        Dim normalizedKeyword As String = trimmed.ToUpperInvariant()
        If normalizedKeyword = "TRUE" OrElse normalizedKeyword = "FALSE" OrElse normalizedKeyword = "T" Then
            Return trimmed
        End If

        If trimmed.StartsWith("#", StringComparison.Ordinal) AndAlso trimmed.EndsWith("#", StringComparison.Ordinal) Then
            Return trimmed
        End If

        If LooksLikeExpression(trimmed) Then
            Return trimmed
        End If

        ' Embedded quotes are doubled, so O'Neil becomes 'O''Neil'.
        Return "'" & trimmed.Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Besides the exact names, any normalized name containing "date" or "time" counts. So
    ''' "timestamp with time zone" and "datetime2(7)" are both date types.
    ''' </summary>
    Private Shared Function IsDateTimeType(ByVal dataType As String) As Boolean
        Dim normalized As String = NormalizeDataType(dataType)
        If normalized.Length = 0 Then
            Return False
        End If

        If normalized = "date" OrElse _
           normalized = "time" OrElse _
           normalized = "datetime" OrElse _
           normalized = "datetime2" Then
            Return True
        End If

        Return normalized.Contains("smalldatetime") OrElse _
               normalized.Contains("timestamp") OrElse _
               normalized.Contains("date") OrElse _
               normalized.Contains("time")
    End Function

    ''' <summary>
    ''' Lower-cases, trims and drops a size suffix, so "NVARCHAR(50)" becomes "nvarchar". Null
    ''' becomes an empty string, and a name that starts with "(" is kept whole.
    ''' </summary>
    Private Shared Function NormalizeDataType(ByVal dataType As String) As String
        Dim normalized As String = (If(dataType, String.Empty)).Trim().ToLowerInvariant()
        Dim parenthesisIndex As Integer = normalized.IndexOf("("c)
        If parenthesisIndex > 0 Then
            normalized = normalized.Substring(0, parenthesisIndex).Trim()
        End If

        Return normalized
    End Function

    ''' <summary>
    ''' Accepts a value wrapped in one pair of quotes or # signs. Values with parentheses, such as
    ''' function calls, and values with no "/", "-" or "." separator, such as plain numbers, are
    ''' rejected before parsing.
    ''' </summary>
    Private Shared Function TryParseDateLiteral(ByVal value As String, ByRef result As DateTime) As Boolean
        Dim trimmed As String = value.Trim()
        If trimmed.Length >= 2 AndAlso _
           (trimmed.StartsWith("'", StringComparison.Ordinal) AndAlso trimmed.EndsWith("'", StringComparison.Ordinal) OrElse _
            trimmed.StartsWith("#", StringComparison.Ordinal) AndAlso trimmed.EndsWith("#", StringComparison.Ordinal)) Then
            trimmed = trimmed.Substring(1, trimmed.Length - 2).Trim()
        End If

        If trimmed.Length = 0 Then
            Return False
        End If

        If trimmed.IndexOf("("c) >= 0 OrElse trimmed.IndexOf(")"c) >= 0 Then
            Return False
        End If

        If trimmed.IndexOf("/"c) < 0 AndAlso trimmed.IndexOf("-"c) < 0 AndAlso trimmed.IndexOf("."c) < 0 Then
            Return False
        End If

        ' TryParseExact tries these formats in order with the invariant culture, so a slash date
        ' without a time is read day first when that is valid. The month-first patterns all
        ' require a time.
        Dim formats As String() = { _
            "yyyy-MM-dd", _
            "yyyy/MM/dd", _
            "dd/MM/yyyy", _
            "dd-MM-yyyy", _
            "dd.MM.yyyy", _
            "yyyy-MM-dd HH:mm:ss", _
            "yyyy-MM-dd HH:mm", _
            "yyyy-MM-dd H:mm:ss", _
            "yyyy-MM-dd H:mm", _
            "dd/MM/yyyy HH:mm:ss", _
            "dd/MM/yyyy HH:mm", _
            "MM/dd/yyyy HH:mm:ss", _
            "MM/dd/yyyy HH:mm"}

        If DateTime.TryParseExact(trimmed, formats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, result) Then
            Return True
        End If

        ' The fallback uses the machine's current culture, so the forms it accepts depend on
        ' regional settings.
        Return DateTime.TryParse(trimmed, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, result)
    End Function

    ''' <summary>
    ''' Any colon in the typed value, e.g. "10:30", makes the rendered literal keep its time of day.
    ''' </summary>
    Private Shared Function LiteralSuggestsTime(ByVal value As String, ByVal dataType As String) As Boolean
        Return value.Trim().IndexOf(":"c) >= 0
    End Function

    ''' <summary>
    ''' Access gets #-delimited literals and SQL Server an ISO form with a T between date and time.
    ''' MySQL, PostgreSQL, SQLite and ODBC get a space-separated form, and any other dialect drops
    ''' the time.
    ''' </summary>
    Private Shared Function FormatDateTimeLiteral( _
        ByVal value As DateTime, _
        ByVal targetDialect As DatabaseDialect, _
        ByVal includeTime As Boolean) As String

        Select Case targetDialect
            Case DatabaseDialect.MicrosoftAccess
                If includeTime Then
                    Return "#" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "#"
                End If

                Return "#" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "#"
            Case DatabaseDialect.SqlServer
                If includeTime Then
                    Return "'" & value.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture) & "'"
                End If

                Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
            Case DatabaseDialect.MySql, DatabaseDialect.PostgreSql, DatabaseDialect.SQLite, DatabaseDialect.Odbc
                If includeTime Then
                    Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
                End If

                Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
            Case Else
                Return "'" & value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        End Select
    End Function

    ''' <summary>
    ''' Decides whether a value must be quoted. Exact text type names and any name containing char,
    ''' text, clob or memo, e.g. "nchar" or "longtext", count; an empty name does not.
    ''' </summary>
    Private Shared Function IsStringOrDateType(ByVal dataType As String) As Boolean
        Dim normalized As String = NormalizeDataType(dataType)
        If normalized.Length = 0 Then
            Return False
        End If

        Select Case normalized
            Case "char", "varchar", "longvarchar", "memo", "text", "clob", "nvarchar"
                Return True
        End Select

        Return normalized.Contains("char") OrElse _
               normalized.Contains("text") OrElse _
               normalized.Contains("clob") OrElse _
               normalized.Contains("memo") OrElse _
               normalized.Contains("date") OrElse _
               normalized.Contains("datetime") OrElse _
               normalized.Contains("datetime2") OrElse _
               normalized.Contains("smalldatetime") OrElse _
               normalized.Contains("timestamp")
    End Function

    ''' <summary>
    ''' True only for a single bare word starting with a letter, such as Smith, so that it is
    ''' treated as a value. Text with spaces, parentheses or a leading operator is not.
    ''' </summary>
    Private Shared Function LooksLikeFinalValue(ByVal value As String) As Boolean
        Dim trimmed As String = value.Trim()
        If trimmed.Length = 0 Then
            Return False
        End If

        If StartsWithOperator(trimmed) Then
            Return False
        End If

        If trimmed.IndexOf(" ", StringComparison.Ordinal) >= 0 Then
            Return False
        End If

        If trimmed.IndexOf(" OR ", StringComparison.Ordinal) >= 0 Then
            Return False
        End If

        If trimmed.IndexOf("(", StringComparison.Ordinal) >= 0 Then
            Return False
        End If

        Return Char.IsLetter(trimmed(0))
    End Function

    ''' <summary>
    ''' Parentheses or an upper-case " OR " mark a value as an expression that must not be wrapped
    ''' in quotes.
    ''' </summary>
    Private Shared Function LooksLikeExpression(ByVal targetSql As String) As Boolean
        Return targetSql.IndexOf(" OR ", StringComparison.Ordinal) >= 0 OrElse _
               targetSql.IndexOf("(", StringComparison.Ordinal) >= 0 OrElse _
               targetSql.IndexOf(")", StringComparison.Ordinal) >= 0
    End Function

    ''' <summary>
    ''' Longer operators are listed before their prefixes (&lt;&gt; before &lt;, &gt;= before &gt;,
    ''' IS NOT NULL before IS NULL), so the first match is the longest. A word operator matches only
    ''' when the next character is not a letter, digit or underscore, so "INVOICE" does not start
    ''' with IN. Symbols match straight away, as in "&lt;=10".
    ''' </summary>
    Private Shared Function StartsWithOperator(ByVal value As String) As Boolean
        Dim normalized As String = value.TrimStart().ToUpperInvariant()
        Dim operators As String() = { _
            "NOT BETWEEN", "IS NOT NULL", "NOT IN", "BETWEEN", _
            "IS NULL", "IN", "NOT LIKE", "LIKE", _
            "<>", "!=", ">=", "<=", "=", ">", "<"}

        For Each item As String In operators
            If normalized.StartsWith(item, StringComparison.Ordinal) AndAlso (normalized.Length = item.Length OrElse Not IsIdentifierChar(item(item.Length - 1)) OrElse Not IsIdentifierChar(normalized(item.Length))) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Uses the same list and test as StartsWithOperator but returns the canonical upper-case
    ''' operator or an empty string. The two lists must be kept in step, because the caller checks
    ''' with one and slices with the other's length.
    ''' </summary>
    Private Shared Function FindOperatorPrefix(ByVal value As String) As String
        Dim normalized As String = value.TrimStart().ToUpperInvariant()
        Dim operators As String() = { _
            "NOT BETWEEN", "IS NOT NULL", "NOT IN", "BETWEEN", _
            "IS NULL", "IN", "NOT LIKE", "LIKE", _
            "<>", "!=", ">=", "<=", "=", ">", "<"}

        For Each item As String In operators
            If normalized.StartsWith(item, StringComparison.Ordinal) AndAlso (normalized.Length = item.Length OrElse Not IsIdentifierChar(item(item.Length - 1)) OrElse Not IsIdentifierChar(normalized(item.Length))) Then
                Return item
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' True for values opening with a quote, #, sign or digit, e.g. -5 or 42, and for the words
    ''' TRUE, FALSE and T in any case.
    ''' </summary>
    Private Shared Function LooksLikeLiteral(ByVal value As String) As Boolean
        Dim trimmed As String = value.Trim()
        If trimmed.Length = 0 Then
            Return False
        End If

        Dim firstChar As Char = trimmed(0)
        If firstChar = "'"c OrElse firstChar = "#"c OrElse firstChar = "+"c OrElse firstChar = "-"c OrElse Char.IsDigit(firstChar) Then
            Return True
        End If

        Dim normalized As String = trimmed.ToUpperInvariant()
        Return normalized = "TRUE" OrElse _
               normalized = "FALSE" OrElse _
               normalized = "T"
    End Function

    ''' <summary>
    ''' Appends the top-level pieces to parts and their AND/OR connectors to operators, skipping
    ''' text inside single quotes and parentheses; parts always ends up one longer than operators.
    ''' Example: "BETWEEN 1 AND 5 OR = 9" gives parts "BETWEEN 1 AND 5" and "= 9" with connector OR.
    ''' </summary>
    Private Shared Sub SplitConditionExpressions( _
        ByVal value As String, _
        ByVal parts As List(Of String), _
        ByVal operators As List(Of String))

        Dim lastBoundary As Integer = 0
        Dim index As Integer = 0
        Dim depth As Integer = 0
        Dim inString As Boolean = False

        While index < value.Length
            Dim current As Char = value(index)

            If current = "'"c Then
                If inString AndAlso index + 1 < value.Length AndAlso value(index + 1) = "'"c Then
                    index += 2
                    Continue While
                End If

                inString = Not inString
                index += 1
                Continue While
            End If

            If inString Then
                index += 1
                Continue While
            End If

            If current = "("c Then
                depth += 1
                index += 1
                Continue While
            End If

            ' A closing parenthesis with no open one is not counted, so depth never goes negative.
            If current = ")"c AndAlso depth > 0 Then
                depth -= 1
                index += 1
                Continue While
            End If

            If depth = 0 Then
                Dim token As String = MatchLogicalOperatorToken(value, index)
                If token.Length > 0 Then
                    Dim part As String = value.Substring(lastBoundary, index - lastBoundary).Trim()
                    ' The AND inside an unfinished BETWEEN range is skipped without ending the
                    ' part. In the example above, the part "BETWEEN 1" triggers this, and the
                    ' split happens at OR instead.
                    If token = "AND" AndAlso LooksLikeIncompleteBetween(part) Then
                        index += token.Length
                        Continue While
                    End If

                    parts.Add(part)
                    operators.Add(token)
                    index += token.Length
                    lastBoundary = index
                    Continue While
                End If
            End If

            index += 1
        End While

        ' The text after the last connector is always added, even if empty, e.g. "= 5 AND" ends
        ' with an empty part.
        parts.Add(value.Substring(lastBoundary).Trim())
    End Sub

    ''' <summary>
    ''' OR is tested first. The two keywords cannot both match at one position, and the returned
    ''' token is always upper case.
    ''' </summary>
    Private Shared Function MatchLogicalOperatorToken(ByVal value As String, ByVal position As Integer) As String
        If MatchKeyword(value, position, "OR") Then
            Return "OR"
        End If

        If MatchKeyword(value, position, "AND") Then
            Return "AND"
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Matches the keyword case-insensitively and only as a whole word, so the AND inside BRAND and
    ''' the OR at the start of ORDER are ignored.
    ''' </summary>
    Private Shared Function MatchKeyword(ByVal value As String, ByVal position As Integer, ByVal keyword As String) As Boolean
        If position + keyword.Length > value.Length Then
            Return False
        End If

        If Not String.Equals(value.Substring(position, keyword.Length), keyword, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        Dim leadingBoundary As Boolean
        If position = 0 Then
            leadingBoundary = True
        Else
            leadingBoundary = Not IsIdentifierChar(value(position - 1))
        End If

        Dim followingIndex As Integer = position + keyword.Length
        Dim followingBoundary As Boolean = followingIndex >= value.Length OrElse Not IsIdentifierChar(value(followingIndex))
        Return leadingBoundary AndAlso followingBoundary
    End Function

    Private Shared Function IsIdentifierChar(ByVal value As Char) As Boolean
        Return Char.IsLetterOrDigit(value) OrElse value = "_"c
    End Function

    ''' <summary>
    ''' A part that starts with BETWEEN or NOT BETWEEN and has no " AND " yet is still missing its
    ''' high bound, so the next AND belongs to it.
    ''' </summary>
    Private Shared Function LooksLikeIncompleteBetween(ByVal value As String) As Boolean
        Dim normalized As String = value.TrimStart().ToUpperInvariant()
        If Not normalized.StartsWith("BETWEEN", StringComparison.Ordinal) Then
            If Not normalized.StartsWith("NOT BETWEEN", StringComparison.Ordinal) Then
                Return False
            End If
        End If

        Return normalized.IndexOf(" AND ", StringComparison.Ordinal) < 0
    End Function
End Class
End Namespace
