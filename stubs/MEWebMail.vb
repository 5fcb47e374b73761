' Stand-in for the host library MEWebMail: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace MEWebMail
    Partial Public Class Features
        ''' <summary>The language's name from the language list, else the code itself.</summary>
        Public Shared Function GetLangFullName(ByVal oLanguages As SortedList, ByVal sLanguage As String) As String
            If oLanguages IsNot Nothing AndAlso sLanguage IsNot Nothing AndAlso oLanguages.ContainsKey(sLanguage) Then Return CStr(oLanguages(sLanguage))
            Return sLanguage
        End Function
    End Class

End Namespace
