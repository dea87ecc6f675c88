Imports System.ComponentModel
Imports System.Data.Common
Imports System.Globalization
Imports System.IO

Partial Friend NotInheritable Class ConnectionEditorForm
    Inherits Form

    Private savedConnections As List(Of ConnectionInfo)
    Private suppressSavedSelectionChanged As Boolean
    Private suppressParameterCaptureChanged As Boolean
    Private suppressConnectionStringSync As Boolean

    Private odbcDsnLoaded As Boolean
    Private odbcDsnLoadPending As Boolean
    Private connectionTextNeedsParse As Boolean
    Private formLoaded As Boolean
    Private pendingOdbcSelectionName As String = String.Empty
    Private WithEvents odbcDsnWorker As BackgroundWorker

    Public Sub New()
        InitializeComponent()
        Me.ApplyLocalization()
        Me.savedConnections = New List(Of ConnectionInfo)()
        Me.odbcDsnWorker = New BackgroundWorker()
    End Sub

    ''' <summary>
    ''' Only this constructor reads the stored history. The parameterless one starts with an empty
    ''' list and no selection.
    ''' </summary>
    Public Sub New(initialConnection As ConnectionInfo)
        Me.New()
        Me.savedConnections = ConnectionHistory.LoadHistory()
        Me.LoadSavedConnections(initialConnection)
    End Sub

    Public Property ConnectionInfo As ConnectionInfo

    Private Sub ApplyLocalization()
        Me.Text = Localizer.Translate("Database connection", Me.Text)
        Me.lblSaved.Text = Localizer.Translate("Saved connections", Me.lblSaved.Text)
        Me.btnDelete.Text = Localizer.Translate("Delete", Me.btnDelete.Text)
        Me.lblType.Text = Localizer.Translate("Database type", Me.lblType.Text)
        Me.grpParameters.Text = Localizer.Translate("Parameters", Me.grpParameters.Text)
        Me.lblConnection.Text = Localizer.Translate("Connection string", Me.lblConnection.Text)
        Me.lblHost.Text = Localizer.Translate("Server/Host", Me.lblHost.Text)
        Me.lblPort.Text = Localizer.Translate("Port", Me.lblPort.Text)
        Me.lblDatabase.Text = Localizer.Translate("Database", Me.lblDatabase.Text)
        Me.lblUser.Text = Localizer.Translate("Usuario", Me.lblUser.Text)
        Me.lblPassword.Text = Localizer.Translate("Password", Me.lblPassword.Text)
        Me.lblSystemDatabase.Text = Localizer.Translate("Base Sistema", Me.lblSystemDatabase.Text)
        Me.chkIntegratedSecurity.Text = Localizer.Translate("Integrated security (SSPI)", Me.chkIntegratedSecurity.Text)
        Me.btnTest.Text = Localizer.Translate("Test connection", Me.btnTest.Text)
        Me.btnOk.Text = Localizer.Translate("OK", Me.btnOk.Text)
        Me.btnCancel.Text = Localizer.Translate("Cancel", Me.btnCancel.Text)
    End Sub

    Private Sub LoadSavedConnections(initialConnection As ConnectionInfo)
        Dim target As ConnectionInfo = Nothing
        Me.suppressSavedSelectionChanged = True

        Try

            Me.cboSaved.Items.Clear()

            Me.cboSaved.Items.Add(Localizer.Translate("Create new connection...", "Create new connection..."))

            ' Ordenar por fecha más reciente (mayor LastUsed primero).
            For Each connection In Me.savedConnections.OrderByDescending(Function(c) c.LastUsed)
                Me.cboSaved.Items.Add(connection)
            Next

            ' Resolver la conexión objetivo: la que llega por parámetro, o la más reciente del listado.
            target = initialConnection
            If target Is Nothing Then
                target = Me.savedConnections.OrderByDescending(Function(c) c.LastUsed).FirstOrDefault()
            End If

            If target IsNot Nothing Then
                ' A saved entry matches on Id, or on the same dialect with a connection string
                ' equal ignoring case.
                Dim index = Me.savedConnections.FindIndex(Function(c) c.Id = target.Id OrElse (c.Dialect = target.Dialect AndAlso String.Equals(c.ConnectionString, target.ConnectionString, StringComparison.OrdinalIgnoreCase)))
                ' El combo está desplazado +1 (la primera posición corresponde a "nueva conexión").
                Me.cboSaved.SelectedIndex = If(index >= 0, index + 1, 0)
                Me.ApplyConnection(target)
            Else
                Me.cboSaved.SelectedIndex = 0
                Me.cboDialect.SelectedIndex = 0
            End If
        Finally
            Me.suppressSavedSelectionChanged = False
        End Try

        ' This runs after the Finally block because BuildConnectionString does nothing while
        ' suppressSavedSelectionChanged is set.
        If target Is Nothing Then
            Me.ResetParameters(CType(Me.cboDialect.SelectedIndex, IxviVik.DatabaseDialect))
            Me.BuildConnectionString()
        End If

        Me.UpdateDeleteButton()
    End Sub

    Private Sub cboSaved_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSaved.SelectedIndexChanged

        If Me.suppressSavedSelectionChanged Then
            Return
        End If

        ' The first item is the "new connection" string, so TryCast yields Nothing and the fields
        ' fall back to the dialect defaults.
        Dim selected = TryCast(Me.cboSaved.SelectedItem, ConnectionInfo)
        If selected IsNot Nothing Then
            Me.ApplyConnection(selected)
        Else
            Me.ResetParameters(Me.GetSelectedDialect())
            Me.BuildConnectionString()
        End If

        Me.UpdateDeleteButton()
    End Sub

    Private Sub ApplyConnection(connection As ConnectionInfo)
        Me.suppressSavedSelectionChanged = True
        Try
            ' Setting the index raises cboDialect_SelectedIndexChanged. Because
            ' suppressSavedSelectionChanged is set, that handler only refreshes the UI and does
            ' not reset the fields over the saved string.
            Me.cboDialect.SelectedIndex = connection.Dialect
            Me.SetConnectionText(connection.ConnectionString)
            Me.UpdateDialectUi(connection.Dialect)
            ' The fields are filled from the saved text, not the other way round. The flags stop
            ' these writes from rebuilding the string.
            Me.ParseConnectionString(False)
        Finally
            ' This clears the flag on exit even when the caller had set it, as
            ' LoadSavedConnections does.
            Me.suppressSavedSelectionChanged = False
        End Try
    End Sub

    Private Sub UpdateDeleteButton()
        Me.btnDelete.Enabled = (TypeOf Me.cboSaved.SelectedItem Is ConnectionInfo)
    End Sub

    Private Sub cboDialect_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboDialect.SelectedIndexChanged

        If Me.cboDialect.SelectedIndex < 0 Then
            Return
        End If

        Dim dialect As IxviVik.DatabaseDialect
        dialect = Me.GetSelectedDialect()

        Me.UpdateDialectUi(dialect)
        ' While a saved connection is being applied, only the visibility changes. Resetting here
        ' would overwrite the fields parsed from it.
        If Me.suppressSavedSelectionChanged Then
            Return
        End If

        Me.ResetParameters(dialect)
        Me.BuildConnectionString()
    End Sub

    Private Function GetSelectedDialect() As IxviVik.DatabaseDialect
        If Me.cboDialect.SelectedIndex < 0 Then
            Return IxviVik.DatabaseDialect.SqlServer
        End If

        ' The dialect is the combo's index cast to DatabaseDialect, so the item order in
        ' cboDialect must match the enum values. Reordering or inserting items changes which
        ' dialect is chosen.
        Return CType(Me.cboDialect.SelectedIndex, IxviVik.DatabaseDialect)
    End Function

    Private Sub UpdateDialectUi(dialect As IxviVik.DatabaseDialect)

        Dim isAccess = (dialect = IxviVik.DatabaseDialect.MicrosoftAccess)
        Dim isSqlite = (dialect = IxviVik.DatabaseDialect.SQLite)
        Dim isSqlServer = (dialect = IxviVik.DatabaseDialect.SqlServer)
        Dim isOdbc = (dialect = IxviVik.DatabaseDialect.Odbc)

        If isOdbc AndAlso Not Me.odbcDsnLoaded Then
            Me.RequestOdbcDsnLoad()
        End If

        Dim isFileBased = isAccess OrElse isSqlite
        Dim showPort = dialect = IxviVik.DatabaseDialect.MySql OrElse dialect = IxviVik.DatabaseDialect.PostgreSql OrElse isSqlServer
        Dim showDatabase = Not isFileBased
        Dim showUser = Not isSqlite

        ' The process bitness is shown because it decides which set of ODBC data sources is
        ' visible.
        Me.lblHost.Text = If(isOdbc, "DSN Name" & If(IntPtr.Size = 8, "64 bits", "32 bits") & "&", Localizer.Translate(If(isFileBased, "Examinar archivo .MDB", "Server/Host"), If(isFileBased, "File path", "Server/Host")))
        Me.lblHost.Visible = True

        Me.parametersLayout.SuspendLayout()
        Try
            If isOdbc Then
                ' The host text box and the DSN combo share cell (1,0). Only one of them is kept
                ' in the layout at a time, so they never overlap.
                If Me.parametersLayout.Controls.Contains(Me.txtHost) Then
                    Me.parametersLayout.Controls.Remove(Me.txtHost)
                End If

                If Not Me.parametersLayout.Controls.Contains(Me.cboOdbcDsn) Then
                    Me.parametersLayout.Controls.Add(Me.cboOdbcDsn, 1, 0)
                Else
                    Me.parametersLayout.SetCellPosition(Me.cboOdbcDsn, New TableLayoutPanelCellPosition(1, 0))
                End If

                Me.cboOdbcDsn.Visible = True
                Me.cboOdbcDsn.Enabled = True
                Me.cboOdbcDsn.BringToFront()
            Else
                If Me.parametersLayout.Controls.Contains(Me.cboOdbcDsn) Then
                    Me.parametersLayout.Controls.Remove(Me.cboOdbcDsn)
                End If

                If Not Me.parametersLayout.Controls.Contains(Me.txtHost) Then
                    Me.parametersLayout.Controls.Add(Me.txtHost, 1, 0)
                Else
                    Me.parametersLayout.SetCellPosition(Me.txtHost, New TableLayoutPanelCellPosition(1, 0))
                End If

                Me.txtHost.Visible = True
                Me.txtHost.BringToFront()
            End If
        Finally
            Me.parametersLayout.ResumeLayout(True)
        End Try

        Me.btnBrowse.Visible = isFileBased
        Me.lblPort.Visible = showPort
        Me.txtPort.Visible = showPort
        Me.lblDatabase.Visible = showDatabase
        Me.txtDatabase.Visible = showDatabase
        Me.lblUser.Visible = showUser
        Me.txtUser.Visible = showUser
        Me.lblPassword.Visible = True
        Me.txtPassword.Visible = True
        Me.chkIntegratedSecurity.Visible = isSqlServer
        ' This row serves Access (workgroup file, with browse) and ODBC (read-only driver name).
        ' It is hidden for other dialects.
        Me.lblSystemDatabase.Visible = If(isAccess, True, isOdbc)
        Me.txtSystemDatabase.Visible = If(isAccess, True, isOdbc)
        Me.btnBrowseSystemDatabase.Visible = isAccess
        Me.txtSystemDatabase.ReadOnly = isOdbc

        If isOdbc Then
            Me.lblSystemDatabase.Text = "Server"
        Else
            Me.lblSystemDatabase.Text = Localizer.Translate("Base Sistema", "Base Sistema")
        End If

        Me.UpdateCredentialState()
    End Sub

    Private Sub ResetParameters(dialect As IxviVik.DatabaseDialect)
        ' Each field write would otherwise rebuild the string on its own. The caller rebuilds once
        ' afterwards.
        Me.suppressParameterCaptureChanged = True
        Try

            Me.txtHost.Text = String.Empty
            Me.txtPort.Text = String.Empty
            Me.txtDatabase.Text = String.Empty
            Me.txtUser.Text = String.Empty
            Me.txtPassword.Text = String.Empty
            Me.txtSystemDatabase.Text = String.Empty
            Me.chkIntegratedSecurity.Checked = False

            Select Case dialect
                Case IxviVik.DatabaseDialect.SqlServer
                    Me.txtHost.Text = "localhost"
                    Me.txtDatabase.Text = "TalmeLia"
                    Me.chkIntegratedSecurity.Checked = False
                    Me.txtUser.Text = "sa"
                Case IxviVik.DatabaseDialect.MicrosoftAccess
                    Me.txtHost.Text = If(IntPtr.Size <> 4, "C:\GeneXus\GeneXus15Work\Lote Fondo\Database\TalmeLia.mdb", "C:\GeneXus\GeneXus15Work\Lote Fondo\Database\TalmeLia.mdb")
                Case IxviVik.DatabaseDialect.MySql
                    Me.txtHost.Text = "localhost"
                    Me.txtPort.Text = "3306"
                    Me.txtDatabase.Text = "TalmeLia"
                    Me.txtUser.Text = "root"
                    Me.txtPassword.Text = "root"
                Case IxviVik.DatabaseDialect.PostgreSql
                    Me.txtHost.Text = "localhost"
                    Me.txtPort.Text = "5432"
                    Me.txtDatabase.Text = "TalmeLia"
                    Me.txtUser.Text = "postgres"
                    Me.txtPassword.Text = "root"
                Case IxviVik.DatabaseDialect.SQLite
                    Me.txtHost.Text = "C:\data\TalmeLia.sqlite"
                Case IxviVik.DatabaseDialect.Odbc
                    ' ODBC has no defaults, and no DSN is asked for. The list of data sources is
                    ' requested instead.
                    Me.pendingOdbcSelectionName = String.Empty
                    Me.RequestOdbcDsnLoad()
            End Select
        Finally
            Me.suppressParameterCaptureChanged = False
        End Try

        Me.UpdateCredentialState()
    End Sub

    Private Sub Parameter_Changed _
        (sender As Object, e As EventArgs) _
        Handles txtHost.TextChanged, txtPort.TextChanged, txtDatabase.TextChanged, txtUser.TextChanged, txtPassword.TextChanged, _
            txtSystemDatabase.TextChanged, chkIntegratedSecurity.CheckedChanged

        ' Both flags mark programmatic field writes, so only user edits rebuild the string.
        If Me.suppressParameterCaptureChanged Then
            Return
        End If

        If Me.suppressSavedSelectionChanged Then
            Return
        End If

        Me.UpdateCredentialState()
        Me.BuildConnectionString()
    End Sub

    Private Sub UpdateCredentialState()
        ' Integrated security applies only to SQL Server. For other dialects a checked box left
        ' over does not disable the credentials.
        Dim useIntegratedSecurity =
            (Me.GetSelectedDialect() = IxviVik.DatabaseDialect.SqlServer AndAlso Me.chkIntegratedSecurity.Checked)

        Me.txtUser.Enabled = Not useIntegratedSecurity
        Me.txtPassword.Enabled = Not useIntegratedSecurity
    End Sub

    Private Sub BuildConnectionString()
        If Me.suppressParameterCaptureChanged Then
            Return
        End If

        If Me.suppressSavedSelectionChanged Then
            Return
        End If

        ' Unrecognised keys already in the text box (timeouts, pooling and the like) survive the
        ' rebuild. Only keys foreign to the dialect and keys owned by the input fields are removed
        ' before the fields are written back.
        Dim builder = Me.ParseCurrentConnectionString()
        ' The provider must be read before RemoveKnownKeys deletes it, so that an Access string
        ' keeps the provider it already had.
        Dim existingProvider = ReadValue(builder, "Provider")
        RemoveForeignKeys(builder, Me.GetSelectedDialect())
        RemoveKnownKeys(builder)
        Dim dialect = Me.GetSelectedDialect()

        Select Case dialect
            Case IxviVik.DatabaseDialect.SqlServer
                Dim dataSource = Me.txtHost.Text.Trim()
                If Me.txtPort.Text.Trim().Length > 0 Then
                    ' Example: host "localhost" and port "1433" give Data Source "localhost,1433".
                    ' An empty port leaves the host alone.
                    dataSource &= "," & Me.txtPort.Text.Trim()
                End If

                SetValue(builder, "Data Source", dataSource)
                SetValue(builder, "Initial Catalog", Me.txtDatabase.Text.Trim())
                If Me.chkIntegratedSecurity.Checked Then
                    SetValue(builder, "Integrated Security", True)
                Else
                    SetValue(builder, "User Id", Me.txtUser.Text.Trim())
                    ' The password is taken untrimmed, so leading or trailing spaces stay part of
                    ' it. The other fields are trimmed.
                    SetValue(builder, "Password", Me.txtPassword.Text)
                End If

                ' Only a default. A value already in the text is kept because RemoveKnownKeys does
                ' not remove this key.
                If Not builder.ContainsKey("TrustServerCertificate") Then
                    SetValue(builder, "TrustServerCertificate", False)
                End If
            Case IxviVik.DatabaseDialect.MicrosoftAccess
                SetValue(builder, "Provider", ResolveAccessProvider(Me.txtHost.Text.Trim(), existingProvider))
                SetValue(builder, "Data Source", Me.txtHost.Text.Trim())

                If Me.txtUser.Text.Trim().Length > 0 Then
                    SetValue(builder, "User Id", Me.txtUser.Text.Trim())
                End If

                If Me.txtPassword.Text.Length > 0 Then
                    SetValue(builder, "Jet OLEDB:Database Password", Me.txtPassword.Text)
                End If

                If Me.txtSystemDatabase.Text.Trim().Length > 0 Then
                    SetValue(builder, "Jet OLEDB:System database", Me.txtSystemDatabase.Text.Trim())
                End If

                If Not builder.ContainsKey("Persist Security Info") Then
                    SetValue(builder, "Persist Security Info", False)
                End If
            Case IxviVik.DatabaseDialect.MySql
                SetValue(builder, "Server", Me.txtHost.Text.Trim())
                SetValue(builder, "Port", Me.txtPort.Text.Trim())
                SetValue(builder, "Database", Me.txtDatabase.Text.Trim())
                SetValue(builder, "Uid", Me.txtUser.Text.Trim())
                SetValue(builder, "Pwd", Me.txtPassword.Text)

                If Not builder.ContainsKey("SslMode") Then
                    SetValue(builder, "SslMode", "None")
                End If
            Case IxviVik.DatabaseDialect.PostgreSql
                SetValue(builder, "Host", Me.txtHost.Text.Trim())
                SetValue(builder, "Port", Me.txtPort.Text.Trim())
                SetValue(builder, "Database", Me.txtDatabase.Text.Trim())
                SetValue(builder, "Username", Me.txtUser.Text.Trim())
                SetValue(builder, "Password", Me.txtPassword.Text)
            Case IxviVik.DatabaseDialect.SQLite
                SetValue(builder, "Data Source", Me.txtHost.Text.Trim())
                SetValue(builder, "Version", 3)
                SetValue(builder, "Foreign Keys", True)

                If Me.txtPassword.Text.Length > 0 Then
                    SetValue(builder, "Password", Me.txtPassword.Text)
                End If
            Case IxviVik.DatabaseDialect.Odbc
                ' With nothing selected, before the DSN list loads or when the list lacks it, the
                ' DSN parsed from the connection string is kept; with neither, SetValue leaves DSN
                ' out.
                SetValue(builder, "DSN", If(Me.cboOdbcDsn.SelectedIndex >= 0, Me.GetSelectedDsnName(), Me.pendingOdbcSelectionName))

                If Me.txtDatabase.Text.Trim().Length > 0 Then
                    SetValue(builder, "Database", Me.txtDatabase.Text.Trim())
                End If

                If Me.txtUser.Text.Trim().Length > 0 Then
                    SetValue(builder, "Uid", Me.txtUser.Text.Trim())
                End If

                If Me.txtPassword.Text.Length > 0 Then
                    SetValue(builder, "Pwd", Me.txtPassword.Text)
                End If
        End Select

        Me.SetConnectionText(builder.ConnectionString)
        ' The text now matches the fields, so leaving the box must not re-parse it.
        Me.connectionTextNeedsParse = False
    End Sub

    Private Function ParseCurrentConnectionString() As DbConnectionStringBuilder
        Dim result As DbConnectionStringBuilder

        Dim builder As New DbConnectionStringBuilder()
        Dim text = Me.txtConnection.Text.Trim()
        If text.Length = 0 Then
            result = builder
        Else
            ' An ArgumentException is swallowed so that editing a field still rebuilds the string
            ' even when the box holds text that cannot be parsed.
            Try
                builder.ConnectionString = text
            Catch ex As ArgumentException

            End Try

            result = builder
        End If

        Return result
    End Function

    ''' <summary>
    ''' Removes keys that belong to other dialects, for example a Jet password left over after
    ''' switching to SQL Server. Key matching in DbConnectionStringBuilder ignores case, and
    ''' repeated names are harmless because of the ContainsKey check.
    ''' </summary>
    Private Shared Sub RemoveForeignKeys(builder As DbConnectionStringBuilder, dialect As IxviVik.DatabaseDialect)
        Dim keys As String()

        Select Case dialect
            Case IxviVik.DatabaseDialect.SqlServer
                keys = New String() {"Provider", "Jet OLEDB:Database Password", "Jet OLEDB:System database", "Network Library", "Foreign Keys", "Version", "DriverId", "SslMode", "Driver", "Username"}
            Case IxviVik.DatabaseDialect.MicrosoftAccess
                keys = New String() {"TrustServerCertificate", "Threads", "Integrated Security", "Trusted_Connection", "Database Name", "SafeTransactions", "Data Link Properties", "MaxBufferSize", "MaxScanRows", "PageTimeout", "UserCommitSync", "FIL", "Job Owner", "FailIfMissing", "CurrentCatalog", "Host", "Server", "Port", "Initial Catalog", "Database", "Uid", "Pwd", "Username", "SslMode", "Driver", "Foreign Keys", "Version", "DriverId"}
            Case IxviVik.DatabaseDialect.MySql
                keys = New String() {"Provider", "Jet OLEDB:Database Password", "Jet OLEDB:System database", "Network Library", "TrustServerCertificate", "Integrated Security", "Trusted_Connection", "Database Name", "Foreign Keys", "Version", "DriverId"}
            Case IxviVik.DatabaseDialect.PostgreSql
                keys = New String() {"Provider", "Jet OLEDB:Database Password", "Jet OLEDB:System database", "Network Library", "TrustServerCertificate", "Integrated Security", "Trusted_Connection", "Database Name", "Initial Catalog", "Uid", "Foreign Keys", "Version", "DriverId"}
            Case IxviVik.DatabaseDialect.SQLite
                keys = New String() {"Provider", "Jet OLEDB:Database Password", "Jet OLEDB:System database", "Network Library", "TrustServerCertificate", "Threads", "Integrated Security", "Trusted_Connection", "Database Name", "SafeTransactions", "Server", "Host", "Port", "Initial Catalog", "Database", "User Id", "Uid", "Username", "Username", "SslMode", "Driver"}
            Case IxviVik.DatabaseDialect.Odbc
                keys = New String() {"Provider", "Jet OLEDB:Database Password", "Jet OLEDB:System database", "Network Library", "TrustServerCertificate", "Database Name", "Foreign Keys", "Version", "DriverId"}
            Case Else
                keys = New String() {}
        End Select

        For Each key As String In keys
            If builder.ContainsKey(key) Then
                builder.Remove(key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Blank or whitespace input gives an empty string without parsing.
    ''' </summary>
    Private Shared Function SanitizeConnectionString(connectionString As String, dialect As IxviVik.DatabaseDialect) As String
        Dim result As String

        If String.IsNullOrWhiteSpace(connectionString) Then
            result = String.Empty
        Else
            Dim builder As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            RemoveForeignKeys(builder, dialect)
            result = builder.ConnectionString
        End If

        Return result
    End Function

    ''' <summary>
    ''' These are the keys that the input fields produce or read. They are cleared so that only the
    ''' current field values are written back.
    ''' </summary>
    Private Shared Sub RemoveKnownKeys(builder As DbConnectionStringBuilder)
        Dim keys As String() = New String() {"Data Source", "Server", "Host", "Server Name", "Server Port ", "Server", "DSN", "Initial Catalog", "Database", "Port", "User Id", "Uid", "Username", "Username", "Password", "Pwd", "Integrated Security", "Trusted_Connection", "Provider", "Jet OLEDB:Database Password", "Jet OLEDB:System database", "Network Library", "Foreign Keys", "Version"}
        For Each key In keys
            If builder.ContainsKey(key) Then
                builder.Remove(key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Nothing and empty strings are skipped, so a blank field leaves its key out entirely. The key
    ''' was removed earlier, so it does not keep an old value. Non-string values such as False are
    ''' always written.
    ''' </summary>
    Private Shared Sub SetValue(builder As DbConnectionStringBuilder, key As String, value As Object)

        If value Is Nothing Then
            Return
        End If

        Dim text As String
        text = Convert.ToString(value, CultureInfo.InvariantCulture)

        If TypeOf value Is String AndAlso text.Length = 0 Then
            Return
        End If

        builder(key) = value
    End Sub

    ''' <summary>
    ''' A provider already in the string wins. Otherwise a .mdb path in a 32-bit process gets Jet
    ''' 4.0, and everything else (.accdb, or any file in a 64-bit process) gets ACE 12.0.
    ''' </summary>
    Private Shared Function ResolveAccessProvider(filePath As String, existingProvider As String) As String
        If existingProvider.Length > 0 Then
            Return existingProvider
        End If

        If String.Equals(Path.GetExtension(filePath), ".mdb", StringComparison.OrdinalIgnoreCase) AndAlso IntPtr.Size = 4 Then
            Return "Microsoft.Jet.OLEDB.4.0"
        End If

        Return "Microsoft.ACE.OLEDB.12.0"
    End Function

    Private Sub txtConnection_TextChanged(sender As Object, e As EventArgs) Handles txtConnection.TextChanged
        If Not Me.suppressConnectionStringSync Then
            ' Only user typing marks the text as needing a parse. Writes through SetConnectionText
            ' are excluded by the sync flag.
            Me.connectionTextNeedsParse = True
        End If
    End Sub

    Private Sub txtConnection_Leave(sender As Object, e As EventArgs) Handles txtConnection.Leave
        ' Parsing waits until focus leaves, so half-typed strings are never pushed into the
        ' fields.
        If Me.connectionTextNeedsParse Then
            Me.ParseConnectionString(False)
        End If
    End Sub

    Private Sub ParseConnectionString(showErrors As Boolean)
        Dim builder As New DbConnectionStringBuilder()

        Try
            builder.ConnectionString = Me.txtConnection.Text.Trim()
        Catch ex As Exception
            If showErrors Then
                IxviVik.SharedTaskDialog.MsgOk(ex.Message, IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Localizer.Translate("Analyze connection string", "Wrong connection string"), Me)
            End If

            Return
        End Try

        Me.suppressParameterCaptureChanged = True

        Try
            Select Case Me.GetSelectedDialect()
                Case IxviVik.DatabaseDialect.SqlServer
                    Dim dataSource = ReadFirst(builder, "Data Source", "Server", "Server Name", "Server Port ", "Server")
                    ' The ByRef arguments are Text properties, so VB copies the split values back
                    ' into the text boxes when the call returns.
                    SplitHostPort(dataSource, Me.txtHost.Text, Me.txtPort.Text)
                    Me.txtDatabase.Text = ReadFirst(builder, "Initial Catalog", "Database")
                    Me.chkIntegratedSecurity.Checked = ReadBoolean(builder, "Integrated Security", "Trusted_Connection")
                    Me.txtUser.Text = ReadFirst(builder, "User Id", "Uid", "Username")
                    Me.txtPassword.Text = ReadFirst(builder, "Password", "Pwd")
                Case IxviVik.DatabaseDialect.MicrosoftAccess
                    Me.txtHost.Text = ReadFirst(builder, "Data Source")
                    Me.txtUser.Text = ReadFirst(builder, "User Id", "Uid", "Username")
                    Me.txtPassword.Text = ReadFirst(builder, "Password", "Pwd", "Jet OLEDB:Database Password")
                    Me.txtSystemDatabase.Text = ReadFirst(builder, "Jet OLEDB:System database", "Network Library")
                Case IxviVik.DatabaseDialect.MySql
                    Me.txtHost.Text = ReadFirst(builder, "Server", "Host", "Data Source")
                    Me.txtPort.Text = ReadFirst(builder, "Port")
                    Me.txtDatabase.Text = ReadFirst(builder, "Database", "Initial Catalog")
                    Me.txtUser.Text = ReadFirst(builder, "Uid", "User Id", "Username", "Username")
                    Me.txtPassword.Text = ReadFirst(builder, "Pwd", "Password")
                Case IxviVik.DatabaseDialect.PostgreSql
                    Me.txtHost.Text = ReadFirst(builder, "Host", "Server")
                    Me.txtPort.Text = ReadFirst(builder, "Port")
                    Me.txtDatabase.Text = ReadFirst(builder, "Database")
                    Me.txtUser.Text = ReadFirst(builder, "Username", "User Id", "Username")
                    Me.txtPassword.Text = ReadFirst(builder, "Password", "Pwd")
                Case IxviVik.DatabaseDialect.SQLite
                    Me.txtHost.Text = ReadFirst(builder, "Data Source", "DriverId")
                    Me.txtPassword.Text = ReadFirst(builder, "Password")
                Case IxviVik.DatabaseDialect.Odbc
                    ' The DSN name is stored even if the list has not loaded. The completion
                    ' handler then selects it once the items exist.
                    Me.pendingOdbcSelectionName = ReadFirst(builder, "DSN")
                    If Me.odbcDsnLoaded Then
                        Me.SelectDsnByName(Me.pendingOdbcSelectionName)
                    End If

                    Me.txtDatabase.Text = ReadFirst(builder, "Database", "Initial Catalog", "Catalog")
                    Me.txtUser.Text = ReadFirst(builder, "Uid", "User Id", "Username", "Username")
                    Me.txtPassword.Text = ReadFirst(builder, "Pwd", "Password")
                    ' For a DSN with details, this replaces the Database value read above with the
                    ' DSN's own database.
                    Me.LoadSelectedDsnDetails()
            End Select
        Finally
            Me.suppressParameterCaptureChanged = False
        End Try

        Me.connectionTextNeedsParse = False
        Me.UpdateCredentialState()
    End Sub

    ''' <summary>
    ''' This is the reverse of the SQL Server "host,port" join. "srv,1433" gives host "srv" and port
    ''' "1433". "srv,abc", ",1433" and "srv," are left whole in host with an empty port. The last
    ''' comma is used, so "a,b,1433" gives host "a,b".
    ''' </summary>
    Private Shared Sub SplitHostPort(dataSource As String, ByRef host As String, ByRef port As String)
        host = dataSource
        port = String.Empty

        Dim commaIndex = dataSource.LastIndexOf(","c)
        If commaIndex <= 0 Then
            Return
        End If

        If commaIndex >= dataSource.Length - 1 Then
            Return
        End If

        Dim portText = dataSource.Substring(commaIndex + 1).Trim()
        Dim portNumber As Integer

        If Integer.TryParse(portText, portNumber) Then
            host = dataSource.Substring(0, commaIndex).Trim()
            port = portText
        End If
    End Sub

    ''' <summary>
    ''' The first key with a non-empty value wins. A key present with an empty value counts as
    ''' absent.
    ''' </summary>
    Private Shared Function ReadFirst(builder As DbConnectionStringBuilder, ParamArray keys() As String) As String
        For Each key In keys
            Dim value = ReadValue(builder, key)
            If value.Length > 0 Then
                Return value
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' This returns String.Empty rather than Nothing for a missing key, so callers may use .Length
    ''' directly.
    ''' </summary>
    Private Shared Function ReadValue(builder As DbConnectionStringBuilder, key As String) As String
        If Not builder.ContainsKey(key) Then
            Return String.Empty
        End If

        Return Convert.ToString(builder(key), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Accepts true/false, "SSPI" or "yes", case-insensitive. Any other value such as "no" moves on
    ''' to the next key, and the result is False when nothing matches.
    ''' </summary>
    Private Shared Function ReadBoolean(builder As DbConnectionStringBuilder, ParamArray keys() As String) As Boolean
        For Each key In keys
            If builder.ContainsKey(key) Then
                Dim value = Convert.ToString(builder(key), CultureInfo.InvariantCulture)
                Dim parsed As Boolean
                If Boolean.TryParse(value, parsed) Then
                    Return parsed
                End If

                If String.Equals(value, "SSPI", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(value, "yes", StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' All programmatic writes to the connection text go through here, so txtConnection_TextChanged
    ''' can tell them apart from user typing.
    ''' </summary>
    Private Sub SetConnectionText(value As String)
        Me.suppressConnectionStringSync = True
        Try
            Me.txtConnection.Text = value
        Finally
            Me.suppressConnectionStringSync = False
        End Try
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Dim filter = If(Me.GetSelectedDialect() = IxviVik.DatabaseDialect.SQLite, Localizer.Translate("SQLite database (*.db *.sqlite)|*.db;*.sqlite|All files|*.*", "SQLite Connection (*.db *.sqlite)|*.db;*.sqlite|Todos los archivos|*.*"), Localizer.Translate("MDB file (*.mdb *.accdb)|*.mdb;*.accdb|All files|*.*", "Archivo .MDB de Access (*.mdb *.accdb)|*.mdb;*.accdb|Todos los archivos|*.*"))
        Using dialog As New OpenFileDialog() With {.Filter = filter}
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Me.txtHost.Text = dialog.FileName
            End If
        End Using
    End Sub

    Private Sub btnBrowseSystemDatabase_Click(sender As Object, e As EventArgs) Handles btnBrowseSystemDatabase.Click
        Using dialog As New OpenFileDialog() With {.Filter = Localizer.Translate("Jet OLE DB Workgroup File (*.mdw)|*.MDW|All files|*.*", "Archivo .MDW de sistema (System.mdw,*.mdw)|*.mdw|Todos los archivos|*.*")}
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                Me.txtSystemDatabase.Text = dialog.FileName
            End If
        End Using
    End Sub

#Region "ODBC Data Sources"

    Private Sub ConnectionEditorForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.formLoaded = True
        ' Loads requested before the form was shown were only flagged as pending, and they start
        ' here.
        If Me.odbcDsnLoadPending OrElse Me.GetSelectedDialect() = IxviVik.DatabaseDialect.Odbc Then
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.StartOdbcDsnLoad))
        End If
    End Sub

    ''' <summary>
    ''' BeginInvoke needs a window handle, so before Shown the request is only recorded in
    ''' odbcDsnLoadPending.
    ''' </summary>
    Private Sub RequestOdbcDsnLoad()
        If Me.odbcDsnLoaded Then
            Return
        End If

        Me.odbcDsnLoadPending = True
        If Me.formLoaded AndAlso Me.IsHandleCreated Then
            ' The load is posted rather than run inline, so it starts after the current event
            ' handler has finished.
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.StartOdbcDsnLoad))
        End If
    End Sub

    Private Sub StartOdbcDsnLoad()
        If Me.odbcDsnLoaded Then
            Return
        End If

        If Not Me.formLoaded OrElse Not Me.IsHandleCreated Then
            Me.odbcDsnLoadPending = True
            Return
        End If

        Me.odbcDsnLoadPending = False

        If Me.odbcDsnWorker Is Nothing Then
            Me.odbcDsnWorker = New BackgroundWorker()
        End If

        ' A second request while the worker runs is dropped. The running load will fill the list.
        If Me.odbcDsnWorker.IsBusy Then
            Return
        End If

        ' The current DSN is captured before the items are cleared, so the same name can be
        ' reselected after the reload. With nothing selected yet, a name parsed from the
        ' connection string is kept.
        If Me.cboOdbcDsn.SelectedIndex >= 0 Then
            Me.pendingOdbcSelectionName = Me.GetSelectedDsnName()
        End If
        Me.cboOdbcDsn.Enabled = False
        Me.cboOdbcDsn.Items.Clear()
        Me.lblOdbcLoading.Text = "Loading ODBC " & If(IntPtr.Size = 8, "64 bits", "32 bits") & "..."
        Me.lblOdbcLoading.Visible = True
        Me.prgOdbcLoading.Style = ProgressBarStyle.Marquee
        Me.prgOdbcLoading.MarqueeAnimationSpeed = 30
        Me.prgOdbcLoading.Visible = True
        Me.UseWaitCursor = True
        Me.odbcDsnWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' This runs on the worker thread and must not touch any control. The result is handed over
    ''' through e.Result.
    ''' </summary>
    Private Sub odbcDsnWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles odbcDsnWorker.DoWork
        e.Result = OdbcDriverCatalog.LoadSortedDataSources()
    End Sub

    Private Sub odbcDsnWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles odbcDsnWorker.RunWorkerCompleted
        Me.UseWaitCursor = False
        Me.prgOdbcLoading.Visible = False
        Me.lblOdbcLoading.Visible = False
        Me.cboOdbcDsn.Enabled = True

        If e.Error IsNot Nothing Then
            ' The loaded flag stays False after a failure, so a later RequestOdbcDsnLoad tries
            ' again.
            Me.odbcDsnLoaded = False
            IxviVik.SharedTaskDialog.MsgOk("Error loading ODBC data sources:" & vbCr & e.Error.Message, IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Me.Text, Me)
            Return
        End If

        Dim profiles = TryCast(e.Result, List(Of ConnectionProfile))
        If profiles Is Nothing Then
            profiles = New List(Of ConnectionProfile)()
        End If

        ' Filling the list under this flag stops cboOdbcDsn_SelectedIndexChanged from rebuilding
        ' the string for every added item.
        Me.suppressParameterCaptureChanged = True
        Try
            Me.cboOdbcDsn.BeginUpdate()
            Me.cboOdbcDsn.Items.Clear()
            For Each profile In profiles
                Me.cboOdbcDsn.Items.Add(profile)
            Next
        Finally
            Me.cboOdbcDsn.EndUpdate()
            Me.suppressParameterCaptureChanged = False
        End Try

        Me.odbcDsnLoaded = True

        If Me.pendingOdbcSelectionName.Length > 0 Then
            Me.SelectDsnByName(Me.pendingOdbcSelectionName)
        End If

        ' If no DSN name was asked for, the first DSN is selected so the ODBC string is never built
        ' from an empty selection when sources exist. A DSN that is asked for and not listed is
        ' kept as it is.
        If Me.cboOdbcDsn.SelectedIndex < 0 AndAlso Me.pendingOdbcSelectionName.Length = 0 Then
            If Me.cboOdbcDsn.Items.Count > 0 Then
                Me.cboOdbcDsn.SelectedIndex = 0
            End If
        End If

        If Me.GetSelectedDialect() = IxviVik.DatabaseDialect.Odbc Then
            Me.LoadSelectedDsnDetails()
            Me.BuildConnectionString()
        End If
    End Sub

    Private Function GetSelectedDsnName() As String
        Dim profile = TryCast(Me.cboOdbcDsn.SelectedItem, ConnectionProfile)

        If profile Is Nothing Then
            Return String.Empty
        End If

        Return profile.Name
    End Function

    ''' <summary>
    ''' The match ignores case. If no name matches, the current selection is left unchanged.
    ''' </summary>
    Private Sub SelectDsnByName(dsnName As String)
        If String.IsNullOrWhiteSpace(dsnName) Then
            Return
        End If

        For index As Integer = 0 To Me.cboOdbcDsn.Items.Count - 1
            Dim profile = TryCast(Me.cboOdbcDsn.Items(index), ConnectionProfile)

            If profile Is Nothing Then
                Continue For
            End If

            If String.Equals(profile.Name, dsnName, StringComparison.OrdinalIgnoreCase) Then
                Me.cboOdbcDsn.SelectedIndex = index
                Return
            End If
        Next
    End Sub

    Private Sub cboOdbcDsn_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboOdbcDsn.SelectedIndexChanged
        If Me.suppressParameterCaptureChanged OrElse Me.suppressSavedSelectionChanged Then
            Return
        End If

        If Me.GetSelectedDialect() = IxviVik.DatabaseDialect.Odbc Then
            Me.LoadSelectedDsnDetails()
            Me.BuildConnectionString()
        End If
    End Sub

    Private Sub LoadSelectedDsnDetails()
        If Me.GetSelectedDialect() <> IxviVik.DatabaseDialect.Odbc Then
            Return
        End If

        Dim profile = TryCast(Me.cboOdbcDsn.SelectedItem, ConnectionProfile)
        ' Driver details are loaded lazily, only the first time a profile is selected. Refresh
        ' repaints the combo after the profile changes.
        If profile IsNot Nothing AndAlso Not profile.DetailsLoaded Then
            OdbcDriverCatalog.LoadDataSourceDetails(profile)
            Me.cboOdbcDsn.Refresh()
        End If

        Me.suppressParameterCaptureChanged = True
        Try
            ' For ODBC the system-database box is read-only and labelled "Server", and it shows
            ' the driver of the DSN.
            Me.txtSystemDatabase.Text = If(profile IsNot Nothing, profile.Driver, String.Empty)

            ' A DSN's own database replaces the field; with none, the field keeps its value.
            If profile IsNot Nothing AndAlso Not String.IsNullOrEmpty(profile.Database) Then
                Me.txtDatabase.Text = profile.Database
            End If
        Finally
            Me.suppressParameterCaptureChanged = False
        End Try
    End Sub

#End Region

#Region "Test Connection"

    Private Function CreateConnectionInfo() As ConnectionInfo
        Dim selected = TryCast(Me.cboSaved.SelectedItem, ConnectionInfo)

        ' Only keys foreign to the dialect are stripped. The text box is rewritten when this
        ' changes anything, including trimmed whitespace.
        Dim sanitized = SanitizeConnectionString(Me.txtConnection.Text.Trim(), Me.GetSelectedDialect())
        If Not String.Equals(Me.txtConnection.Text, sanitized, StringComparison.Ordinal) Then
            Me.SetConnectionText(sanitized)
        End If

        Dim info As New ConnectionInfo()
        ' A saved entry keeps its Id, so saving it updates that entry instead of adding a
        ' duplicate. Otherwise a new Id is created.
        info.Id = If(selected IsNot Nothing, selected.Id, Guid.NewGuid())
        info.Dialect = Me.GetSelectedDialect()
        info.ConnectionString = sanitized
        info.DisplayName = If(selected Is Nothing, String.Empty, selected.DisplayName)
        Return info
    End Function

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        Try
            ' The cursor is restored in Finally whether the test succeeds or throws.
            Me.Cursor = Cursors.WaitCursor
            Dim info = Me.CreateConnectionInfo()
            Dim result = SchemaReaderFactory.CreateSchemaReader(info.Dialect).DescribeConnection(info.ConnectionString)
            IxviVik.SharedTaskDialog.MsgOk(Localizer.Translate("Test result:", "Test result:") & Environment.NewLine & result, IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgInformation, Me.Text, Me)
        Catch ex As Exception
            IxviVik.SharedTaskDialog.MsgOk(ex.Message, IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgCritical, Localizer.Translate("Test connection", "Connection test failed"), Me)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

#End Region

#Region "Buttons"

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim selected = TryCast(Me.cboSaved.SelectedItem, ConnectionInfo)
        If selected Is Nothing Then
            Return
        End If

        If IxviVik.SharedTaskDialog.MsgYesNo(Localizer.Translate("Delete saved connection?", "Delete saved connection?"), IxviVik.SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes, Me.Text, IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgQuestion, Me) <> IxviVik.SharedTaskDialog.MsgButtonsYesNoEnum.MsgResponseYes Then
            Return
        End If

        ' A history that cannot be read or written is reported, and nothing is removed.
        Try
            ConnectionHistory.RemoveConnection(selected)
        Catch ex As Exception
            IxviVik.SharedTaskDialog.MsgOk(ex.Message, IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Me.Text, Me)
            Return
        End Try
        Me.savedConnections.RemoveAll(Function(c) c.Id = selected.Id)
        ' Passing Nothing reselects the most recent remaining connection, or "new connection" when
        ' the list is empty.
        Me.LoadSavedConnections(Nothing)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        If String.IsNullOrWhiteSpace(Me.txtConnection.Text) Then
            IxviVik.SharedTaskDialog.MsgOk(Localizer.Translate("Connection string is empty. Fix it before trying to use this database connection.", "Connection string is empty. Fix it before trying to use this database connection."), IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Me.Text, Me)
            Return
        End If

        Try
            Me.ConnectionInfo = Me.CreateConnectionInfo()
        Catch ex As ArgumentException
            ' A connection string the builder cannot parse is reported, and the dialog stays open.
            IxviVik.SharedTaskDialog.MsgOk(ex.Message, IxviVik.SharedTaskDialog.MsgButtonsIconEnum.MsgExclamation, Localizer.Translate("Analyze connection string", "Wrong connection string"), Me)
            Return
        End Try
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

#End Region

End Class
