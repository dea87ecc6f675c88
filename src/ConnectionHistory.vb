Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq
Imports IxviVik

Friend NotInheritable Class ConnectionHistory
    Private Shared ReadOnly BaseFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), StringTable.ReadString(12912), StringTable.ReadString(12931))
    Private Shared ReadOnly RecentFile As String = Path.Combine(BaseFolder, StringTable.ReadString(12960))

    Private Sub New()
    End Sub

    Public Shared Function LoadHistory(Optional throwOnError As Boolean = False) As List(Of ConnectionInfo)
        Dim items As New List(Of ConnectionInfo)()
        If Not File.Exists(RecentFile) Then
            Return items
        End If

        ' A read or parse failure is swallowed, so a damaged file yields whatever entries were
        ' read before the failure, possibly none; a caller that writes the list back asks for the
        ' failure instead, so it does not overwrite the entries it could not read.
        Try
            Dim doc = XDocument.Load(RecentFile)
            Dim root = doc.Root
            If root Is Nothing Then Return items

            ' Entries with a non-numeric or undefined dialect, or a blank connection string, are
            ' skipped rather than failing the whole load.
            For Each element As XElement In root.Elements(StringTable.ReadString(12775))
                Dim dialectText As String = CType(element.Attribute(StringTable.ReadString(12796)), String)
                Dim dialectValue As Integer
                If Integer.TryParse(dialectText, dialectValue) Then
                    If [Enum].IsDefined(GetType(DatabaseDialect), dialectValue) Then
                        Dim connectionString As String = CType(element.Element(StringTable.ReadString(12811)), String)
                        If Not String.IsNullOrWhiteSpace(connectionString) Then
                            items.Add(New ConnectionInfo With {
                            .Id = ParseOrCreateGuid(CType(element.Attribute(StringTable.ReadString(12844)), String)),
                            .Dialect = CType(dialectValue, DatabaseDialect),
                            .DisplayName = CType(element.Element(StringTable.ReadString(12849)), String),
                            .ConnectionString = connectionString,
                            .LastUsed = ParseOrMinDate(CType(element.Attribute(StringTable.ReadString(12872)), String))
                        })
                        End If
                    End If
                End If
            Next
        Catch When Not throwOnError
        End Try

        Return items.OrderByDescending(Function(entry) entry.LastUsed).ToList()
    End Function

    Public Shared Function GetMostRecent() As ConnectionInfo
        Dim entries = LoadHistory()
        ' Returns Nothing when the history is empty.
        Return entries.OrderByDescending(Function(entry) entry.LastUsed).FirstOrDefault()
    End Function

    Public Shared Sub SaveConnection(connection As ConnectionInfo)
        If connection Is Nothing OrElse String.IsNullOrWhiteSpace(connection.ConnectionString) Then
            Return
        End If

        Dim items = LoadHistory(True)
        ' One entry is kept per dialect and connection string, compared ignoring case.
        Dim existing = items.FirstOrDefault(Function(entry) entry.Dialect = connection.Dialect AndAlso String.Equals(entry.ConnectionString, connection.ConnectionString.Trim(), StringComparison.OrdinalIgnoreCase))
        If existing Is Nothing Then
            existing = New ConnectionInfo With {.Id = Guid.NewGuid()}
            items.Add(existing)
        End If

        existing.Dialect = connection.Dialect
        existing.ConnectionString = connection.ConnectionString.Trim()
        existing.DisplayName = connection.DisplayName
        existing.LastUsed = DateTime.Now

        ' The caller's object receives the stored id and timestamp, so a later RemoveConnection
        ' can match it by id.
        connection.Id = existing.Id
        connection.LastUsed = existing.LastUsed
        Directory.CreateDirectory(BaseFolder)
        ' Only the thirty most recently used entries are written, so older ones are dropped on
        ' each save.
        Dim documentRoot = New XDocument(New XElement(StringTable.ReadString(12889), items.OrderByDescending(Function(entry) entry.LastUsed).Take(30).Select(Function(item) New XElement(StringTable.ReadString(12775), New XAttribute(StringTable.ReadString(12844), item.Id.ToString(StringTable.ReadString(76118))), New XAttribute(StringTable.ReadString(12796), CType(item.Dialect, Integer).ToString()), New XAttribute(StringTable.ReadString(12872), item.LastUsed.ToString(StringTable.ReadString(78179))), New XElement(StringTable.ReadString(12849), If(item.DisplayName, String.Empty)), New XElement(StringTable.ReadString(12811), item.ConnectionString)))))
        documentRoot.Save(RecentFile)
    End Sub

    Public Shared Sub RemoveConnection(connection As ConnectionInfo)
        If connection Is Nothing Then
            Return
        End If

        Dim items = LoadHistory(True)
        ' Removes every entry with the same id, and also every entry with the same dialect and
        ' connection string.
        items.RemoveAll(Function(entry) entry.Id = connection.Id OrElse (entry.Dialect = connection.Dialect AndAlso String.Equals(entry.ConnectionString, connection.ConnectionString, StringComparison.OrdinalIgnoreCase)))

        Directory.CreateDirectory(BaseFolder)
        ' No thirty-entry cap is applied here; this only rewrites what remains.
        Dim documentRoot As New XDocument(New XElement(StringTable.ReadString(12889), items.OrderByDescending(Function(entry) entry.LastUsed).Select(Function(item) New XElement(StringTable.ReadString(12775), New XAttribute(StringTable.ReadString(12844), item.Id.ToString(StringTable.ReadString(76118))), New XAttribute(StringTable.ReadString(12796), CType(item.Dialect, Integer).ToString()), New XAttribute(StringTable.ReadString(12872), item.LastUsed.ToString(StringTable.ReadString(78179))), New XElement(StringTable.ReadString(12849), If(item.DisplayName, String.Empty)), New XElement(StringTable.ReadString(12811), item.ConnectionString)))))
        documentRoot.Save(RecentFile)
    End Sub

    Private Shared Function ParseOrCreateGuid(value As String) As Guid
        Dim result As Guid
        If Guid.TryParse(value, result) Then
            Return result
        End If

        Return Guid.NewGuid()
    End Function

    Private Shared Function ParseOrMinDate(value As String) As DateTime
        Dim result As DateTime
        ' An unreadable timestamp becomes MinValue, which sorts that entry to the end of the list.
        If DateTime.TryParse(value, Nothing, DateTimeStyles.RoundtripKind, result) Then
            Return result
        End If

        Return DateTime.MinValue
    End Function

End Class
