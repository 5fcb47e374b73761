' Stand-in for the host library MEWebMail: the members the web client calls.
' A member whose job is not finished yet throws NotImplementedException.
Imports CylaTia.HostStandIn

Namespace MEWebMail
    Partial Public Class Features
        ''' <summary>The language's name from the language list, else the code itself.</summary>
        Public Shared Function GetLangFullName(ByVal oLanguages As SortedList, ByVal sLanguage As String) As String
            If oLanguages IsNot Nothing AndAlso sLanguage IsNot Nothing AndAlso oLanguages.ContainsKey(sLanguage) Then Return CStr(oLanguages(sLanguage))
            Return sLanguage
        End Function
        Public Shared Function HasAccessToService(ByVal a0 As String, ByVal a1 As String, ByVal a2 As String, ByVal a3 As Boolean) As Boolean
            Throw New NotImplementedException("Features.HasAccessToService")
        End Function
    End Class

End Namespace
