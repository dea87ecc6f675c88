Imports System.IO
Imports QueryDesigner

Namespace Global.IxviVik

    ''' <summary>
    ''' Keeps the main window's layout, its two quoting options and the language between runs, in
    ''' one XML file beside the saved connections. A missing or unreadable file, or a missing
    ''' value, gives the defaults: Nothing for the splitters.
    ''' </summary>
    Friend NotInheritable Class UiSettingsStore

        ''' <summary>
        ''' Computed once, when the class is first used. The field is writable and not ReadOnly, so
        ''' it can be reassigned, and every later read and save then uses the new path.
        ''' </summary>
        Friend Shared SettingsFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), StringTable.ReadString(12912), StringTable.ReadString(12931), "layout.xml")

        Private Sub New()
        End Sub

        Public Shared Function LoadLanguageName() As String
            Return ReadValue("Language")
        End Function

        Public Shared Function LoadQuoteOnlyWhenContainsSpaces() As Boolean
            ' The default is True. Only a stored "false" turns this off, so a missing file or
            ' element leaves quoting limited to names with spaces.
            Return Not String.Equals(ReadValue("QuoteOnlyWhenContainsSpaces"), Boolean.FalseString, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function LoadIncludeSchemaNames() As Boolean
            ' The default is False. Only a stored "true" turns this on.
            Return String.Equals(ReadValue("IncludeSchemaNames"), Boolean.TrueString, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function LoadTreePanelWidth() As Integer?
            Return ReadInteger("TreePanelWidth")
        End Function

        Public Shared Function LoadMainSplitterDistance() As Integer?
            Return ReadInteger("MainSplitterDistance")
        End Function

        Public Shared Function LoadLowerSplitterDistance() As Integer?
            Return ReadInteger("LowerSplitterDistance")
        End Function

        Public Shared Sub SaveLayout(treePanelWidth As Integer, mainSplitterDistance As Integer, lowerSplitterDistance As Integer,
                                     quoteOnlyWhenContainsSpaces As Boolean, includeSchemaNames As Boolean, languageName As String)
            ' Creates any missing parent folders on the first save. Save then rewrites the whole
            ' file, so all six values are written together each time.
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
            ' XElement writes Booleans as "true" and "false", which the loaders accept because
            ' they compare ignoring case. A Nothing language is saved as empty, so
            ' LoadLanguageName then returns "" rather than Nothing.
            Call New XElement("Layout",
                New XElement("TreePanelWidth", treePanelWidth),
                New XElement("MainSplitterDistance", mainSplitterDistance),
                New XElement("LowerSplitterDistance", lowerSplitterDistance),
                New XElement("QuoteOnlyWhenContainsSpaces", quoteOnlyWhenContainsSpaces),
                New XElement("IncludeSchemaNames", includeSchemaNames),
                New XElement("Language", If(languageName, String.Empty))).Save(SettingsFile)
        End Sub

        Private Shared Function ReadInteger(name As String) As Integer?
            Dim value As Integer
            If Integer.TryParse(ReadValue(name), value) Then Return value
            ' In an Integer? function this gives a null, not 0, so the caller can tell a missing
            ' value from a zero.
            Return Nothing
        End Function

        Private Shared Function ReadValue(name As String) As String
            Try
                ' The file is loaded and parsed again for every value read. Converting a missing
                ' element to String gives Nothing, and any load or parse error is caught and also
                ' gives Nothing.
                If Not File.Exists(SettingsFile) Then Return Nothing
                Return CType(XElement.Load(SettingsFile).Element(name), String)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
