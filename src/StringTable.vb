''' <summary>
''' Stand-in for the program's hidden string table. The real texts are not part of this source;
''' ReadString(N) gives the token "str" followed by N (e.g. "str12775") and nothing else.
''' </summary>
Friend NotInheritable Class StringTable

    Private Sub New()
    End Sub

    Public Shared Function ReadString(id As Integer) As String
        Return "str" & id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
