Imports System.IO
Imports IxviVik

''' <summary>
''' Stateless catalog. Every list and translation table is rebuilt from the string table on each
''' call, so nothing is cached between calls.
''' </summary>
Module DialectCatalog

    ''' <summary>
    ''' Returns Nothing for a null connection. Any non-ODBC dialect is returned as stored,
    ''' without looking at the connection string. Only ODBC connections go through inference,
    ''' which may also return Nothing.
    ''' </summary>
    Public Function ResolveDialect(connection As ConnectionInfo) As DatabaseDialect?
        If connection Is Nothing Then
            Return Nothing
        ElseIf connection.Dialect <> DatabaseDialect.Odbc Then
            ' Non-ODBC dialects are trusted as stored, even if the connection string points at
            ' another database.
            Return connection.Dialect
        Else
            ' Inference may return Nothing, and callers of this method must handle that.
            Return InferDialectFromConnection(connection)
        End If
    End Function

    ''' <summary>
    ''' Never returns Nothing. An ODBC connection whose real database could not be inferred
    ''' stays Odbc. GetDialectFunctions has no Odbc case, so such a connection gets an empty
    ''' function list rather than another dialect's list. SqlServer is reached only for a null
    ''' connection, because any non-ODBC connection always resolves to its own dialect.
    ''' </summary>
    Public Function ResolveDialectOrDefault(connection As ConnectionInfo) As DatabaseDialect
        Dim resolved = ResolveDialect(connection)
        If resolved.HasValue Then
            Return resolved.Value
        End If
        ' Reached only after inference failed. A non-ODBC connection never gets here, because
        ' ResolveDialect returns its own dialect.
        If connection IsNot Nothing AndAlso connection.Dialect = DatabaseDialect.Odbc Then
            Return DatabaseDialect.Odbc
        End If
        ' Reached only when the connection is Nothing.
        Return DatabaseDialect.SqlServer
    End Function

    ''' <summary>
    ''' Orders by category and then by name with the default string comparer, so nulls sort
    ''' first. OrderBy is stable, so entries with equal category and name keep their array
    ''' order. The array order within each dialect therefore does not affect what callers see. A
    ''' new list is built on every call.
    ''' </summary>
    Public Function GetSortedSnippets(dialect As DatabaseDialect) As List(Of SqlFunctionInfo)
        Return GetDialectFunctions(dialect).
            OrderBy(Function(f) f.Category).
            ThenBy(Function(f) f.Name).
            ToList()
    End Function

    ''' <summary>
    ''' Sorting runs at call time, but the Select is deferred. FormatSyntax, and with it the
    ''' culture check, runs only when the result is enumerated, and runs again on each
    ''' enumeration. A culture change in between shows up in the text.
    ''' </summary>
    Public Function GetSnippetNames(dialect As DatabaseDialect) As IEnumerable(Of String)
        Return GetSortedSnippets(dialect).
            Select(Function(f) FormatSyntax(f))
    End Function

    ''' <summary>
    ''' Returns an empty string for a null entry. The localizer receives the composed lookup
    ''' text and the syntax after the language-dependent translation.
    ''' </summary>
    Public Function FormatSyntax(func As SqlFunctionInfo) As String
        If func Is Nothing Then Return String.Empty
        Return Localizer.GetText(BuildLookupKey(func, StringTable.ReadString(13507)), GetLocalizedCode(func.Syntax))
    End Function

    ''' <summary>
    ''' Same scheme as FormatSyntax, but with the description label and the exact-match
    ''' description translation.
    ''' </summary>
    Public Function FormatDescription(func As SqlFunctionInfo) As String
        If func Is Nothing Then Return String.Empty
        Return Localizer.GetText(BuildLookupKey(func, StringTable.ReadString(13520)), GetLocalizedDescription(func.Description))
    End Function

    ''' <summary>
    ''' Builds the lookup text as a prefix, the dialect's enum name, a separator, the
    ''' upper-cased function name, a separator and the label. For dialect MySql and name "abc"
    ''' this gives prefix + "MySql" + separator + "ABC" + separator + label. Renaming an enum
    ''' member therefore changes every key for that dialect. ToUpperInvariant keeps the key the
    ''' same under every UI culture. A missing dialect or a null name contributes an empty
    ''' segment instead of throwing.
    ''' </summary>
    Private Function BuildLookupKey(func As SqlFunctionInfo, label As String) As String
        ' Entries built by CreateFunctionEntry always carry a dialect. Entries built elsewhere
        ' may not, and they get an empty dialect segment.
        Dim dialect = If(func.Dialect.HasValue, func.Dialect.Value.ToString(), String.Empty)
        Return StringTable.ReadString(13543) & dialect & StringTable.ReadString(2112) & (If(func.Name, String.Empty)).ToUpperInvariant() & StringTable.ReadString(2112) & label
    End Function

    ''' <summary>
    ''' Outside the matching languages the syntax is returned unchanged, with null turned into
    ''' an empty string.
    ''' </summary>
    Private Function GetLocalizedCode(source As String) As String
        If Not ShouldLocalizeCurrentLanguage Then
            Return If(source, String.Empty)
        End If
        Return TranslateCodeLine(source)
    End Function

    ''' <summary>
    ''' Outside the matching languages the description is returned unchanged, with null turned
    ''' into an empty string.
    ''' </summary>
    Private Function GetLocalizedDescription(source As String) As String
        If Not ShouldLocalizeCurrentLanguage Then
            Return If(source, String.Empty)
        End If
        Return TranslateFunctionDescription(source)
    End Function

    ''' <summary>
    ''' A null culture name is treated as empty. Any culture name beginning with either
    ''' string-table value matches, with case ignored. Both translation paths use this one
    ''' check, so syntax and descriptions are always translated together or not at all.
    ''' </summary>
    Private Function ShouldLocalizeCurrentLanguage() As Boolean
        Dim language = If(Localizer.CultureName, String.Empty)
        Return language.StartsWith(StringTable.ReadString(13570), StringComparison.OrdinalIgnoreCase) OrElse
               language.StartsWith(StringTable.ReadString(13585), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Translates a syntax line by replacing substrings in place, with ordinal and
    ''' case-sensitive matching, so any part of the line that matches no key stays as it is. A
    ''' null source gives an empty string. The dictionary is rebuilt and every string re-read on
    ''' each call. A repeated key in the initializer makes Add throw, so every call would fail.
    ''' Values may repeat, as two keys here map to the same text.
    ''' </summary>
    Private Function TranslateCodeLine(source As String) As String
        Dim result = If(source, String.Empty)

        Dim translations As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.Ordinal) From {
            {StringTable.ReadString(13590), StringTable.ReadString(13611)}, {StringTable.ReadString(13630), StringTable.ReadString(13647)},
            {StringTable.ReadString(13662), StringTable.ReadString(13685)}, {StringTable.ReadString(13706), StringTable.ReadString(13729)},
            {StringTable.ReadString(13750), StringTable.ReadString(13771)}, {StringTable.ReadString(13790), StringTable.ReadString(13815)},
            {StringTable.ReadString(13838), StringTable.ReadString(13815)}, {StringTable.ReadString(13861), StringTable.ReadString(13882)},
            {StringTable.ReadString(13901), StringTable.ReadString(13926)}, {StringTable.ReadString(13945), StringTable.ReadString(13968)},
            {StringTable.ReadString(13989), StringTable.ReadString(14008)}, {StringTable.ReadString(14021), StringTable.ReadString(14038)},
            {StringTable.ReadString(14053), StringTable.ReadString(14070)}, {StringTable.ReadString(14087), StringTable.ReadString(14102)},
            {StringTable.ReadString(14113), StringTable.ReadString(14128)}, {StringTable.ReadString(14141), StringTable.ReadString(14154)},
            {StringTable.ReadString(14167), StringTable.ReadString(14180)}, {StringTable.ReadString(14191), StringTable.ReadString(14204)},
            {StringTable.ReadString(14215), StringTable.ReadString(14226)}, {StringTable.ReadString(14235), StringTable.ReadString(14246)},
            {StringTable.ReadString(14259), StringTable.ReadString(2253)}, {StringTable.ReadString(14270), StringTable.ReadString(14281)},
            {StringTable.ReadString(14302), StringTable.ReadString(14311)}, {StringTable.ReadString(14330), StringTable.ReadString(14339)},
            {StringTable.ReadString(14348), StringTable.ReadString(2421)}
        }

        ' Keys are applied longest first so a longer key is replaced before a shorter key
        ' inside it can split it. With keys "ab" and "abc" on "abcx", longest first replaces
        ' "abc"; shortest first would replace "ab" and "abc" would never match. The
        ' replacements are chained, so a later, shorter key can also match text that an
        ' earlier replacement produced. Keys of equal length are applied in the order the
        ' dictionary enumerates them.
        For Each pair In translations.OrderByDescending(Function(x) x.Key.Length)
            result = result.Replace(pair.Key, pair.Value)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Translates a description only when the whole string equals a key exactly, using ordinal
    ''' comparison, with no trimming or partial match. Anything else, including text that
    ''' differs only in case or whitespace, is returned unchanged. The keys are read from the
    ''' same string-table entries that GetDialectFunctions passes as descriptions. A catalog
    ''' entry with a new description therefore needs a matching pair here, or it stays
    ''' untranslated in every language.
    ''' </summary>
    Private Function TranslateFunctionDescription(source As String) As String
        Dim sanitized = If(source, String.Empty)

        Dim translations As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
            {StringTable.ReadString(14357), StringTable.ReadString(14414)},
            {StringTable.ReadString(14473), StringTable.ReadString(14516)},
            {StringTable.ReadString(14561), StringTable.ReadString(14622)},
            {StringTable.ReadString(14675), StringTable.ReadString(14734)},
            {StringTable.ReadString(14787), StringTable.ReadString(14842)},
            {StringTable.ReadString(14905), StringTable.ReadString(14936)},
            {StringTable.ReadString(14961), StringTable.ReadString(15066)},
            {StringTable.ReadString(15159), StringTable.ReadString(15272)},
            {StringTable.ReadString(15367), StringTable.ReadString(15448)},
            {StringTable.ReadString(15521), StringTable.ReadString(15618)},
            {StringTable.ReadString(15727), StringTable.ReadString(15768)},
            {StringTable.ReadString(15813), StringTable.ReadString(15882)},
            {StringTable.ReadString(15937), StringTable.ReadString(16002)},
            {StringTable.ReadString(16079), StringTable.ReadString(16136)},
            {StringTable.ReadString(16179), StringTable.ReadString(16232)},
            {StringTable.ReadString(16293), StringTable.ReadString(16368)},
            {StringTable.ReadString(16437), StringTable.ReadString(16506)},
            {StringTable.ReadString(16573), StringTable.ReadString(16604)},
            {StringTable.ReadString(16643), StringTable.ReadString(16672)},
            {StringTable.ReadString(16709), StringTable.ReadString(16784)},
            {StringTable.ReadString(16851), StringTable.ReadString(16906)},
            {StringTable.ReadString(16951), StringTable.ReadString(17042)},
            {StringTable.ReadString(17125), StringTable.ReadString(17188)},
            {StringTable.ReadString(17243), StringTable.ReadString(17318)},
            {StringTable.ReadString(17385), StringTable.ReadString(17460)},
            {StringTable.ReadString(17531), StringTable.ReadString(17584)},
            {StringTable.ReadString(17639), StringTable.ReadString(17680)},
            {StringTable.ReadString(17713), StringTable.ReadString(17778)},
            {StringTable.ReadString(17841), StringTable.ReadString(17904)},
            {StringTable.ReadString(17953), StringTable.ReadString(18044)},
            {StringTable.ReadString(18117), StringTable.ReadString(18152)},
            {StringTable.ReadString(18193), StringTable.ReadString(18260)},
            {StringTable.ReadString(18325), StringTable.ReadString(18396)},
            {StringTable.ReadString(18459), StringTable.ReadString(18522)},
            {StringTable.ReadString(18577), StringTable.ReadString(18632)},
            {StringTable.ReadString(18679), StringTable.ReadString(18744)},
            {StringTable.ReadString(18797), StringTable.ReadString(18860)},
            {StringTable.ReadString(18927), StringTable.ReadString(18978)},
            {StringTable.ReadString(19027), StringTable.ReadString(19082)},
            {StringTable.ReadString(19135), StringTable.ReadString(19208)},
            {StringTable.ReadString(19281), StringTable.ReadString(19344)},
            {StringTable.ReadString(19399), StringTable.ReadString(19478)},
            {StringTable.ReadString(19553), StringTable.ReadString(19632)},
            {StringTable.ReadString(19705), StringTable.ReadString(19806)},
            {StringTable.ReadString(19901), StringTable.ReadString(19962)},
            {StringTable.ReadString(20019), StringTable.ReadString(20074)},
            {StringTable.ReadString(20125), StringTable.ReadString(20184)},
            {StringTable.ReadString(20239), StringTable.ReadString(20300)},
            {StringTable.ReadString(20357), StringTable.ReadString(20412)},
            {StringTable.ReadString(20463), StringTable.ReadString(20522)},
            {StringTable.ReadString(20577), StringTable.ReadString(20652)},
            {StringTable.ReadString(20729), StringTable.ReadString(20788)},
            {StringTable.ReadString(20839), StringTable.ReadString(20878)},
            {StringTable.ReadString(20911), StringTable.ReadString(20970)},
            {StringTable.ReadString(21033), StringTable.ReadString(21090)},
            {StringTable.ReadString(21141), StringTable.ReadString(21178)},
            {StringTable.ReadString(21209), StringTable.ReadString(21278)},
            {StringTable.ReadString(21347), StringTable.ReadString(21394)},
            {StringTable.ReadString(21443), StringTable.ReadString(21518)},
            {StringTable.ReadString(21581), StringTable.ReadString(21678)},
            {StringTable.ReadString(21755), StringTable.ReadString(21842)},
            {StringTable.ReadString(21909), StringTable.ReadString(21986)},
            {StringTable.ReadString(22063), StringTable.ReadString(22126)},
            {StringTable.ReadString(22181), StringTable.ReadString(22240)},
            {StringTable.ReadString(22289), StringTable.ReadString(22340)},
            {StringTable.ReadString(22393), StringTable.ReadString(22450)},
            {StringTable.ReadString(22509), StringTable.ReadString(22572)},
            {StringTable.ReadString(22647), StringTable.ReadString(22730)},
            {StringTable.ReadString(22819), StringTable.ReadString(22920)},
            {StringTable.ReadString(23009), StringTable.ReadString(23072)},
            {StringTable.ReadString(23119), StringTable.ReadString(23178)},
            {StringTable.ReadString(23235), StringTable.ReadString(23298)},
            {StringTable.ReadString(23373), StringTable.ReadString(23436)},
            {StringTable.ReadString(23483), StringTable.ReadString(23556)},
            {StringTable.ReadString(23633), StringTable.ReadString(23694)},
            {StringTable.ReadString(23751), StringTable.ReadString(23812)},
            {StringTable.ReadString(23867), StringTable.ReadString(23928)},
            {StringTable.ReadString(23977), StringTable.ReadString(24080)},
            {StringTable.ReadString(24175), StringTable.ReadString(24258)}
        }

        Dim translated As String = Nothing
        ' Exact, case-sensitive lookup. A near match does not count.
        If translations.TryGetValue(sanitized, translated) Then
            Return translated
        End If
        ' Unknown descriptions pass through unchanged.
        Return sanitized
    End Function

    ''' <summary>
    ''' Returns the catalog entries for one dialect as a fresh array on each call. The arguments
    ''' are name, syntax, description and category, in that order. Functions shared between
    ''' dialects reuse the same name and description entries. Where the syntax entry differs,
    ''' the same function has dialect-specific syntax. Odbc and any other unlisted member fall
    ''' to Case Else and get an empty sequence, never Nothing.
    ''' </summary>
    Private Function GetDialectFunctions(dialect As DatabaseDialect) As IEnumerable(Of SqlFunctionInfo)
        Select Case dialect
            Case DatabaseDialect.SqlServer
                ' SQL Server catalog. Some entries reuse a name as their own syntax, as in the
                ' entry whose name and syntax come from the same string.
                Return New SqlFunctionInfo() {
                    CreateFunctionEntry(StringTable.ReadString(24327), StringTable.ReadString(24334), StringTable.ReadString(14357), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24386), StringTable.ReadString(24397), StringTable.ReadString(14473), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24434), StringTable.ReadString(24441), StringTable.ReadString(14561), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24474), StringTable.ReadString(24481), StringTable.ReadString(14675), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24514), StringTable.ReadString(24535), StringTable.ReadString(14787), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24606), StringTable.ReadString(24613), StringTable.ReadString(14905), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24646), StringTable.ReadString(24655), StringTable.ReadString(14961), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24779), StringTable.ReadString(24786), StringTable.ReadString(15159), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24843), StringTable.ReadString(24852), StringTable.ReadString(15367), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24924), StringTable.ReadString(24939), StringTable.ReadString(15367), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24992), StringTable.ReadString(25009), StringTable.ReadString(15521), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25068), StringTable.ReadString(25068), StringTable.ReadString(15727), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25103), StringTable.ReadString(25118), StringTable.ReadString(15813), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25171), StringTable.ReadString(25188), StringTable.ReadString(15937), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25259), StringTable.ReadString(25276), StringTable.ReadString(16079), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25317), StringTable.ReadString(25324), StringTable.ReadString(16179), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25343), StringTable.ReadString(25358), StringTable.ReadString(16293), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25385), StringTable.ReadString(25400), StringTable.ReadString(16437), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25419), StringTable.ReadString(25430), StringTable.ReadString(16573), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25453), StringTable.ReadString(25462), StringTable.ReadString(16643), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25483), StringTable.ReadString(25500), StringTable.ReadString(16709), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25562), StringTable.ReadString(25575), StringTable.ReadString(16851), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25632), StringTable.ReadString(25645), StringTable.ReadString(16951), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25694), StringTable.ReadString(25701), StringTable.ReadString(17125), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25739), StringTable.ReadString(25754), StringTable.ReadString(17243), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25785), StringTable.ReadString(25796), StringTable.ReadString(17385), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25823), StringTable.ReadString(25834), StringTable.ReadString(17531), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25879), StringTable.ReadString(25890), StringTable.ReadString(17639), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25937), StringTable.ReadString(25946), StringTable.ReadString(17713), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25971), StringTable.ReadString(25980), StringTable.ReadString(17841), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26005), StringTable.ReadString(26024), StringTable.ReadString(17953), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26071), StringTable.ReadString(26084), StringTable.ReadString(18117), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26133), StringTable.ReadString(26142), StringTable.ReadString(18193), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26187), StringTable.ReadString(26194), StringTable.ReadString(18325), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26215), StringTable.ReadString(26226), StringTable.ReadString(18459), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26251), StringTable.ReadString(26262), StringTable.ReadString(18577), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26287), StringTable.ReadString(26302), StringTable.ReadString(18679), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26371), StringTable.ReadString(26382), StringTable.ReadString(18797), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26429), StringTable.ReadString(26440), StringTable.ReadString(18927), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26465), StringTable.ReadString(26484), StringTable.ReadString(19027), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26555), StringTable.ReadString(26564), StringTable.ReadString(19135), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26587), StringTable.ReadString(26598), StringTable.ReadString(19281), StringTable.ReadString(2159), dialect)
                }
            ' Access catalog. Several names shared with SQL Server take different syntax
            ' entries here.
            Case DatabaseDialect.MicrosoftAccess
                Return New SqlFunctionInfo() {
                    CreateFunctionEntry(StringTable.ReadString(24327), StringTable.ReadString(24334), StringTable.ReadString(14357), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24386), StringTable.ReadString(24397), StringTable.ReadString(14473), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26623), StringTable.ReadString(26634), StringTable.ReadString(19399), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26671), StringTable.ReadString(26680), StringTable.ReadString(19553), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24434), StringTable.ReadString(24441), StringTable.ReadString(14561), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24474), StringTable.ReadString(24481), StringTable.ReadString(14675), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24606), StringTable.ReadString(24613), StringTable.ReadString(14905), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24779), StringTable.ReadString(24786), StringTable.ReadString(15159), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26715), StringTable.ReadString(26728), StringTable.ReadString(19705), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26829), StringTable.ReadString(26840), StringTable.ReadString(19901), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26877), StringTable.ReadString(26888), StringTable.ReadString(20019), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26925), StringTable.ReadString(26934), StringTable.ReadString(20125), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26969), StringTable.ReadString(26978), StringTable.ReadString(20239), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27013), StringTable.ReadString(27022), StringTable.ReadString(20357), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27057), StringTable.ReadString(27066), StringTable.ReadString(20463), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27101), StringTable.ReadString(27108), StringTable.ReadString(20577), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27129), StringTable.ReadString(27138), StringTable.ReadString(20729), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25103), StringTable.ReadString(27151), StringTable.ReadString(15813), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25171), StringTable.ReadString(27204), StringTable.ReadString(15937), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25259), StringTable.ReadString(27275), StringTable.ReadString(16079), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25317), StringTable.ReadString(25324), StringTable.ReadString(16179), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27320), StringTable.ReadString(27333), StringTable.ReadString(20839), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25419), StringTable.ReadString(25430), StringTable.ReadString(16573), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27380), StringTable.ReadString(27387), StringTable.ReadString(27398), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25453), StringTable.ReadString(25462), StringTable.ReadString(16643), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25562), StringTable.ReadString(27463), StringTable.ReadString(20911), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27492), StringTable.ReadString(27497), StringTable.ReadString(16851), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25694), StringTable.ReadString(25701), StringTable.ReadString(17125), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27546), StringTable.ReadString(27553), StringTable.ReadString(21033), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27576), StringTable.ReadString(27583), StringTable.ReadString(17385), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25879), StringTable.ReadString(25890), StringTable.ReadString(17639), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27606), StringTable.ReadString(27613), StringTable.ReadString(17713), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27636), StringTable.ReadString(27643), StringTable.ReadString(17841), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27666), StringTable.ReadString(27677), StringTable.ReadString(17953), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27716), StringTable.ReadString(27727), StringTable.ReadString(18459), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26133), StringTable.ReadString(26142), StringTable.ReadString(18193), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26187), StringTable.ReadString(26194), StringTable.ReadString(18325), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26251), StringTable.ReadString(26262), StringTable.ReadString(18577), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27752), StringTable.ReadString(27759), StringTable.ReadString(19027), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26287), StringTable.ReadString(26302), StringTable.ReadString(18679), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26371), StringTable.ReadString(26382), StringTable.ReadString(18797), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26429), StringTable.ReadString(26440), StringTable.ReadString(18927), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26555), StringTable.ReadString(26564), StringTable.ReadString(19135), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27818), StringTable.ReadString(27829), StringTable.ReadString(19281), StringTable.ReadString(2159), dialect)
                }
            ' MySQL catalog. Two entries with different names share one description entry.
            Case DatabaseDialect.MySql
                Return New SqlFunctionInfo() {
                    CreateFunctionEntry(StringTable.ReadString(24327), StringTable.ReadString(24334), StringTable.ReadString(14357), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24386), StringTable.ReadString(24397), StringTable.ReadString(14473), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27854), StringTable.ReadString(27879), StringTable.ReadString(14787), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24434), StringTable.ReadString(24441), StringTable.ReadString(14561), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24474), StringTable.ReadString(24481), StringTable.ReadString(14675), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24606), StringTable.ReadString(24613), StringTable.ReadString(14905), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24646), StringTable.ReadString(24655), StringTable.ReadString(14961), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27930), StringTable.ReadString(27935), StringTable.ReadString(15159), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24843), StringTable.ReadString(24852), StringTable.ReadString(15367), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24924), StringTable.ReadString(27990), StringTable.ReadString(15367), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28043), StringTable.ReadString(28058), StringTable.ReadString(20729), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25068), StringTable.ReadString(25068), StringTable.ReadString(15727), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28077), StringTable.ReadString(28094), StringTable.ReadString(15813), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28165), StringTable.ReadString(28188), StringTable.ReadString(21141), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28241), StringTable.ReadString(28258), StringTable.ReadString(21209), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25171), StringTable.ReadString(28329), StringTable.ReadString(15937), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25317), StringTable.ReadString(25324), StringTable.ReadString(16179), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28390), StringTable.ReadString(28407), StringTable.ReadString(16293), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25419), StringTable.ReadString(25430), StringTable.ReadString(16573), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27380), StringTable.ReadString(27387), StringTable.ReadString(27398), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28436), StringTable.ReadString(28459), StringTable.ReadString(21347), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28514), StringTable.ReadString(28541), StringTable.ReadString(15937), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25453), StringTable.ReadString(25462), StringTable.ReadString(16643), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25483), StringTable.ReadString(25500), StringTable.ReadString(16709), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28622), StringTable.ReadString(28635), StringTable.ReadString(16851), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25632), StringTable.ReadString(25645), StringTable.ReadString(16951), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25694), StringTable.ReadString(25701), StringTable.ReadString(17125), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25739), StringTable.ReadString(25754), StringTable.ReadString(17243), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25785), StringTable.ReadString(25796), StringTable.ReadString(17385), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28692), StringTable.ReadString(28699), StringTable.ReadString(21443), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28742), StringTable.ReadString(28749), StringTable.ReadString(17531), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25879), StringTable.ReadString(25890), StringTable.ReadString(17639), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25937), StringTable.ReadString(25946), StringTable.ReadString(17713), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25971), StringTable.ReadString(25980), StringTable.ReadString(17841), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28790), StringTable.ReadString(28813), StringTable.ReadString(21581), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26071), StringTable.ReadString(26084), StringTable.ReadString(18117), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28850), StringTable.ReadString(28869), StringTable.ReadString(21909), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26133), StringTable.ReadString(26142), StringTable.ReadString(18193), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28948), StringTable.ReadString(28961), StringTable.ReadString(21755), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28988), StringTable.ReadString(29001), StringTable.ReadString(17953), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26215), StringTable.ReadString(26226), StringTable.ReadString(18459), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26251), StringTable.ReadString(26262), StringTable.ReadString(18577), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26287), StringTable.ReadString(26302), StringTable.ReadString(18679), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26371), StringTable.ReadString(26382), StringTable.ReadString(18797), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26429), StringTable.ReadString(26440), StringTable.ReadString(18927), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26465), StringTable.ReadString(26484), StringTable.ReadString(19027), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26555), StringTable.ReadString(26564), StringTable.ReadString(19135), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26587), StringTable.ReadString(26598), StringTable.ReadString(19281), StringTable.ReadString(2159), dialect)
                }
            ' PostgreSQL catalog. As with MySQL, some different names share one description
            ' entry.
            Case DatabaseDialect.PostgreSql
                Return New SqlFunctionInfo() {
                    CreateFunctionEntry(StringTable.ReadString(24327), StringTable.ReadString(24334), StringTable.ReadString(14357), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24386), StringTable.ReadString(24397), StringTable.ReadString(14473), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24434), StringTable.ReadString(24441), StringTable.ReadString(14561), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24474), StringTable.ReadString(24481), StringTable.ReadString(14675), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24514), StringTable.ReadString(24535), StringTable.ReadString(14787), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24606), StringTable.ReadString(24613), StringTable.ReadString(14905), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24646), StringTable.ReadString(24655), StringTable.ReadString(14961), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29042), StringTable.ReadString(29059), StringTable.ReadString(22063), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29112), StringTable.ReadString(29123), StringTable.ReadString(22181), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24843), StringTable.ReadString(24852), StringTable.ReadString(15367), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29170), StringTable.ReadString(29189), StringTable.ReadString(22289), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29240), StringTable.ReadString(29265), StringTable.ReadString(22393), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29322), StringTable.ReadString(29329), StringTable.ReadString(22509), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29380), StringTable.ReadString(29380), StringTable.ReadString(20729), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25068), StringTable.ReadString(25068), StringTable.ReadString(15727), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29405), StringTable.ReadString(29424), StringTable.ReadString(16079), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29471), StringTable.ReadString(29492), StringTable.ReadString(22647), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29539), StringTable.ReadString(29554), StringTable.ReadString(16079), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27380), StringTable.ReadString(27387), StringTable.ReadString(27398), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29601), StringTable.ReadString(29616), StringTable.ReadString(20839), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29665), StringTable.ReadString(29680), StringTable.ReadString(21347), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25483), StringTable.ReadString(25500), StringTable.ReadString(16709), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25632), StringTable.ReadString(25645), StringTable.ReadString(16951), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25694), StringTable.ReadString(25701), StringTable.ReadString(17125), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29727), StringTable.ReadString(29736), StringTable.ReadString(17243), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25785), StringTable.ReadString(25796), StringTable.ReadString(17385), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28692), StringTable.ReadString(28699), StringTable.ReadString(21443), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25823), StringTable.ReadString(25834), StringTable.ReadString(17531), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29761), StringTable.ReadString(29774), StringTable.ReadString(23867), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25879), StringTable.ReadString(25890), StringTable.ReadString(17639), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25937), StringTable.ReadString(25946), StringTable.ReadString(17713), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25971), StringTable.ReadString(25980), StringTable.ReadString(17841), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26071), StringTable.ReadString(26084), StringTable.ReadString(18117), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28850), StringTable.ReadString(28869), StringTable.ReadString(21909), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26133), StringTable.ReadString(26142), StringTable.ReadString(18193), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28948), StringTable.ReadString(28961), StringTable.ReadString(18325), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26215), StringTable.ReadString(26226), StringTable.ReadString(18459), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26251), StringTable.ReadString(26262), StringTable.ReadString(18577), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29791), StringTable.ReadString(29808), StringTable.ReadString(17953), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26287), StringTable.ReadString(26302), StringTable.ReadString(18679), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26371), StringTable.ReadString(26382), StringTable.ReadString(18797), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26429), StringTable.ReadString(26440), StringTable.ReadString(18927), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29857), StringTable.ReadString(29878), StringTable.ReadString(29955), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26465), StringTable.ReadString(30032), StringTable.ReadString(19027), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26555), StringTable.ReadString(26564), StringTable.ReadString(19135), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26587), StringTable.ReadString(26598), StringTable.ReadString(19281), StringTable.ReadString(2159), dialect)
                }
            ' SQLite catalog.
            Case DatabaseDialect.SQLite
                Return New SqlFunctionInfo() {
                    CreateFunctionEntry(StringTable.ReadString(24327), StringTable.ReadString(24334), StringTable.ReadString(14357), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24386), StringTable.ReadString(24397), StringTable.ReadString(14473), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27854), StringTable.ReadString(30117), StringTable.ReadString(14787), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24434), StringTable.ReadString(24441), StringTable.ReadString(14561), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24474), StringTable.ReadString(24481), StringTable.ReadString(14675), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24606), StringTable.ReadString(24613), StringTable.ReadString(14905), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(30192), StringTable.ReadString(30203), StringTable.ReadString(22819), StringTable.ReadString(24367), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24646), StringTable.ReadString(24655), StringTable.ReadString(14961), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24779), StringTable.ReadString(24786), StringTable.ReadString(15159), StringTable.ReadString(24756), dialect),
                    CreateFunctionEntry(StringTable.ReadString(24843), StringTable.ReadString(24852), StringTable.ReadString(15367), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(30240), StringTable.ReadString(30253), StringTable.ReadString(23009), StringTable.ReadString(24903), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29380), StringTable.ReadString(29380), StringTable.ReadString(20729), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25068), StringTable.ReadString(25068), StringTable.ReadString(15727), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27129), StringTable.ReadString(30292), StringTable.ReadString(23119), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(30317), StringTable.ReadString(30334), StringTable.ReadString(23235), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(30367), StringTable.ReadString(30386), StringTable.ReadString(23373), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(30417), StringTable.ReadString(30434), StringTable.ReadString(23483), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(30481), StringTable.ReadString(30490), StringTable.ReadString(23633), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(30515), StringTable.ReadString(30534), StringTable.ReadString(23751), StringTable.ReadString(2830), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25483), StringTable.ReadString(25500), StringTable.ReadString(16709), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28622), StringTable.ReadString(28635), StringTable.ReadString(16851), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25632), StringTable.ReadString(25645), StringTable.ReadString(16951), StringTable.ReadString(25553), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25694), StringTable.ReadString(25701), StringTable.ReadString(17125), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(29761), StringTable.ReadString(29774), StringTable.ReadString(23867), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25879), StringTable.ReadString(25890), StringTable.ReadString(17639), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(25937), StringTable.ReadString(25946), StringTable.ReadString(17713), StringTable.ReadString(25724), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27320), StringTable.ReadString(30565), StringTable.ReadString(20839), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(30612), StringTable.ReadString(30619), StringTable.ReadString(23977), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(27666), StringTable.ReadString(27677), StringTable.ReadString(17953), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(28948), StringTable.ReadString(28961), StringTable.ReadString(18325), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26215), StringTable.ReadString(26226), StringTable.ReadString(18459), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26251), StringTable.ReadString(26262), StringTable.ReadString(18577), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(30642), StringTable.ReadString(30653), StringTable.ReadString(24175), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26287), StringTable.ReadString(26302), StringTable.ReadString(18679), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26429), StringTable.ReadString(26440), StringTable.ReadString(18927), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(30680), StringTable.ReadString(30693), StringTable.ReadString(19027), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26555), StringTable.ReadString(26564), StringTable.ReadString(19135), StringTable.ReadString(2159), dialect),
                    CreateFunctionEntry(StringTable.ReadString(26587), StringTable.ReadString(26598), StringTable.ReadString(19281), StringTable.ReadString(2159), dialect)
                }
            ' Also covers Odbc, so an unresolved ODBC connection lists no functions.
            Case Else
                Return Enumerable.Empty(Of SqlFunctionInfo)()
        End Select
    End Function

    ''' <summary>
    ''' Collects candidate references in a fixed order and returns the dialect of the first one
    ''' that matches. The order is the display name, then its file-name form, then one
    ''' connection-string value and its file-name form, then the driver catalog's entry and its
    ''' file-name form. So a display name that matches any dialect wins over whatever the
    ''' connection string says. Returns Nothing when no candidate matches.
    ''' </summary>
    Private Function InferDialectFromConnection(connection As ConnectionInfo) As DatabaseDialect?
        Dim result As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(connection.DisplayName) Then
            Dim displayCandidate = connection.DisplayName
            ' Only the text before the first separator, found with ordinal matching, is used.
            ' If the name starts with the separator, the candidate is empty and AddReference
            ' drops it.
            Dim separatorIndex = displayCandidate.IndexOf(StringTable.ReadString(3561), StringComparison.Ordinal)
            If separatorIndex >= 0 Then
                displayCandidate = displayCandidate.Substring(0, separatorIndex)
            End If
            AddReference(result, displayCandidate)
        End If

        ' Setting ConnectionString throws on malformed text, and the empty Catch swallows that
        ' and anything FindDataSource throws. The display-name candidates gathered above are kept
        ' either way. Any connection-string candidate added before the exception is kept too.
        Try
            Dim builder As New System.Data.Common.DbConnectionStringBuilder() With {
                .ConnectionString = connection.ConnectionString
            }
            AddReference(result, ReadString(builder, StringTable.ReadString(13208)))
            ' A blank or missing driver value skips the catalog lookup entirely.
            Dim driverText = ReadString(builder, StringTable.ReadString(30758))
            If Not String.IsNullOrWhiteSpace(driverText) Then
                ' Only the catalog's Driver value is added, never the raw driver text, so a
                ' driver the catalog does not recognise contributes no candidate.
                Dim profile As ConnectionProfile = OdbcDriverCatalog.FindDataSource(driverText)
                If profile IsNot Nothing Then
                    AddReference(result, profile.Driver)
                End If
            End If
        Catch
        End Try

        ' The first candidate that maps to a dialect ends the search. Later candidates are not
        ' checked for agreement.
        For Each referenceValue In result
            Dim inferred = InferDialectFromReference(referenceValue)
            If inferred.HasValue Then
                Return inferred
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds the raw value and then its file name without extension, so a path such as
    ''' folder\name.ext yields both the full path and "name". Blank values are skipped. On .NET
    ''' Framework, GetFileNameWithoutExtension throws for invalid path characters. The Catch
    ''' keeps the raw value, which was added first. A bare name gives the same string twice,
    ''' which does no harm because the first match wins.
    ''' </summary>
    Private Sub AddReference(collection As List(Of String), value As String)
        If String.IsNullOrWhiteSpace(value) Then Return
        collection.Add(value)
        Try
            Dim fileName = Path.GetFileNameWithoutExtension(value)
            If Not String.IsNullOrWhiteSpace(fileName) Then collection.Add(fileName)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The groups are tested in a fixed order: SQL Server, Access, MySQL, PostgreSQL, then
    ''' SQLite. A reference containing tokens from two groups gets the earlier group, so
    ''' reordering these blocks changes results. Matching is on substrings, not whole words.
    ''' </summary>
    Private Function InferDialectFromReference(referenceValue As String) As DatabaseDialect?
        ' Trimmed and lower-cased before matching. Because ContainsAny also ignores case, the
        ' result does not depend on the casing of either side.
        Dim normalized = If(referenceValue, String.Empty).Trim().ToLowerInvariant()
        ' A reference that is only whitespace cannot match any dialect.
        If normalized.Length = 0 Then Return Nothing

        If ContainsAny(normalized, StringTable.ReadString(30765), StringTable.ReadString(30786), StringTable.ReadString(30805), StringTable.ReadString(30820), StringTable.ReadString(30837)) Then
            Return DatabaseDialect.SqlServer
        End If

        If ContainsAny(normalized, StringTable.ReadString(30850), StringTable.ReadString(30883), StringTable.ReadString(30898), StringTable.ReadString(30915)) Then
            Return DatabaseDialect.MicrosoftAccess
        End If

        If ContainsAny(normalized, StringTable.ReadString(30932), StringTable.ReadString(30943)) Then
            Return DatabaseDialect.MySql
        End If

        If ContainsAny(normalized, StringTable.ReadString(30956), StringTable.ReadString(30977), StringTable.ReadString(30994)) Then
            Return DatabaseDialect.PostgreSql
        End If

        If ContainsAny(normalized, StringTable.ReadString(31011), StringTable.ReadString(31024), StringTable.ReadString(31047)) Then
            Return DatabaseDialect.SQLite
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Ordinal, case-insensitive substring test that stops at the first token found. With no
    ''' tokens it returns False.
    ''' </summary>
    Private Function ContainsAny(value As String, ParamArray tokens As String()) As Boolean
        For Each token In tokens
            If value.IndexOf(token, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns the first listed key that is present with a non-blank value, trimmed. Returns an
    ''' empty string when none qualifies. DbConnectionStringBuilder matches keys without regard
    ''' to case.
    ''' </summary>
    Friend Function ReadString(builder As System.Data.Common.DbConnectionStringBuilder, ParamArray keys As String()) As String
        For Each key In keys
            If builder.ContainsKey(key) Then
                ' A present key whose value is Nothing is skipped, and the next key is tried.
                If builder(key) IsNot Nothing Then
                    Dim textValue = Convert.ToString(builder(key)).Trim()
                    If textValue.Length > 0 Then Return textValue
                End If
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Always sets Dialect, so every entry from this catalog has a value and contributes its
    ''' enum name to the lookup text.
    ''' </summary>
    Private Function CreateFunctionEntry(name As String, syntax As String, description As String, category As String, dialect As DatabaseDialect) As SqlFunctionInfo
        Return New SqlFunctionInfo() With {
            .Name = name,
            .Syntax = syntax,
            .Description = description,
            .Category = category,
            .Dialect = dialect
        }
    End Function
End Module
