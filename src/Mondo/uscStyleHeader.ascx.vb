' Builds the stylesheet header for the webmail pages and answers skin and personalisation queries
' used by page markup. On load it resolves a skin folder and writes a skin link plus an optional
' theme link into the header literal. The skin folder comes from the session's skin URL, else the
' per-host skin setting if its CSS file exists, else the system default. The version read from the
' registry is cached once for all instances and appended as a query string to each stylesheet URL.
' The other functions read per-mailbox options, keyed by account and user name from the session,
' to produce watermark, opacity and colour values.
Imports System.Web
Imports System.Web.UI
Imports MEWebMail

Namespace Mondo
    Public Class uscStyleHeader
        Inherits System.Web.UI.UserControl

        Protected WithEvents ltHeader As Global.System.Web.UI.WebControls.Literal

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        'NOTE: The following placeholder declaration is required by the Web Form Designer.
        'Do not delete or move it.
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
            'This method call is required by the Web Form Designer
            InitializeComponent()
        End Sub

#End Region

        ''' <summary>
        ''' Maps a scheme name to a SortedList of colour key to CSS colour; it starts empty and is
        ''' filled on the first GetSchemeColour call for this instance.
        ''' </summary>
        Private ColourSchemes As New SortedList

        ''' <summary>
        ''' Per-instance cache of the resolved skin name; because the test is IsNullOrEmpty, an
        ''' empty result (skin not found) is resolved again on the next call.
        ''' </summary>
        Private m_SkinName As String = Nothing
        Public CacheTimeOut As Integer = 0

        ''' <summary>
        ''' Shared across every request in the application, so once a non-empty version is found the
        ''' registry is not read again.
        ''' </summary>
        Private Shared m_ScriptVersion As String = ""

        ''' <summary>
        ''' Tries the main version value, then the registration value; if both are empty the cache
        ''' stays empty and the next call reads the registry again. A changed version gives every
        ''' stylesheet a new URL, so browsers fetch the files again.
        ''' </summary>
        Public Shared Function GetScriptVersion() As String
            If String.IsNullOrEmpty(m_ScriptVersion) Then

                Dim sVersion As String = Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Version", "", "")
                If String.IsNullOrEmpty(sVersion) Then
                    sVersion = Administration.RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia\Registration", "Product Version String", "", "")
                End If
                m_ScriptVersion = sVersion
            End If
            Return m_ScriptVersion
        End Function

        ''' <summary>
        ''' Looks up the skin configured for the current host name; bCheckExists only matters on the
        ''' first successful resolution, since a cached non-empty name is returned without checking
        ''' again.
        ''' </summary>
        Public Function GetSiteSkinName(Optional bCheckExists As Boolean = True) As String

            If String.IsNullOrEmpty(m_SkinName) Then
                Dim oFeatures As New MEWebMail.Features
                If Err.Number <> 0 Then
                    ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
                End If

                m_SkinName = oFeatures.GetSiteSkinName(GetSiteName, "Mondo")
                If bCheckExists Then
                    ' Blanking a skin whose CSS file is missing lets GetHeaderStyleBlock fall back
                    ' to the system default skin.
                    If Not SkinExists(m_SkinName, "Mondo") Then
                        m_SkinName = ""
                    End If
                End If
                oFeatures = Nothing
            End If
            Return m_SkinName

        End Function

        ''' <summary>
        ''' Checks for the skin's CSS file on disk; for example, virtual directory "/webmail", base
        ''' "Mondo" and skin "Pacific" give "/webmail/Mondo/skins/Pacific/" plus the CSS file name,
        ''' mapped to a physical path.
        ''' </summary>
        Public Function SkinExists(SkinName As String, Optional BaseName As String = "Mondo") As Boolean
            Dim WebPath As New CylaTia.Clients.WebMail.Mondo.WebPath
            Dim SkinPath As String
            Dim WebMailVDir As String = WebPath.GetVirtualDirectoryName(Request, BaseName, Application("MEWebPath"))
            SkinPath = WebMailVDir & "/" & BaseName & "/skins/" & SkinName & "/"
            Return System.IO.File.Exists(Server.MapPath(SkinPath & MEWebMail.Features.GetSkinCSSFileName()))
        End Function

        ''' <summary>
        ''' Writes a complete standalone error page in place of the normal output and ends the
        ''' response, so the caller's code does not carry on after this call.
        ''' </summary>
        Public Sub ReportApplicationError(ByVal ApplicationName As String, ByVal ModuleName As String, ByVal ErrorNumber As String, ByVal ErrorDescription As String)
            Response.Write("<HTML><head><META name=""ROBOTS"" content=""NOINDEX,NOFOLLOW"">")
            Response.Write("<META HTTP-EQUIV=""content-type"" CONTENT=""text/html;charset=iso-8859-1"">")
            Response.Write("<title>System Error</title>")
            Response.Write("</head>")
            Response.Write("<BODY BGCOLOR=""#DFDFDF"">")

            Response.Write("<H1>" & ApplicationName & " - System Error</H1><BR>")
            Response.Write("<BR>This service is currently experiencing difficulties.<BR><BR>Our apologies for any inconvenience.<BR><BR>")
            Response.Write("<BR>The following error needs to be rectified:<BR><BR>")
            Response.Write(ApplicationName & " - " & ModuleName & " Error (" & ErrorNumber & ") " & ErrorDescription & ".<BR>")
            Response.Write("To resolve this problem please refer to the <a href=""https://www.kb-portal.example/kb/results.asp?SearchType=Term&search_string=" & Err.Number & """>CylaTia Knowledge Base</a>.")

            Response.Write("</BODY></HTML>")
            Response.End()
        End Sub

        ''' <summary>
        ''' Returns the Host header without its port, e.g. "mail.example.com:8080" gives
        ''' "mail.example.com".
        ''' </summary>
        Public Function GetSiteName() As String
            Dim strServerValue As String = Request.ServerVariables("HTTP_HOST")
            If Not strServerValue.Contains(":") Then
                Return strServerValue
            Else
                Dim astrValues() = strServerValue.Split(New Char() {":"c})
                If astrValues.Length > 0 Then
                    Return astrValues(0)
                Else
                    Return strServerValue
                End If
            End If
        End Function

        Public Function GetSiteLangName() As String
            Dim oFeatures As New MEWebMail.Features
            ' The handler is armed only after Features is constructed; on a failed language lookup
            ' the error page is written and the function result stays Nothing.
            On Error GoTo ErrHandler
            Dim sLangName = oFeatures.GetSiteLanguage(GetSiteName())
            oFeatures = Nothing
            GetSiteLangName = sLangName
            Exit Function
ErrHandler:
            ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
            Err.Clear()
            oFeatures = Nothing
        End Function

        Public Function GetSiteBaseName() As String

            Dim oFeatures As New MEWebMail.Features
            On Error GoTo ErrHandler
            ' The default base name derived from the request is passed as the fallback when the
            ' host has no base name of its own.
            Dim sBaseName As String = oFeatures.GetSiteBaseName(GetSiteName(), MEWebMail.Features.GetDefaultBaseName(Request))
            oFeatures = Nothing
            GetSiteBaseName = sBaseName
            Exit Function
ErrHandler:
            ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", Err.Number, Err.Description)
            Err.Clear()
            oFeatures = Nothing
        End Function

        ''' <summary>
        ''' Shared so it works without a page. Reads the global option
        ''' "WebMail-&lt;BaseName&gt;-DefaultSkin"; if empty, product versions 8, 9 and 10 map to
        ''' fixed skins, other versions use "Oceano" when licence 13100 is granted, and otherwise
        ''' the base name itself, e.g. version 11 with no licence gives "Mondo".
        ''' </summary>
        Public Shared Function GetSystemDefaultSkin(Optional BaseName As String = "Mondo") As String
            Dim CompareSkin As String = ""

            Dim OptionKey As String = "WebMail-" & BaseName & "-DefaultSkin"
            Dim objSysOption As CylaTia.Administration.SystemOption = Nothing
            CompareSkin = CylaTia.Administration.SystemOption.GetSystemOption(0, "GLOBAL", OptionKey, "", "", objSysOption)

            If String.IsNullOrEmpty(CompareSkin) Then

                ' Pick the default skin for the installed product version.
                Dim iProductVersion As Long = CylaTia.Administration.modConfig.GetProductVersion("")
                If iProductVersion = 8 Then
                    CompareSkin = "Pacific"
                ElseIf iProductVersion = 9 Then
                    CompareSkin = "Artic"
                ElseIf iProductVersion = 10 Then
                    CompareSkin = "Default"
                ElseIf (CylaTia.Administration.Licensing.GrantedLicense(13100) = 1) Then
                    CompareSkin = "Oceano"
                End If

                If String.IsNullOrEmpty(CompareSkin) Then
                    CompareSkin = BaseName
                End If
            End If

            Return CompareSkin

        End Function

        ''' <summary>
        ''' The href is inserted into the attribute as given.
        ''' </summary>
        Public Function GetStyleHeaderElement(ByVal sHref As String) As String
            Return "<link rel=""stylesheet"" type=""text/css"" href=""" & sHref & """>"
        End Function

        ''' <summary>
        ''' The session's "skin" value, when present, is used as the skin folder URL ending in "/",
        ''' since the CSS file name and "Themes" are appended straight to it; this method reads that
        ''' value but never sets it.
        ''' </summary>
        Public Function GetHeaderStyleBlock(oContext As HttpContext) As String
            Dim sStyleUrls As String
            Dim sMailBox As String
            Dim sMailAddress As String
            Dim sStyleHref As String
            Dim sThemeHref As String

            ' Despite its name this holds the version string used for the "?v=" query.
            Dim sRelWebPath As String = GetScriptVersion()

            Dim WebMailVDir As String = ""

            WebMailVDir = WebPath.GetVirtualDirectoryName(oContext.Request, "Mondo", oContext.Application("MEWebPath"))

            sStyleUrls = ""

            sStyleHref = ""
            If Not oContext.Session("skin") Is Nothing Then
                sStyleHref = CStr(oContext.Session("skin"))
                sStyleUrls = sStyleUrls & "<link rel=""stylesheet"" type=""text/css"" href=""" & sStyleHref & Features.GetSkinCSSFileName & "?v=" & sRelWebPath & """>"
            Else
                Dim WebPath As New CylaTia.Clients.WebMail.Mondo.WebPath

                ' Fetch the name of the selected skin.
                Dim CompareSkin As String = GetSiteSkinName()
                If String.IsNullOrEmpty(CompareSkin) Then
                    CompareSkin = GetSystemDefaultSkin("Mondo")
                End If
                ' For example "/webmail" and skin "Pacific" give "/webmail/Mondo/skins/Pacific/",
                ' which the theme path below also builds on.
                sStyleHref = WebMailVDir & "/Mondo/skins/" & CompareSkin & "/"
                sStyleUrls = sStyleUrls & "<link rel=""stylesheet"" type=""text/css"" href=""" & sStyleHref & Features.GetSkinCSSFileName & "?v=" & GetScriptVersion() & """ > "
            End If

            sThemeHref = ""
            sMailBox = CStr(oContext.Session("AUTH_USERNAME"))
            sMailAddress = CStr(oContext.Session("AUTH_ACCOUNT"))

            ' Fetch personalised theme (if exists).
            If oContext.Session("theme") Is Nothing Then

                ' No user theme is configured, check the mailbox theme option.
                Dim sThemePath As String = Server.MapPath(sStyleHref & "Themes")
                ' A theme link is only built when the skin has a Themes folder; otherwise
                ' sThemeHref stays empty and the check at the end adds nothing.
                If System.IO.Directory.Exists(sThemePath) Then

                    Dim sThemeName As String = "Default"
                    If Not String.IsNullOrEmpty(sMailBox) Then
                        ' The mailbox option defaults to "Default"; storing it in the session lets
                        ' later loads skip both the option lookup and the folder check.
                        sThemeName = CylaTia.Administration.Options.GetMailboxOption(sMailAddress, sMailBox, "Theme", "Default", False)
                        oContext.Session("theme") = sThemeName
                    Else
                        ' Anonymous visitors get "Default" without caching it, so the folder check
                        ' repeats on each load.
                        sThemeName = "Default"
                    End If

                    ' Build the default style sheet path.
                    sThemeHref = sStyleHref & "Themes/" & sThemeName & "/Theme.css?v=" & GetScriptVersion()

                End If

            Else

                ' The user theme has already been configured. Build the customised style sheet path.
                sThemeHref = CStr(sStyleHref & "Themes/" & oContext.Session("theme") & "/Theme.css" & "?v=" & GetScriptVersion())

            End If

            If Not String.IsNullOrEmpty(sThemeHref) Then
                sStyleUrls = sStyleUrls & GetStyleHeaderElement(sThemeHref)
            End If

            Return sStyleUrls

        End Function

        Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

            ' Runs on each load, so the header reflects the current session's skin and theme.
            ltHeader.Text = GetHeaderStyleBlock(Context)

        End Sub

        Public Function IsLoggedIn() As Boolean

            Dim sEmailAddress As String = CStr(Session("AUTH_ACCOUNT"))
            Dim sUserName As String = CStr(Session("AUTH_USERNAME"))
            ' Both the account and the user name must be non-empty to count as logged in.
            Return Not (String.IsNullOrEmpty(sEmailAddress) Or String.IsNullOrEmpty(sUserName))

        End Function

        Public Function PersonalisationEnabled() As Boolean
            Dim bPersonalise As Boolean = False
            If IsLoggedIn() Then
                ' Scope "2" with the key "<account>/<username>" addresses the current mailbox; any
                ' stored value other than "0" enables personalisation.
                bPersonalise = CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-PersonalisationEnabled", "0", "", Nothing) <> "0"
            End If
            Return bPersonalise
        End Function

        ' Skins are assumed to be transparency enabled by default.
        Public Function SkinIsPersonalisable() As Boolean
            Return True
        End Function

        Public Function InterfaceTransparencyConfigured() As Boolean

            Dim bConfigured As Boolean = False
            If IsLoggedIn() Then
                ' This is a string comparison, so any stored text other than exactly "1.0", even
                ' "1", counts as configured.
                bConfigured = CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-InterfaceOpacity", "1.0", "", Nothing) <> "1.0"
            End If
            Return bConfigured

        End Function

        ''' <summary>
        ''' Shared. Splits a "$FILEROOT" reference (any case) into folder and file name;
        ''' "$FILEROOT/photos/sea.jpg" gives "/photos" and "sea.jpg", and "$FILEROOT/sea.jpg" gives
        ''' "" and "sea.jpg" because the optional group does not match. On no match the ByRef
        ''' arguments are left unchanged and False is returned.
        ''' </summary>
        Public Shared Function GetWatermarkMyFilesPathAndName(WatermarkURL As String, ByRef Path As String, ByRef FileName As String) As Boolean

            Dim r As New System.Text.RegularExpressions.Regex("^\$FILEROOT([\\/].*)?[\\/]([^\\/]*)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Dim m As System.Text.RegularExpressions.Match = r.Match(WatermarkURL)
            Dim bIsMatch As Boolean = False

            If m.Success Then
                Path = m.Groups(1).ToString()
                FileName = m.Groups(2).ToString()
                bIsMatch = True
            End If
            Return bIsMatch

        End Function

        ''' <summary>
        ''' File-store references become a relative DownloadFile.aspx URL with encoded path and
        ''' name, relative URLs are prefixed with the session skin folder, and absolute URLs pass
        ''' through unchanged; an empty option matches neither test and stays empty.
        ''' </summary>
        Public Function GetBackgroundWatermarkURL() As String

            Dim sWatermarkURL As String = CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-WatermarkURL", "", "", Nothing)

            Dim sPath As String = ""
            Dim sFileName As String = ""

            If GetWatermarkMyFilesPathAndName(sWatermarkURL, sPath, sFileName) Then
                If sPath.Length > 0 Then
                    ' UrlEncode leaves apostrophes as they are, so they are replaced by "%27" to
                    ' keep them out of the URL placed in the style text.
                    sWatermarkURL = "../../lang/sys/Forms/FLS/DownloadFile.aspx?Path=" & Server.UrlEncode(sPath).Replace("'", "%27") & "&Filename=" & Server.UrlEncode(sFileName).Replace("'", "%27")
                Else
                    sWatermarkURL = "../../lang/sys/Forms/FLS/DownloadFile.aspx?Filename=" & Server.UrlEncode(sFileName).Replace("'", "%27")
                End If
            Else
                If WatermarkURLIsRelativeWithinSkin(sWatermarkURL) Then
                    sWatermarkURL = CStr(Session("skin") & sWatermarkURL.Replace("'", "%27"))
                End If
            End If

            Return Options.WriteSetting(Server, sWatermarkURL)

        End Function

        Public Function BackgroundWatermarkConfigured() As Boolean
            Dim bConfigured As Boolean = False
            If IsLoggedIn() Then
                Dim sWatermarkURL As String = CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-WatermarkURL", "", "", Nothing)
                bConfigured = sWatermarkURL <> ""
            End If
            Return bConfigured
        End Function

        Public Function WatermarkURLIsRelativeWithinSkin(URL As String) As Boolean
            ' NB. CURRENTLY URL IS RELATIVE FOR ALL SITUATIONS EXCEPT IS FULLY QUALIFIED
            Return Not String.IsNullOrEmpty(URL) And Not System.Text.RegularExpressions.Regex.IsMatch(URL, "^[A-Za-z]{1,6}://")
        End Function

        Public Function GetBackgroundWatermarkPosition() As String

            ' Falls back to "left bottom" when the mailbox has no position stored.
            Return Options.WriteSetting(Server, CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-WatermarkPosition", "left bottom", "", Nothing))

        End Function

        ''' <summary>
        ''' A stored opacity only applies when a watermark is configured; without one, or when not
        ''' logged in, "1.0" (fully opaque) is returned.
        ''' </summary>
        Public Function GetInterfaceOpacity() As String

            Dim sOpacity As String = "1.0"
            If BackgroundWatermarkConfigured() Then
                sOpacity = Options.WriteSetting(Server, CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-InterfaceOpacity", "1.0", "", Nothing))
            End If
            Return sOpacity
        End Function

        ''' <summary>
        ''' The background opacity is the complement of the interface opacity, parsed and written
        ''' with en-US formatting; "0.75" gives "0.25". Only a decimal point is allowed, so signs or
        ''' exponents fail to parse, and TryParse then leaves 0.
        ''' </summary>
        Public Function GetBackgroundOpacity() As String

            Dim sBackgroundOpacity As String = GetInterfaceOpacity()
            Dim dOpacity As Double = 0
            If Double.TryParse(sBackgroundOpacity, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.CreateSpecificCulture("en-US"), dOpacity) Then
                dOpacity = 1 - dOpacity
            End If
            Return dOpacity.ToString(System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))

        End Function

        ''' <summary>
        ''' Scales the background opacity to 0–100, so "0.25" gives "25"; a failed parse makes
        ''' TryParse set the value to 0, replacing the initial 1.
        ''' </summary>
        Public Function GetBackgroundOpacityIE() As String

            Dim sBackgroundOpacity As String = GetBackgroundOpacity()
            Dim dOpacity As Double = 1
            If Double.TryParse(sBackgroundOpacity, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.CreateSpecificCulture("en-US"), dOpacity) Then
                dOpacity = dOpacity * 100
            End If
            Return dOpacity.ToString(System.Globalization.CultureInfo.CreateSpecificCulture("en-US"))

        End Function

        ''' <summary>
        ''' Combines the watermark URL, position and tiling into one inline CSS string; the position
        ''' is read twice, once for the style and once for the cover test.
        ''' </summary>
        Public Function GetBackgroundStyle() As String

            Dim sStyle As String = "background:url(" & GetBackgroundWatermarkURL() & ") no-repeat;" & _
                                    "background-position:" & GetBackgroundWatermarkPosition() & ";" & _
                                    "background-repeat:" & GetBackgroundWatermarkRepeat() & ";"

            Dim bg_position As String = GetBackgroundWatermarkPosition().ToLower
            ' The lower-cased comparison matches "center center" in any case and adds
            ' background-size cover with vendor prefixes, so the image fills the area.
            If bg_position = "center center" Then
                sStyle &= "-webkit-background-size: cover;"
                sStyle &= "-moz-background-size: cover;"
                sStyle &= "-o-background-size: cover;"
                sStyle &= "background-size: cover;"
            End If

            Return sStyle

        End Function

        Public Function GetBackgroundWatermarkRepeat() As String

            ' Falls back to "no-repeat" when no tiling value is stored.
            Return Options.WriteSetting(Server, CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-WatermarkTiling", "no-repeat", "", Nothing))

        End Function

        ''' <summary>
        ''' Returns a colour for the mailbox's chosen scheme; an unknown scheme name falls back to
        ''' "Ink" and an unknown key gives "white", e.g. scheme "Meadow" with key "TitleText" gives
        ''' "#0d5f00".
        ''' </summary>
        Public Function GetSchemeColour(ColourKey As String) As String

            ' The Count test keeps the fill to one run per instance; a second run would throw,
            ' because SortedList.Add rejects duplicate keys.
            If ColourSchemes.Count = 0 Then
                PopulateColourSchemeDictionary()
            End If

            Dim sSchemeName As String = Options.WriteSetting(Server, CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-ColourScheme", "Ink", "", Nothing))

            ' Ensure scheme name is valid - use default if not included
            If (Not ColourSchemes.ContainsKey(sSchemeName)) Then
                sSchemeName = "Ink"
            End If

            ' After the fallback above the scheme name is always a key, so this cast finds a list.
            Dim ColourScheme As SortedList = CType(ColourSchemes(sSchemeName), SortedList)
            Dim sSchemeColour As String = "white"
            If ColourScheme.ContainsKey(ColourKey) Then
                sSchemeColour = CStr(ColourScheme(ColourKey))
            End If

            Return sSchemeColour

        End Function

        ''' <summary>
        ''' Adds four schemes, each with the same six keys, so a key found in one scheme is found in
        ''' all of them.
        ''' </summary>
        Private Sub PopulateColourSchemeDictionary()

            ' Ink
            Dim schJade As New SortedList
            schJade.Add("Background", "#f2f8fd")
            schJade.Add("TitleText", "#0199CC")
            schJade.Add("BrightHighlight", "#8DD5F2")
            schJade.Add("LightHighlight", "#CEE9FB")
            schJade.Add("FrameBorder", "#0199CC")
            schJade.Add("FrameTitleBackground", "#CEE9FB")
            ColourSchemes.Add("Ink", schJade)

            ' Cleveland
            Dim schGold As New SortedList
            schGold.Add("Background", "#e7d895")
            schGold.Add("TitleText", "#b87100")
            schGold.Add("BrightHighlight", "#ff9c00")
            schGold.Add("LightHighlight", "#e7a53e")
            schGold.Add("FrameBorder", "#b87100")
            schGold.Add("FrameTitleBackground", "#e7a53e")
            ColourSchemes.Add("Cleveland", schGold)

            ' Meadow
            Dim schForest As New SortedList
            schForest.Add("Background", "#c5ffbc")
            schForest.Add("TitleText", "#0d5f00")
            schForest.Add("BrightHighlight", "#ece90c")
            schForest.Add("LightHighlight", "#f9f768")
            schForest.Add("FrameBorder", "#0d5f00")
            schForest.Add("FrameTitleBackground", "#64d261")
            ColourSchemes.Add("Meadow", schForest)

            ' Chalk
            Dim schChalk As New SortedList
            schChalk.Add("Background", "white")
            schChalk.Add("TitleText", "#666666")
            schChalk.Add("BrightHighlight", "#ffcfcf")
            schChalk.Add("LightHighlight", "#ffe3e3")
            schChalk.Add("FrameBorder", "#f9ef4c")
            schChalk.Add("FrameTitleBackground", "#feffa7")
            ColourSchemes.Add("Chalk", schChalk)

        End Sub

    End Class

End Namespace
