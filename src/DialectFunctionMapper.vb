Imports IxviVik

Module DialectFunctionMapper

    ''' <summary>
    ''' Maps a column type name to the type name for the given dialect. Null or blank input gives an
    ''' empty string. Types that are not recognised come back trimmed but with their original casing
    ''' and arguments.
    ''' </summary>
    Public Function ConvertTypeToDialect(ByVal dialect As DatabaseDialect, ByVal rawType As String) As String
        Dim source = If(rawType, String.Empty)
        Dim rawTrim = source.Trim()
        If rawTrim.Length = 0 Then Return String.Empty
        Dim rawLower = rawTrim.ToLowerInvariant()
        Dim parenIdx = rawLower.IndexOf("("c)
        ' The lookup key is the lowercased text before the first "(", trimmed. For example, "  Foo
        ' (10, 2) " gives the key "foo" and rawTrim "Foo (10, 2)". A name that starts with "("
        ' gives an empty key.
        Dim key = If(parenIdx >= 0, rawLower.Substring(0, parenIdx).Trim(), rawLower)
        Select Case dialect
            ' SQL Server, MySQL and PostgreSQL match on the base name only. A matched type returns
            ' a fixed name, so any length or precision in the input is not carried into the
            ' result.
            Case DatabaseDialect.SqlServer : Return TranslateToSqlServer(key, rawTrim)
            Case DatabaseDialect.MySql : Return TranslateToMySql(key, rawLower, rawTrim)
            Case DatabaseDialect.PostgreSql : Return TranslateToPostgreSql(key, rawTrim)
            ' SQLite and ODBC search the whole lowercased text, arguments included, for fragments
            ' instead of using the base name.
            Case DatabaseDialect.SQLite : Return TranslateToSqlite(rawLower, rawTrim)
            Case DatabaseDialect.Odbc : Return TranslateToOdbc(rawLower, rawTrim)
            Case Else : Return rawTrim
        End Select
    End Function

    ''' <summary>
    ''' Select Case takes the first Case that matches. If an entry is listed under two Cases, only
    ''' the first one is ever used.
    ''' </summary>
    Private Function TranslateToSqlServer(ByVal key As String, ByVal rawTrim As String) As String
        Select Case key
            Case StringTable.ReadString(2201), StringTable.ReadString(2216) : Return StringTable.ReadString(2137)
            Case StringTable.ReadString(2233), StringTable.ReadString(2242) : Return StringTable.ReadString(2150)
            Case StringTable.ReadString(2253), StringTable.ReadString(2262), StringTable.ReadString(2273) : Return StringTable.ReadString(2670)
            Case StringTable.ReadString(2280) : Return StringTable.ReadString(2689)
            Case StringTable.ReadString(2295) : Return StringTable.ReadString(2698)
            Case StringTable.ReadString(2312) : Return StringTable.ReadString(2715)
            Case StringTable.ReadString(2319) : Return StringTable.ReadString(2730)
            Case StringTable.ReadString(2332) : Return StringTable.ReadString(2739)
            Case StringTable.ReadString(2339), StringTable.ReadString(2354) : Return StringTable.ReadString(2754)
            Case StringTable.ReadString(2369), StringTable.ReadString(2380) : Return StringTable.ReadString(2769)
            Case StringTable.ReadString(2401) : Return StringTable.ReadString(2786)
            Case StringTable.ReadString(2410) : Return StringTable.ReadString(2799)
            Case StringTable.ReadString(2421) : Return StringTable.ReadString(2812)
            Case StringTable.ReadString(2430) : Return StringTable.ReadString(2821)
            Case StringTable.ReadString(2439), StringTable.ReadString(2456), StringTable.ReadString(2475), StringTable.ReadString(2502) : Return StringTable.ReadString(2830)
            Case StringTable.ReadString(2531) : Return StringTable.ReadString(2847)
            Case StringTable.ReadString(2564), StringTable.ReadString(2577), StringTable.ReadString(2596), StringTable.ReadString(2607), StringTable.ReadString(2626) : Return StringTable.ReadString(2856)
            Case StringTable.ReadString(2647) : Return StringTable.ReadString(2869)
            Case Else : Return rawTrim
        End Select
    End Function

    Private Function TranslateToMySql(ByVal key As String, ByVal rawLower As String, ByVal rawTrim As String) As String
        Select Case key
            Case StringTable.ReadString(2201) : Return StringTable.ReadString(2137)
            Case StringTable.ReadString(2233) : Return StringTable.ReadString(2150)
            Case StringTable.ReadString(2884), StringTable.ReadString(2253), StringTable.ReadString(2901), StringTable.ReadString(2922), StringTable.ReadString(2939) : Return StringTable.ReadString(2670)
            ' This is the only place in the name-based dialects where the text beyond the base
            ' name changes the result. If the full text contains this fragment, the result differs
            ' from the one for the plain name.
            Case StringTable.ReadString(2280)
                If rawLower.Contains(StringTable.ReadString(3099)) Then Return StringTable.ReadString(2739)
                Return StringTable.ReadString(2689)
            Case StringTable.ReadString(2295) : Return StringTable.ReadString(2698)
            Case StringTable.ReadString(2948), StringTable.ReadString(2312), StringTable.ReadString(2967) : Return StringTable.ReadString(2715)
            Case StringTable.ReadString(2319) : Return StringTable.ReadString(2730)
            Case StringTable.ReadString(2332), StringTable.ReadString(2982), StringTable.ReadString(2991) : Return StringTable.ReadString(2739)
            Case StringTable.ReadString(2339), StringTable.ReadString(2354) : Return StringTable.ReadString(2754)
            Case StringTable.ReadString(2410) : Return StringTable.ReadString(2786)
            Case StringTable.ReadString(3006), StringTable.ReadString(2401) : Return StringTable.ReadString(2799)
            Case StringTable.ReadString(2421) : Return StringTable.ReadString(2812)
            Case StringTable.ReadString(2430) : Return StringTable.ReadString(2821)
            Case StringTable.ReadString(2439), StringTable.ReadString(2607) : Return StringTable.ReadString(2830)
            Case StringTable.ReadString(2564), StringTable.ReadString(2577), StringTable.ReadString(3019), StringTable.ReadString(3036), StringTable.ReadString(3045), StringTable.ReadString(3066) : Return StringTable.ReadString(2856)
            Case StringTable.ReadString(3083), StringTable.ReadString(3092) : Return StringTable.ReadString(2137)
            Case Else : Return rawTrim
        End Select
    End Function

    Private Function TranslateToPostgreSql(ByVal key As String, ByVal rawTrim As String) As String
        Select Case key
            Case StringTable.ReadString(3120), StringTable.ReadString(2201) : Return StringTable.ReadString(2137)
            Case StringTable.ReadString(3155), StringTable.ReadString(2233) : Return StringTable.ReadString(2150)
            Case StringTable.ReadString(2253), StringTable.ReadString(2939), StringTable.ReadString(3174), StringTable.ReadString(2273) : Return StringTable.ReadString(2670)
            Case StringTable.ReadString(2295), StringTable.ReadString(3185) : Return StringTable.ReadString(2698)
            Case StringTable.ReadString(2967), StringTable.ReadString(2312), StringTable.ReadString(3194), StringTable.ReadString(3203) : Return StringTable.ReadString(2715)
            Case StringTable.ReadString(2319), StringTable.ReadString(3216), StringTable.ReadString(3225) : Return StringTable.ReadString(2730)
            Case StringTable.ReadString(2991), StringTable.ReadString(2982) : Return StringTable.ReadString(2739)
            Case StringTable.ReadString(2354), StringTable.ReadString(2339) : Return StringTable.ReadString(2754)
            Case StringTable.ReadString(2369) : Return StringTable.ReadString(2769)
            Case StringTable.ReadString(2401), StringTable.ReadString(3244) : Return StringTable.ReadString(2786)
            Case StringTable.ReadString(3257), StringTable.ReadString(3290) : Return StringTable.ReadString(2799)
            Case StringTable.ReadString(2421) : Return StringTable.ReadString(2812)
            Case StringTable.ReadString(3303), StringTable.ReadString(3348), StringTable.ReadString(2430) : Return StringTable.ReadString(2821)
            Case StringTable.ReadString(3387), StringTable.ReadString(3442), StringTable.ReadString(2607) : Return StringTable.ReadString(2830)
            Case StringTable.ReadString(3491) : Return StringTable.ReadString(2847)
            Case StringTable.ReadString(3500) : Return StringTable.ReadString(2856)
            Case Else : Return rawTrim
        End Select
    End Function

    ''' <summary>
    ''' Checks run in order and the first fragment found wins. A name containing several fragments
    ''' maps according to the earliest check, so reordering these lines changes the results.
    ''' </summary>
    Private Function TranslateToSqlite(ByVal rawLower As String, ByVal rawTrim As String) As String
        If rawLower.Contains(StringTable.ReadString(2982)) Then Return StringTable.ReadString(2739)
        ' This fragment is skipped when the text also contains the one tested next. Those names
        ' fall through to the following line and get a different result.
        If rawLower.Contains(StringTable.ReadString(2421)) AndAlso Not rawLower.Contains(StringTable.ReadString(2430)) Then Return StringTable.ReadString(2812)
        If rawLower.Contains(StringTable.ReadString(2430)) Then Return StringTable.ReadString(2830)
        If rawLower.Contains(StringTable.ReadString(2312)) Then Return StringTable.ReadString(2715)
        If rawLower.Contains(StringTable.ReadString(2233)) OrElse rawLower.Contains(StringTable.ReadString(3511)) OrElse rawLower.Contains(StringTable.ReadString(2253)) Then Return StringTable.ReadString(2137)
        If rawLower.Contains(StringTable.ReadString(3036)) OrElse rawLower.Length = 0 Then Return StringTable.ReadString(2856)
        If rawLower.Contains(StringTable.ReadString(2401)) OrElse rawLower.Contains(StringTable.ReadString(3520)) OrElse rawLower.Contains(StringTable.ReadString(3529)) Then Return StringTable.ReadString(2799)
        If rawLower.Contains(StringTable.ReadString(3538)) OrElse rawLower.Contains(StringTable.ReadString(3545)) OrElse rawLower.Contains(StringTable.ReadString(2369)) Then Return StringTable.ReadString(2754)
        Return rawTrim
    End Function

    Private Function TranslateToOdbc(ByVal rawLower As String, ByVal rawTrim As String) As String
        If rawLower.Contains(StringTable.ReadString(2233)) OrElse rawLower.Contains(StringTable.ReadString(2253)) OrElse rawLower.Contains(StringTable.ReadString(3511)) Then Return StringTable.ReadString(2137)
        If rawLower.Contains(StringTable.ReadString(2982)) OrElse rawLower = StringTable.ReadString(2332) Then Return StringTable.ReadString(2739)
        If rawLower.Contains(StringTable.ReadString(2319)) Then Return StringTable.ReadString(2730)
        If rawLower.Contains(StringTable.ReadString(2295)) Then Return StringTable.ReadString(2698)
        If rawLower.Contains(StringTable.ReadString(2312)) Then Return StringTable.ReadString(2715)
        If rawLower.Contains(StringTable.ReadString(2339)) OrElse rawLower.Contains(StringTable.ReadString(2354)) OrElse rawLower.Contains(StringTable.ReadString(2369)) Then Return StringTable.ReadString(2754)
        If rawLower.Contains(StringTable.ReadString(3006)) OrElse rawLower.Contains(StringTable.ReadString(2410)) OrElse rawLower.Contains(StringTable.ReadString(2401)) Then Return StringTable.ReadString(2799)
        If rawLower.Contains(StringTable.ReadString(2607)) OrElse rawLower.Contains(StringTable.ReadString(2439)) Then Return StringTable.ReadString(2830)
        ' This runs only after every earlier fragment check has failed. The whole text must equal
        ' this entry exactly, so arguments in parentheses stop the match.
        If rawLower = StringTable.ReadString(2421) Then Return StringTable.ReadString(2812)
        If rawLower = StringTable.ReadString(2430) Then Return StringTable.ReadString(2821)
        If rawLower.Contains(StringTable.ReadString(2564)) OrElse rawLower.Contains(StringTable.ReadString(3036)) OrElse rawLower.Contains(StringTable.ReadString(2596)) Then Return StringTable.ReadString(2856)
        If rawLower.Contains(StringTable.ReadString(3552)) OrElse rawLower.Contains(StringTable.ReadString(3491)) Then Return StringTable.ReadString(2847)
        Return rawTrim
    End Function
End Module
