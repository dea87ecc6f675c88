''' <summary>
''' The program's UI text lookup. Every caller passes a key and the text to show when no
''' translation for the key is loaded; the project ships no language data, so the fallback
''' text is what shows.
''' </summary>
Friend Module Localizer

    Private ReadOnly _texts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The language chosen last by SetCulture or SetLanguage; Nothing before either runs.
    ''' </summary>
    Public ReadOnly Property CultureName As String
        Get
            Return _cultureName
        End Get
    End Property
    Private _cultureName As String

    Public Sub SetCulture(cultureName As String)
        _cultureName = cultureName
    End Sub

    Public Sub SetLanguage(languageName As String)
        SetCulture(languageName)
    End Sub

    Public Function Translate(key As String, fallback As String) As String
        Dim text As String = Nothing
        If key IsNot Nothing AndAlso _texts.TryGetValue(key, text) Then Return text
        Return fallback
    End Function

    Public Function GetString(key As String, fallback As String) As String
        Return Translate(key, fallback)
    End Function

    Public Function GetMessage(key As String, fallback As String) As String
        Return Translate(key, fallback)
    End Function

    Public Function GetText(key As String, fallback As String) As String
        Return Translate(key, fallback)
    End Function

    Public Function [Get](key As String, fallback As String) As String
        Return Translate(key, fallback)
    End Function

End Module
