Imports IxviVik

''' <summary>
''' Keeps no database of its own. Each action asks databaseProvider again, so it always works on
''' the current one.
''' </summary>
Friend NotInheritable Class TableDialogController
    Private ReadOnly owner As Form
    Private ReadOnly databaseProvider As Func(Of ConnectionInfo)
    Private ReadOnly databaseChanged As Action

    Private Sub New(ByVal owner As Form, ByVal databaseProvider As Func(Of ConnectionInfo), ByVal databaseChanged As Action)
        Me.owner = owner
        Me.databaseProvider = databaseProvider
        Me.databaseChanged = databaseChanged
    End Sub

    ' Creates a controller bound to the owner form; returns Nothing without an owner.
    Public Shared Function Create(ByVal owner As Form, ByVal databaseProvider As Func(Of ConnectionInfo), ByVal databaseChanged As Action) As TableDialogController
        ' A missing owner yields Nothing instead of an exception, so callers must check the
        ' result.
        If (owner Is Nothing) Then
            Return Nothing
        End If
        Return New TableDialogController(owner, databaseProvider, databaseChanged)
    End Function

    ' Reads the current database and informs the user when there is none.
    Private Function RequireDatabase() As ConnectionInfo
        ' When there is no database the user has already been told, so callers only need to
        ' return on Nothing.
        Dim database As ConnectionInfo = databaseProvider.Invoke()
        If (database Is Nothing) Then
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(52460), StringTable.ReadString(52485)), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Localizer.Translate(StringTable.ReadString(52550), StringTable.ReadString(52577)), owner)
        End If
        Return database
    End Function

    ' Notifies the owner when a database is available.
    Public Sub RefreshIfConnected()
        If (RequireDatabase() IsNot Nothing) Then
            databaseChanged.Invoke()
        End If
    End Sub

    Public Sub CreateDatabase()
        Dim database As ConnectionInfo = RequireDatabase()
        If (database Is Nothing) Then
            Return
        End If

        ' The dialog result is not checked and the owner is never notified from here.
        Using dialog As ScriptExportForm = New ScriptExportForm(database)
            dialog.ShowDialog(owner)
        End Using
    End Sub

    Public Sub CreateTable()
        Dim database As ConnectionInfo = RequireDatabase()
        If (database Is Nothing) Then
            Return
        End If

        ' ODBC sources get an information message and no dialog. CreateIndex and AddColumn
        ' apply the same rule.
        If (database.Dialect = DatabaseDialect.Odbc) Then
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(52614), StringTable.ReadString(52669)), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Localizer.Translate(StringTable.ReadString(52925), StringTable.ReadString(52948)), owner)
            Return
        End If

        Using dialog As TableScriptForm = New TableScriptForm(database)
            ' databaseChanged fires only when the dialog closes with OK.
            If (dialog.ShowDialog(owner) = DialogResult.OK) Then
                databaseChanged.Invoke()
            End If
        End Using
    End Sub

    Public Sub CreateView()
        Dim database As ConnectionInfo = RequireDatabase()
        If (database Is Nothing) Then
            Return
        End If

        Using dialog As ScriptEditorForm = New ScriptEditorForm(database)
            If (dialog.ShowDialog(owner) = DialogResult.OK) Then
                databaseChanged.Invoke()
            End If
        End Using
    End Sub

    Public Sub CreateIndex()
        Dim database As ConnectionInfo = RequireDatabase()
        If (database Is Nothing) Then
            Return
        End If

        If (database.Dialect = DatabaseDialect.Odbc) Then
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(52979), StringTable.ReadString(53034)), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Localizer.Translate(StringTable.ReadString(53266), StringTable.ReadString(53289)), owner)
            Return
        End If

        Using dialog As GenerateScriptForm = New GenerateScriptForm(database)
            If (dialog.ShowDialog(owner) = DialogResult.OK) Then
                databaseChanged.Invoke()
            End If
        End Using
    End Sub

    ' Opens the add-column dialog for a table that is not a view.
    Public Sub AddColumn(ByVal table As TableInfo)
        Dim database As ConnectionInfo = RequireDatabase()
        ' RequireDatabase runs first, so a missing database is reported even when table is
        ' Nothing. A Nothing table returns with no message.
        If (database Is Nothing OrElse table Is Nothing) Then
            Return
        End If
        ' Views are skipped silently.
        If (table.IsView) Then
            Return
        End If

        If (database.Dialect = DatabaseDialect.Odbc) Then
            SharedTaskDialog.MsgOk(Localizer.Translate(StringTable.ReadString(53318), StringTable.ReadString(53369)), SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Localizer.Translate(StringTable.ReadString(53617), StringTable.ReadString(53636)), owner)
            Return
        End If

        Using dialog As ScriptTableDialog = New ScriptTableDialog(database, table)
            If (dialog.ShowDialog(owner) = DialogResult.OK) Then
                databaseChanged.Invoke()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' With no column, the statement depends only on table.IsView.
    ''' </summary>
    Public Function TryDropTable(ByVal table As TableInfo) As Boolean
        Return TryExecuteTableCommand(table, Nothing)
    End Function

    Public Function TryDropTable(ByVal table As TableInfo, ByVal column As ColumnInfo) As Boolean
        Return TryExecuteTableCommand(table, column)
    End Function

    ' Builds the statement for the table, view or column and runs it; the owner is notified on success.
    Private Function TryExecuteTableCommand(ByVal table As TableInfo, ByVal column As ColumnInfo) As Boolean
        Dim database As ConnectionInfo = RequireDatabase()
        If (database Is Nothing OrElse table Is Nothing) Then
            Return False
        End If

        Try
            Dim qualifiedName As String = BuildQualifiedName(database.Dialect, table.SchemaName, table.Name)
            Dim sql As String
            ' A column takes precedence over IsView, so a view with a column still gets the
            ' column statement.
            If (column IsNot Nothing) Then
                sql = StringTable.ReadString(53671) + qualifiedName + StringTable.ReadString(53696) + DatabaseHelper.QuoteIdentifier(database.Dialect, column.Name)
            ElseIf (table.IsView) Then
                sql = StringTable.ReadString(53723) + qualifiedName
            Else
                sql = StringTable.ReadString(53744) + qualifiedName
            End If
            DatabaseHelper.ExecuteCommand(database, sql)
            ' This is inside the Try. An exception from the notification is shown as a failure
            ' and returns False even though the statement already ran.
            databaseChanged.Invoke()
            Return True
        Catch ex As Exception
            ' Any exception from building or running the statement ends up here and is shown
            ' with its message text.
            SharedTaskDialog.MsgOk(ex.Message, SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Translate(StringTable.ReadString(53767), StringTable.ReadString(53818)), owner)
            Return False
        End Try
    End Function

    ' Quotes the object name, prefixed with its schema when one is set.
    Private Shared Function BuildQualifiedName(ByVal dialect As DatabaseDialect, ByVal schemaName As String, ByVal objectName As String) As String
        ' A whitespace schema gives an unqualified name. With a schema, schema and object are
        ' quoted separately around the separator, so schema "dbo" and name "Orders" become two
        ' quoted parts.
        If String.IsNullOrWhiteSpace(schemaName) Then
            Return DatabaseHelper.QuoteIdentifier(dialect, objectName)
        End If
        Return DatabaseHelper.QuoteIdentifier(dialect, schemaName) + StringTable.ReadString(2112) + DatabaseHelper.QuoteIdentifier(dialect, objectName)
    End Function
End Class
