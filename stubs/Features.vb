' Stand-in for the host's web mail feature library (MEWebMail.Features): sites, skins and
' languages. A site is a host name; its settings are the registry key
' SOFTWARE\CylaTia\CylaTia\Services\WebMail\Sites\<host name>.
Imports System.Globalization
Imports CylaTia.Administration

Namespace MEWebMail

    Public Class Features
        ''' <summary>Whether the mailbox may use the service: its "Service-<name>" option (mailbox, postoffice, then global) when set, else bDefault.</summary>
        Public Shared Function HasAccessToService(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal sService As String, _
            ByVal bDefault As Boolean) As Boolean
            Dim sValue As String = CylaTia.Administration.Options.GetOptionString("Service-" & sService, sPostoffice, sMailbox, "")
            Return If(String.IsNullOrEmpty(sValue), bDefault, sValue <> "0")
        End Function


        Private Const SitesKey As String = "SOFTWARE\CylaTia\CylaTia\Services\WebMail\Sites\"

        Private Shared Function SiteValue(ByVal sSite As String, ByVal sName As String) As String
            Return RegistryAccess.GetRegistryString(SitesKey & sSite, sName, "", "")
        End Function

        Public Shared Function GetSitePostoffice(ByVal sSite As String) As String
            Return SiteValue(sSite, "Postoffice")
        End Function

        Public Function GetSiteSkinName(ByVal sSite As String, ByVal sBaseName As String) As String
            Return SiteValue(sSite, sBaseName & " Skin")
        End Function

        Public Function GetSiteLanguage(ByVal sSite As String) As String
            Return SiteValue(sSite, "Language")
        End Function

        Public Function GetSiteBaseName(ByVal sSite As String, ByVal sDefault As Object) As String
            Dim sBaseName As String = SiteValue(sSite, "Base Name")
            Return If(String.IsNullOrEmpty(sBaseName), CStr(sDefault), sBaseName)
        End Function

        Public Shared Function GetDefaultBaseName(ByVal oRequest As HttpRequest) As String
            Return "Mondo"
        End Function

        Public Shared Function GetSkinCSSFileName() As String
            Return "skin.css"
        End Function

        ''' <summary>The skin folders under the given path that hold a skin stylesheet, tab-separated.</summary>
        Public Function AvailableSkins(ByVal sPostoffice As String, ByVal sSkinsPath As String, ByVal bIncludeHidden As Boolean) As String
            If Not IO.Directory.Exists(sSkinsPath) Then Return ""
            Dim aSkins As New List(Of String)
            For Each sDir As String In IO.Directory.GetDirectories(sSkinsPath)
                If File.Exists(Path.Combine(sDir, GetSkinCSSFileName())) Then aSkins.Add(Path.GetFileName(sDir))
            Next
            aSkins.Sort()
            Return String.Join(vbTab, aSkins)
        End Function

        ''' <summary>
        ''' The languages with a token file (Webmail-&lt;base&gt;.net-tokens-&lt;lang&gt;.map) in the
        ''' application directory, code to name; Nothing when there is none.
        ''' </summary>
        Public Shared Function GetAvailableLangData(ByVal sLangPath As String, ByVal sBaseName As String) As SortedList
            Dim sAppDir As String = modLibrary.GetApplicationDirectory
            If String.IsNullOrEmpty(sAppDir) OrElse Not IO.Directory.Exists(sAppDir) Then Return Nothing
            Dim sPrefix As String = "Webmail-" & sBaseName & ".net-tokens-"
            Dim oLanguages As New SortedList
            For Each sFile As String In IO.Directory.GetFiles(sAppDir, sPrefix & "*.map")
                Dim sCode As String = Path.GetFileNameWithoutExtension(sFile).Substring(sPrefix.Length).ToLower()
                Dim sName As String = sCode
                Try
                    sName = CultureInfo.GetCultureInfo(sCode).EnglishName
                Catch ex As CultureNotFoundException
                End Try
                oLanguages(sCode) = sName
            Next
            If oLanguages.Count = 0 Then Return Nothing
            Return oLanguages
        End Function

        Public Shared Function AvailableLanguages(ByVal sSite As String, ByVal sLangPath As String) As String
            Dim oLanguages As SortedList = GetAvailableLangData(sLangPath, "Mondo")
            If oLanguages Is Nothing Then Return ""
            Dim sOptions As String = ""
            For Each oEntry As DictionaryEntry In oLanguages
                sOptions &= "<option value=""" & HttpUtility.HtmlAttributeEncode(CStr(oEntry.Key)) & """>" & _
                    HttpUtility.HtmlEncode(CStr(oEntry.Value)) & "</option>"
            Next
            Return sOptions
        End Function

        ''' <summary>
        ''' 1 when the postoffice is in the store and the name (a service or a mailbox) is not listed
        ''' as disabled under SOFTWARE\CylaTia\CylaTia\Services\WebMail\Disabled\&lt;postoffice&gt;; else 0.
        ''' </summary>
        Public Function GetServiceStatus(ByVal sPostoffice As String, ByVal sName As String) As Long
            If String.IsNullOrEmpty(sPostoffice) OrElse Not IO.Directory.Exists(CylaTia.HostStandIn.HostStore.PostofficeRoot(sPostoffice)) Then Return 0
            Return If(RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WebMail\Disabled\" & sPostoffice, sName, 0, "") = 1, 0, 1)
        End Function

    End Class

End Namespace
