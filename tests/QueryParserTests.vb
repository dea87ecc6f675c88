''' <summary>
''' Feeds SQL text to QueryParser and checks the parts it returns: tables with schema, alias and
''' hint, and then joins, columns, filters, grouping, having and sorting. One test uses LoadFromSql
''' on a mix of quoting styles and LIMIT. A theory lists statements that must raise FormatException.
''' </summary>
Public Class QueryParserTests

    <Fact>
    Public Sub Parse_FullSelect_GivesEveryPart()
        Dim q = QueryParser.Parse(
            "SELECT DISTINCT TOP 10 o.[Id], c.Name AS CustName, COUNT(*) cnt" & Environment.NewLine &
            "FROM [dbo].[Orders] o WITH (NOLOCK)" & Environment.NewLine &
            "LEFT OUTER JOIN Customers AS c ON o.CustomerId = c.Id AND c.Active = 1" & Environment.NewLine &
            "WHERE o.Total > 5 AND o.Note LIKE 'a, b (%' OR (o.Id IN (1, 2) OR o.Total BETWEEN 1 AND 5)" & Environment.NewLine &
            "GROUP BY o.Id, c.Name HAVING COUNT(*) > 1 ORDER BY c.Name DESC, o.Id;")

        Assert.True(q.Distinct)
        Assert.Equal(10, q.TopCount)
        ' Brackets are removed, WITH (NOLOCK) becomes the table hint, and a table with no schema
        ' gets an empty one.
        Assert.Equal({"dbo|Orders|o|NOLOCK", "|Customers|c|"}, q.Tables.Select(Function(t) $"{t.SchemaName}|{t.TableName}|{t.AliasName}|{t.TableHint}"))
        Dim j = Assert.Single(q.Joins)
        ' The ON clause's column equality becomes the join pair, and the condition after AND is
        ' kept as text.
        Assert.Equal("o.CustomerId=c.Id|c.Active = 1", $"{j.LeftQualifier}.{j.LeftColumn}={j.RightQualifier}.{j.RightColumn}|{j.AdditionalCondition}")
        Assert.Equal(QueryJoinType.LeftJoin, j.JoinType)
        Assert.Equal({"o|Id||", "c|Name||CustName", "||COUNT(*)|cnt"}, q.Columns.Select(Function(c) $"{c.Qualifier}|{c.ColumnName}|{c.Expression}|{c.AliasName}"))
        ' The comma and bracket inside the LIKE string split nothing, BETWEEN's AND stays inside
        ' its condition, and only the two filters in the OR group have UseOr True.
        Assert.Equal({"o|Total|> 5|False", "o|Note|LIKE 'a, b (%'|False", "o|Id|IN (1, 2)|True", "o|Total|BETWEEN 1 AND 5|True"},
                     q.Filters.Select(Function(f) $"{f.Qualifier}|{f.ColumnName}|{f.Condition}|{f.UseOr}"))
        Assert.Equal({"o.Id", "c.Name"}, q.GroupBys.Select(Function(g) $"{g.Qualifier}.{g.ColumnName}"))
        Assert.Equal("COUNT(*) > 1", Assert.Single(q.Havings).Expression)
        Assert.Equal({"c.Name Descending", "o.Id Ascending"}, q.Sorts.Select(Function(s) $"{s.Qualifier}.{s.ColumnName} {s.Direction}"))
    End Sub

    <Fact>
    Public Sub Parse_LimitCommaListAndJoinWrittenFromJoinedSide()
        ' The apostrophe in the trailing comment does not open a string, and LIMIT 3 becomes the
        ' top count.
        Dim q = QueryParser.LoadFromSql("SELECT `a`.x FROM a, b RIGHT JOIN ""c"" ON c.y = b.y -- note's" & Environment.NewLine & "LIMIT 3")

        Assert.False(q.Distinct)
        Assert.Equal(3, q.TopCount)
        Assert.Equal({"a", "b", "c"}, q.Tables.Select(Function(t) t.TableName))
        Assert.Equal("a.x", $"{q.Columns(0).Qualifier}.{q.Columns(0).ColumnName}")
        ' "b RIGHT JOIN c ON c.y = b.y" keeps its meaning as "c LEFT JOIN b".
        Assert.Equal(QueryJoinType.LeftJoin, Assert.Single(q.Joins).JoinType)
    End Sub

    <Theory>
    <InlineData("UPDATE t SET a = 1")>
    <InlineData("SELECT a")>
    <InlineData("SELECT a FROM t WHERE (a = 1")>
    <InlineData("SELECT a FROM t WHERE a = 'x")>
    <InlineData("SELECT a FROM t ORDER BY a WHERE a = 1")>
    <InlineData("SELECT a FROM t INNER JOIN u ON a > 1")>
    <InlineData("SELECT a FROM t LIMIT 5 OFFSET 2")>
    <InlineData("SELECT a FROM (SELECT a FROM t) x")>
    Public Sub Parse_UnreadableStatement_Throws(sql As String)
        ' Each case must fail with FormatException: a statement that is not a SELECT, an unclosed
        ' bracket or quote, a misplaced clause, a join with no column equality, an OFFSET or a
        ' subquery.
        Assert.Throws(Of FormatException)(Function() QueryParser.Parse(sql))
    End Sub

End Class
