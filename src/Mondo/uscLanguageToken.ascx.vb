Namespace Mondo
    ''' <summary>Gives a page the texts of the language tokens in the session's language.</summary>
    Public Class uscLanguageToken
        Inherits System.Web.UI.UserControl

        Private mTokens As LanguageTokens

        Public Function GetText(ByVal sToken As String, Optional ByVal bShowToken As Boolean = True) As String
            If mTokens Is Nothing Then
                mTokens = New LanguageTokens("Webmail", CStr(Session("lang")), True)
                mTokens.LanguageManager = Application("LanguageManager")
            End If
            Return mTokens.GetTokenValue(sToken, bShowToken)
        End Function
    End Class
End Namespace
