''' <summary>
''' The texts of the [ME_TXT-...] tokens in one language. LanguageManager holds every loaded
''' token file: language, then application ("Webmail"), then token to text.
''' </summary>
Public Class LanguageTokens

    ''' <summary>
    ''' Public and not set by the constructor, so the caller must assign it before calling
    ''' GetTokenValue. While it is Nothing every lookup misses, and GetTokenValue then returns the
    ''' token itself or "" depending on bShowToken.
    ''' </summary>
    Public LanguageManager As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))
    Private ReadOnly mApplication As String
    Private ReadOnly mLanguage As String
    Private ReadOnly mFallbackToEnglish As Boolean

    Public Sub New(ByVal sApplication As String, ByVal sLanguage As String, Optional ByVal bFallbackToEnglish As Boolean = True)
        mApplication = sApplication
        ' A null or empty language becomes "en", so the instance always has a key to look up and
        ' falls back to the English texts.
        mLanguage = If(String.IsNullOrEmpty(sLanguage), "en", sLanguage)
        mFallbackToEnglish = bFallbackToEnglish
    End Sub

    ''' <summary>
    ''' Walks language, then application, then token with TryGetValue and returns Nothing on the
    ''' first level that misses or when the manager itself is Nothing. A token found with an empty
    ''' text comes back as "", which callers treat as found and do not fall back from.
    ''' </summary>
    Private Shared Function Lookup(ByVal oManager As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))),
                                   ByVal sLanguage As String, ByVal sApplication As String, ByVal sToken As String) As String
        Dim oApplications As Dictionary(Of String, Dictionary(Of String, String)) = Nothing
        Dim oTokens As Dictionary(Of String, String) = Nothing
        Dim sText As String = Nothing
        If oManager IsNot Nothing AndAlso oManager.TryGetValue(sLanguage, oApplications) AndAlso
            oApplications.TryGetValue(sApplication, oTokens) AndAlso oTokens.TryGetValue(sToken, sText) Then
            Return sText
        End If
        Return Nothing
    End Function

    ''' <summary>The token's text; a token with no text gives the token itself when bShowToken is set, else "".</summary>
    Public Function GetTokenValue(ByVal sToken As String, Optional ByVal bShowToken As Boolean = False) As String
        Dim sText As String = Lookup(LanguageManager, mLanguage, mApplication, sToken)
        ' The English lookup runs only after a miss. For an instance whose language is already
        ' "en" it repeats the same lookup and misses again.
        If sText Is Nothing AndAlso mFallbackToEnglish Then sText = Lookup(LanguageManager, "en", mApplication, sToken)
        ' Example: "[ME_TXT-X]" missing from both the chosen language and English gives
        ' "[ME_TXT-X]" when bShowToken is True, and "" when it is False.
        If sText Is Nothing Then sText = If(bShowToken, sToken, "")
        Return sText
    End Function

    ''' <summary>
    ''' The language's tokens as a JSON object; sTokens, a comma-separated list, limits it to those
    ''' tokens. Missing texts come from English when bFallbackToEnglish is set.
    ''' </summary>
    Public Shared Function SerialiseLanguage(ByVal sLanguage As String, ByVal oManager As Object, ByVal sTokens As String, ByVal bFallbackToEnglish As Boolean) As String
        ' The manager is passed as Object and cast here. A Nothing manager leaves oLanguages
        ' Nothing, so the result is "{}". An object of any other type makes CType throw
        ' InvalidCastException.
        Dim oLanguages As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))) = CType(oManager, Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))))
        If String.IsNullOrEmpty(sLanguage) Then sLanguage = "en"
        Dim oResult As New Dictionary(Of String, String)
        ' English is merged first and the requested language second, so the requested language's
        ' texts overwrite English ones with the same key. Tokens of every application under a
        ' language are flattened into one map. oResult uses the default case-sensitive comparer,
        ' so keys that differ only in case stay separate.
        For Each sSource As String In If(bFallbackToEnglish, New String() {"en", sLanguage}, New String() {sLanguage})
            Dim oApplications As Dictionary(Of String, Dictionary(Of String, String)) = Nothing
            If oLanguages IsNot Nothing AndAlso oLanguages.TryGetValue(sSource, oApplications) Then
                For Each oTokens As Dictionary(Of String, String) In oApplications.Values
                    For Each oToken As KeyValuePair(Of String, String) In oTokens
                        oResult(oToken.Key) = oToken.Value
                    Next
                Next
            End If
        Next
        If Not String.IsNullOrEmpty(sTokens) Then
            Dim oWanted As New HashSet(Of String)
            ' Each name is trimmed, so "a, b" wants "a" and "b". An empty piece such as the one in
            ' "a,,b" adds "", which matches no token. Matching against the merged keys is
            ' case-sensitive.
            For Each sToken As String In sTokens.Split(","c)
                oWanted.Add(sToken.Trim())
            Next
            Dim oFiltered As New Dictionary(Of String, String)
            For Each oToken As KeyValuePair(Of String, String) In oResult
                If oWanted.Contains(oToken.Key) Then oFiltered(oToken.Key) = oToken.Value
            Next
            oResult = oFiltered
        End If
        ' Json.NET writes the dictionary as a flat JSON object of token to text, for example
        ' {"[ME_TXT-Yes]":"Yes"}. An empty map, or a filter that matched nothing, gives "{}".
        Return Newtonsoft.Json.JsonConvert.SerializeObject(oResult)
    End Function

End Class
