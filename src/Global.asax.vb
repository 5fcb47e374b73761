Imports System.Configuration
Imports System.IO
Imports System.Web.Configuration

''' <summary>Sets the application values the pages read, from Web.config and the token files.</summary>
Public Class GlobalApplication
    Inherits HttpApplication

    Private Shared ReadOnly ConfiguredValues As String() = {"MessagePollFrequency", "MarkAsReadDelay", "SelectNextMessage", "AppointmentReminderPollFrequency",
                                                            "MessagePreview", "AutoSaveFrequency", "Editor_RTLSupport", "Editor_PasteWebKitStyles"}

    Private Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        For Each sName As String In ConfiguredValues
            Application(sName) = ConfigurationManager.AppSettings(sName)
        Next
        Application("MEWebPath") = HttpRuntime.AppDomainAppVirtualPath.TrimEnd("/"c)
        Application("SessionCookieName") = CType(WebConfigurationManager.GetSection("system.web/sessionState"), SessionStateSection).CookieName
        Application("LanguageManager") = LoadLanguageManager(RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", ""))
    End Sub

    ''' <summary>
    ''' Every answer names the charset of Web.config's globalization responseEncoding; Mono leaves
    ''' it out of the Content-Type header unless it is set.
    ''' </summary>
    Private Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        Response.Charset = Response.ContentEncoding.WebName
    End Sub

    ''' <summary>
    ''' Reads every Webmail-Mondo.net-tokens-&lt;lang&gt;.map in the folder: one "[ME_TXT-...]=text"
    ''' a line, blank lines and lines starting with # left out.
    ''' </summary>
    Private Shared Function LoadLanguageManager(ByVal sFolder As String) As Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))
        Const Prefix As String = "Webmail-Mondo.net-tokens-"
        Dim oManager As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
        If Not Directory.Exists(sFolder) Then Return oManager
        For Each sFile As String In Directory.GetFiles(sFolder, Prefix & "*.map")
            Dim oTokens As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each sLine As String In File.ReadAllLines(sFile, System.Text.Encoding.UTF8)
                Dim iPos As Integer = sLine.IndexOf("]=")
                If iPos > 0 AndAlso Not sLine.StartsWith("#") Then oTokens(sLine.Substring(0, iPos + 1).Trim()) = sLine.Substring(iPos + 2)
            Next
            Dim sLanguage As String = Path.GetFileNameWithoutExtension(sFile).Substring(Prefix.Length)
            oManager(sLanguage) = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase) From {{"Webmail", oTokens}}
        Next
        Return oManager
    End Function

End Class
