Imports System.IO

Public Class ConnectionTests

    ' The Test button of the connection dialog: the dialect's schema reader opens the connection
    ' and names it, and a wrong password or a missing database fails.
    <Theory>
    <InlineData(CInt(DatabaseDialect.MySql), "Server=127.0.0.1;Port=3306;Database=qd_test;Uid=qd;Pwd=qd;SslMode=None", "Server=127.0.0.1;Port=3306;Database=qd_test;Uid=qd;Pwd=wrong;SslMode=None")>
    <InlineData(CInt(DatabaseDialect.PostgreSql), "Host=127.0.0.1;Port=5432;Database=qd_test;Username=qd;Password=qd", "Host=127.0.0.1;Port=5432;Database=qd_missing;Username=qd;Password=qd")>
    <InlineData(CInt(DatabaseDialect.Odbc), "Driver={PostgreSQL Unicode};Server=127.0.0.1;Port=5432;Database=qd_test;Uid=qd;Pwd=qd", "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3306;Database=qd_test;Uid=qd;Pwd=wrong")>
    <InlineData(CInt(DatabaseDialect.SQLite), "Data Source={0}", "Data Source=/qd_missing/folder/x.db")>
    Public Sub TestConnectionNamesTheDatabaseOrFails(dialect As Integer, good As String, bad As String)
        Dim file = Path.Combine(Path.GetTempPath(), "qd_conn_" & Guid.NewGuid().ToString("N") & ".db")
        Dim reader = SchemaReaderFactory.CreateSchemaReader(CType(dialect, DatabaseDialect))
        Assert.False(String.IsNullOrWhiteSpace(reader.DescribeConnection(good.Replace("{0}", file))))
        Assert.ThrowsAny(Of Exception)(Function() reader.DescribeConnection(bad))
        IO.File.Delete(file)
    End Sub

    ' The ODBC list shows the data sources in the registry. The DSN of the connection the dialog
    ' opens with is selected once the list has loaded, and one the list lacks is kept, with the
    ' connection's database.
    <Theory>
    <InlineData("QD Test B", "QD Test B")>
    <InlineData("QD Test C", Nothing)>
    Public Sub OdbcListShowsDataSourcesAndKeepsTheConnectionsOne(dsn As String, selected As String)
        Using sources = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\ODBC\ODBC.INI\ODBC Data Sources")
            sources.SetValue("QD Test A", "PostgreSQL Unicode")
            sources.SetValue("QD Test B", "PostgreSQL Unicode")
            Try
                Using dialog As New ConnectionEditorForm(New ConnectionInfo With {.Dialect = DatabaseDialect.Odbc, .ConnectionString = $"DSN={dsn};Database=erp"})
                    ' The list loads on a worker, whose completion is posted back to the dialog's
                    ' thread, the one this test pumps.
                    Threading.SynchronizationContext.SetSynchronizationContext(New DialogContext With {.Dialog = dialog})
                    dialog.Show()
                    Dim until = DateTime.Now.AddSeconds(20)
                    While dialog.cboOdbcDsn.Items.Count = 0 AndAlso DateTime.Now < until
                        Application.DoEvents()
                    End While
                    Assert.Contains("QD Test A", dialog.cboOdbcDsn.Items.Cast(Of ConnectionProfile)().Select(Function(p) p.Name))
                    Assert.Equal(selected, TryCast(dialog.cboOdbcDsn.SelectedItem, ConnectionProfile)?.Name)
                    Assert.Contains($"DSN=""{dsn}""", dialog.txtConnection.Text)
                    Assert.Contains("Database=erp", dialog.txtConnection.Text)
                End Using
            Finally
                sources.DeleteValue("QD Test A")
                sources.DeleteValue("QD Test B")
            End Try
        End Using
    End Sub

    Private NotInheritable Class DialogContext
        Inherits Threading.SynchronizationContext
        Public Dialog As Form
        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            Dialog.BeginInvoke(d, state)
        End Sub
    End Class

    <Fact>
    Public Sub OkWithAnUnreadableConnectionStringReportsItAndStaysOpen()
        Using dialog As New ConnectionEditorForm()
            dialog.txtConnection.Text = "Server"
            Dim shown = SessionTests.CloseMessages(Sub() GetType(ConnectionEditorForm).GetMethod("btnOk_Click", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(dialog, New Object() {Nothing, EventArgs.Empty}))
            Assert.Single(shown)
            Assert.Equal(DialogResult.None, dialog.DialogResult)
        End Using
    End Sub

End Class
