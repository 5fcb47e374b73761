Namespace Mondo
    ''' <summary>The session language's tokens as a script object, for a page's scripts.</summary>
    Public Class ScriptTranslationsArray
        Inherits System.Web.UI.UserControl

        Public Function GetTranslations() As String
            Return LanguageTokens.SerialiseLanguage(CStr(Session("lang")), Application("LanguageManager"), "", True)
        End Function
    End Class
End Namespace
