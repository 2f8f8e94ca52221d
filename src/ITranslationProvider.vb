''' <summary>
''' Contract for loading translated texts for one language, either by exact keys or by a wildcard
''' key filter, and for saving a single text.
''' </summary>
Public Interface ITranslationProvider

    Function LoadTranslations(languageID As Integer, ParamArray keys As String()) As IDictionary(Of String, String)
    Function LoadTranslationsByFilter(languageID As Integer, keyFilter As String) As IDictionary(Of String, String)
    Sub UpdateTranslation(languageID As Integer, key As String, newValue As String)

End Interface
