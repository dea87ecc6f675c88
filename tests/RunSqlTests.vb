Imports System.Reflection

Public Class RunSqlTests

    <Fact>
    Public Sub CommandTypeIsReadFromTheFirstKeywordAfterComments()
        Dim nl = Environment.NewLine
        ' Each key is SQL text and each value its expected type. Line and block comments are
        ' skipped, a WITH prefix still counts as a select, and INSERT or comment-only text gives
        ' Unknown.
        Dim expected As New Dictionary(Of String, QueryCommandType) From {
            {"-- a" & nl & "/* b */ select 1", QueryCommandType.SelectCommand},
            {"WITH x AS (SELECT 1) SELECT * FROM x", QueryCommandType.SelectCommand},
            {"/* b */update t set a = 1", QueryCommandType.UpdateCommand},
            {"-- a" & nl & "DELETE FROM t", QueryCommandType.DeleteCommand},
            {"INSERT INTO t VALUES (1)", QueryCommandType.Unknown},
            {"-- only a comment", QueryCommandType.Unknown}}
        For Each pair In expected
            Dim actual As QueryCommandType
            ' TryGetCommandType must return True exactly for the known types. When it returns
            ' False, actual must still hold Unknown.
            Assert.Equal(pair.Value <> QueryCommandType.Unknown, QueryDesignerForm.TryGetCommandType(pair.Key, actual))
            Assert.Equal(pair.Value, actual)
            Assert.Equal(pair.Value = QueryCommandType.SelectCommand, QueryDesignerForm.IsSqlSelectCommand(pair.Key))
        Next
    End Sub

    <Fact>
    Public Sub RunStateSwapsExecuteAndCancelAndCancelStopsTheQuery()
        Dim flags = BindingFlags.Instance Or BindingFlags.NonPublic
        ' ChangeExecutionStateUI is private, so it is fetched by reflection. It is called with
        ' True for a running query and False for idle.
        Dim setRunning = GetType(QueryDesignerForm).GetMethod("ChangeExecutionStateUI", flags)
        Using form As New QueryDesignerForm()
            setRunning.Invoke(form, New Object() {True})
            Assert.False(form.btnExecute.Enabled)
            Assert.True(form.btnCancelQuery.Enabled)
            Dim query As New CancellableQuery()
            ' A query object is placed in the private running slot, so the Cancel button has
            ' something to cancel without any SQL being run.
            GetType(QueryDesignerForm).GetField("_runningQuery", flags).SetValue(form, query)
            form.btnCancelQuery.PerformClick()
            Assert.True(query.IsCancelRequested)
            setRunning.Invoke(form, New Object() {False})
            Assert.True(form.btnExecute.Enabled)
            Assert.False(form.btnCancelQuery.Enabled)
        End Using
    End Sub

End Class
