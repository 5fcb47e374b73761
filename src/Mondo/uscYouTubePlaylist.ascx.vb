' Loads the language token set for the session's language when the control loads, so that markup
' can fetch localized text through GetText.
Imports System.Web.UI

Namespace Mondo

    Public Class uscYouTubePlaylist
        Inherits System.Web.UI.UserControl

        Public oLanguageTokens As LanguageTokens

        Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

            PageSetup()
        End Sub

        Private Sub PageSetup()
            Dim sLang As String = CStr(Session("lang"))
            ' A missing or empty session language falls back to "en".
            If IsNothing(sLang) Then
                sLang = "en"
            ElseIf (sLang.Length = 0) Then
                sLang = "en"
            End If

            oLanguageTokens = New LanguageTokens("Webmail", sLang, True)
            oLanguageTokens.LanguageManager = CType(Application("LanguageManager"), Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))))

        End Sub

        ''' <summary>
        ''' Relies on PageSetup having run during Load to create oLanguageTokens.
        ''' </summary>
        Public Function GetText(ByVal sToken As String) As String
            Return oLanguageTokens.GetTokenValue(sToken, True)
        End Function


    End Class

End Namespace
