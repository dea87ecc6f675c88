Imports System.IO
Imports System.Reflection

Public Class SessionTests

    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    <Fact>
    Public Sub SavedSessionReadsBackTheSameDesign()
        ' A unique temp session file. The SQLite database path reuses its name with a .db
        ' extension, and that path is only named in the connection string.
        Dim file = Path.Combine(Path.GetTempPath(), "qd_sess_" & Guid.NewGuid().ToString("N") & ".gsql")
        Dim cs = "Data Source=" & Path.ChangeExtension(file, ".db")
        Try
            Using form As New QueryDesignerForm()
                ' The private fields a save needs are set directly instead of connecting: the
                ' connection, an empty schema and the path to write to.
                SetField(form, "_connection", New ConnectionInfo With {.Dialect = DatabaseDialect.SQLite, .ConnectionString = cs, .DisplayName = "qd"})
                SetField(form, "_schema", New DatabaseSchema())
                SetField(form, "_documentPath", file)
                ' The form's own query object is taken, so the design built below is the one
                ' SaveDocument writes.
                Dim query = CType(GetType(QueryDesignerForm).GetField("_query", Flags).GetValue(form), QueryDefinition)
                Dim c As New QueryTable With {.SchemaTable = New TableInfo With {.Name = "cust"}}
                ' Only orders has an alias, so the round trip covers both a set alias and an empty
                ' one.
                Dim o As New QueryTable With {.SchemaTable = New TableInfo With {.Name = "orders"}, .AliasName = "o"}
                query.Tables.AddRange({c, o})
                query.Joins.Add(New QueryJoin With {.LeftTable = o, .LeftColumn = "cust_id", .RightTable = c, .RightColumn = "id", .JoinType = QueryJoinType.LeftJoin})
                query.Columns.Add(New QueryColumn With {.Table = c, .SourceColumn = "name", .Filter = "= 'x'"})
                query.Columns.Add(New QueryColumn With {.Table = o, .SourceColumn = "total", .UpdateValue = "1"})
                query.CommandType = QueryCommandType.UpdateCommand
                Dim ok As Boolean
                ' SaveDocument is called with False and its Boolean result is kept. CloseMessages
                ' must collect no text, meaning a successful save shows no message box.
                Assert.Empty(CloseMessages(Sub() ok = CBool(CallPrivate(form, "SaveDocument", False))))
                Assert.True(ok)
                ' The title names the file, with no unsaved mark.
                Assert.EndsWith(" - " & Path.GetFileName(file), form.Text)

                ' The file is read back through SessionStore, separately from the form, so the
                ' check covers what was actually written.
                Dim session = SessionStore.Load(file)
                ' The stored connection string is Base64, so it is decoded before being compared
                ' with the original.
                Assert.Equal(cs, SessionStore.DecodeBase64(session.ConnectionString))
                Assert.Equal(CInt(DatabaseDialect.SQLite), session.Dialect)
                ' Both sides are flattened into one string: tables, joins, columns and command
                ' type, split by "/" and "|". Ids are in "D" format and enums are integers, so a
                ' lost, changed or reordered field makes the strings differ.
                Assert.Equal(String.Join("|", query.Tables.Select(Function(t) $"{t.Id:D} {t.SchemaTable.Name} {t.AliasName}")) & "/" &
                             String.Join("|", query.Joins.Select(Function(j) $"{j.LeftTable.Id:D}.{j.LeftColumn}={j.RightTable.Id:D}.{j.RightColumn} {CInt(j.JoinType)}")) & "/" &
                             String.Join("|", query.Columns.Select(Function(x) $"{x.Table.Id:D}.{x.SourceColumn} {x.Filter} {x.UpdateValue}")) & "/" & CInt(query.CommandType),
                             String.Join("|", session.Tables.Select(Function(t) $"{t.Id} {t.TableName} {t.AliasName}")) & "/" &
                             String.Join("|", session.Joins.Select(Function(j) $"{j.LeftTableId}.{j.LeftColumn}={j.RightTableId}.{j.RightColumn} {j.JoinType}")) & "/" &
                             String.Join("|", session.Columns.Select(Function(x) $"{x.TableId}.{x.SourceColumn} {x.Filter} {x.UpdateValue}")) & "/" & session.CommandType)
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub SessionWithoutConnectionStringIsRefused()
        Dim file = Path.Combine(Path.GetTempPath(), "qd_sess_" & Guid.NewGuid().ToString("N") & ".gsql")
        ' The saved session has a dialect but no connection string.
        SessionStore.Save(file, New DesignerSession With {.Dialect = CInt(DatabaseDialect.SQLite)})
        Try
            Using form As New QueryDesignerForm()
                ' Loading must show exactly one message, the translated string-table text. The
                ' connection field must stay null, so nothing from the refused file is applied.
                Dim shown = CloseMessages(Sub() CallPrivate(form, "LoadSessionFromFile", file))
                Assert.Equal({Localizer.Translate(StringTable.ReadString(76865), StringTable.ReadString(76902))}, shown)
                Assert.Null(GetType(QueryDesignerForm).GetField("_connection", Flags).GetValue(form))
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the action while a timer closes each message box it shows (Mono's MessageBox form),
    ''' and returns their texts.
    ''' </summary>
    Friend Shared Function CloseMessages(action As Action) As List(Of String)
        Dim texts As New List(Of String)
        ' Every 100 ms the tick handler closes each open form that is not a QueryDesignerForm and
        ' records its text, so a message box raised inside the action does not block the test.
        Using timer As New Timer() With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       ' ToList copies the forms first, because closing a form
                                       ' changes Application.OpenForms while the loop runs.
                                       For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) TypeOf x IsNot QueryDesignerForm).ToList()
                                           ' The text comes from a private field named
                                           ' msgbox_text. A form without that field adds Nothing,
                                           ' through the ?. operator.
                                           texts.Add(CStr(f.GetType().GetField("msgbox_text", Flags)?.GetValue(f)))
                                           f.Close()
                                       Next
                                   End Sub
            timer.Start()
            ' The action runs synchronously. Using disposes the timer once the action returns, so
            ' no tick fires afterwards.
            action()
        End Using
        Return texts
    End Function

    ''' <summary>
    ''' Invokes a private instance method of the form with exactly one argument. The name must match
    ''' a method, or GetMethod returns Nothing and the call throws.
    ''' </summary>
    Private Shared Function CallPrivate(form As QueryDesignerForm, name As String, arg As Object) As Object
        Return GetType(QueryDesignerForm).GetMethod(name, Flags).Invoke(form, New Object() {arg})
    End Function

    ''' <summary>
    ''' Sets a private instance field of the form by name, bypassing the form's own setup.
    ''' </summary>
    Private Shared Sub SetField(form As QueryDesignerForm, name As String, value As Object)
        GetType(QueryDesignerForm).GetField(name, Flags).SetValue(form, value)
    End Sub

End Class
