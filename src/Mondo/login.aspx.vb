' Builds the sign-in page and handles its whole flow: choosing between the desktop and mobile
' clients, signing in silently from a remembered login cookie, signing in automatically from query
' arguments, and processing the posted form. Page_Load runs the steps in a fixed order: it sets
' device capabilities, applies the mobile choice, tries the persistent login, then either fills
' the skin and language lists on first view or calls ProcessLogin on a posted form. The skin and
' language it settles on go into Session so that the client page, and any redirect built by
' GetRedirectionParameters, use the same choices. Shared fields cache registry values and the
' background file list for the life of the application.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports CylaTia.Administration, CylaTia.Clients.WebMail.SessionValidation

Namespace Mondo
''' <summary>
''' Sign-in page; registry options read through RegistryAccess switch most of its features on or
''' off.
''' </summary>
Public Class login
    Inherits SecurePage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents uscToken As uscLanguageToken
    Protected WithEvents UscStyleHeader1 As uscStyleHeader
    Protected WithEvents ScriptsInclude As ScriptsInclude
    Protected WithEvents frmLogin As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents txtUsername As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtKey As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlLanguages As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlSkins As System.Web.UI.WebControls.DropDownList
    Protected WithEvents chkRemember As System.Web.UI.WebControls.CheckBox
    Protected WithEvents loginParam As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents Token As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents AuthId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents ScriptsInclude1 As ScriptsInclude

    ''' <summary>
    ''' Site-level skin and language; when these are non-empty they win over cookie values in
    ''' ReadDefaultsFromCookie and in ProcessLogin.
    ''' </summary>
    Private SiteSkinName As String
    Private SiteLanguage As String
    ''' <summary>
    ''' Filled in Page_Load from the site's postoffice; ProcessLogin appends it to bare user names.
    ''' </summary>
    Private SiteDefaultPostoffice As String = ""
    Public oLanguageTokens As LanguageTokens
    ''' <summary>
    ''' Replaced in Page_Load by the resolved virtual directory; every skin, language and background
    ''' URL is built on top of it.
    ''' </summary>
    Private mVirtualDirName As String = "/mewebmail"
    Public oPaths As New WebPath
    Public oUtilities As New StoreUtilities
    ''' <summary>
    ''' Tab-separated skin names split into an array by InitialiseDefaultSkin(PostOfficeName);
    ''' SkinListLength = 0 means the list has not been loaded or is empty.
    ''' </summary>
    Private SkinList() As String
    Public SkinListLength As Integer = 0
    Public SiteName As String = ""
    Public PasswordRecoveryEnabled As Boolean
    Public oDeviceCapabilities As DeviceCapabilities = Nothing
    Public sAccountLogin As String = ""
    Public sLoginBtnText As String = ""
    Public sResetBtnText As String = ""
    Public sForgottenPasswordText As String = ""
    Public FaceBookAppId As String = ""
    Protected WithEvents subform As System.Web.UI.HtmlControls.HtmlForm

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Values match the numbers stored in the registry option, so the property below can hand back
    ''' the raw number as this enum.
    ''' </summary>
    Enum MobileWebmailAssociationMode
        None = 0 'Never prompt/redirect the subscriber
        Link = 1 'Prompt the subscriber with a modal allowing them to navigate to the mobile webmail
        RedirectOrLink = 2 'Prompt the subscriber for a default preference (Mondo/Lite) and redirect if they previously selected a preference
    End Enum

    ''' <summary>
    ''' Shared by every request, so the backgrounds folder is listed only once per application; it
    ''' stays Nothing while no files are found, and the next call tries again.
    ''' </summary>
    Private Shared Backgrounds As List(Of String) = Nothing
    ''' <summary>
    ''' Shared cache of the product version; 0 means not read yet.
    ''' </summary>
    Private Shared CylaTiaVersion As Integer = 0
    Private Shared _ApplyNotice As Integer = -1

    ''' <summary>
    ''' Per-request cache; -1 marks it as not yet read from the registry.
    ''' </summary>
    Dim _MobileWebmailAssociationValue As Integer = -1

    Property MobileWebmailAssociation As MobileWebmailAssociationMode
        Get
            ' Registry is read only on the first Get; a Set before that skips the registry read
            ' entirely.
            If _MobileWebmailAssociationValue = -1 Then
                'Default to None as this feature is not enabled by default.
                _MobileWebmailAssociationValue = RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Services\WebMail\Options", "Mobile Webmail Association Mode", 0, "")
            End If
            Return _MobileWebmailAssociationValue
        End Get
        Set(value As MobileWebmailAssociationMode)
            _MobileWebmailAssociationValue = value
        End Set
    End Property

    Function IsMobile() As Boolean
        ' A missing capabilities object is treated the same as a desktop, so this returns False
        ' when it is called before Page_Load creates the object.
        If oDeviceCapabilities Is Nothing OrElse oDeviceCapabilities.IsDesktop Then
            Return False
        Else
            Return True
        End If
    End Function

    ReadOnly Property iPhoneClient() As Boolean
        Get
            ' Case-insensitive substring test, so any user agent containing "iphone" or "ipad" in
            ' any case counts; a request with no user agent returns False.
            If Not Request.UserAgent Is Nothing AndAlso _
             (Request.UserAgent.IndexOf("iPhone", StringComparison.OrdinalIgnoreCase) >= 0 OrElse Request.UserAgent.IndexOf("iPad", StringComparison.OrdinalIgnoreCase) >= 0) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ReadOnly Property iPhoneAutomaticConfigurationEnabled As Boolean
        Get
            'Check registry for product version.
            If Not iPhoneConfiguration.iPhoneConfigurationEnabled OrElse _
              RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Version", 0, "") < 8 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ReadOnly Property ShowLoginOptions As Boolean
        Get
            ' Both conditions must hold: product version 10 or later and the option equal to 1
            ' (its default when the value is absent).
            If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Registration", "Product Version", 0, "") < 10 OrElse _
              RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Services\WebMail\Options", "Show Login Options", 1, "") <> 1 Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public ReadOnly Property VirtualDirectoryRootPath As String
        Get
            ' Worked out again on every call from the request and the application's configured web
            ' path.
            Return WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath"))
        End Get
    End Property

    '' <summary>
    '' Test whether to display the Login background wallpaper.
    '' </summary>
    Function SetLoginBackgroundGraphic() As Boolean
        Dim DisplayBackground As Boolean = False
        Dim wallpaper As String = ""
        ' The wallpaper is shown only when the option is 1, the version is above 9 and a
        ' background image URL could be found.
        If RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Services\WebMail\Options", "Show Login Wallpaper", 0, "") = 1 And _
      GetCylaTiaVersion() > 9 Then
            wallpaper = GetLoginBackgroundGraphicURL()
            DisplayBackground = Not String.IsNullOrEmpty(wallpaper)
            If DisplayBackground Then
                'Check cookie setting
                Dim cookie = Request.Cookies.Item("show_login_wallpaper")
                If Not cookie Is Nothing Then
                    Dim value = cookie.Value
                    ' Reads as "show unless the cookie holds a non-empty value other than 'true'":
                    ' an empty value or "true" shows the wallpaper, while "false" or any other
                    ' text hides it.
                    DisplayBackground = Not (Not String.IsNullOrEmpty(value) AndAlso value <> "true")
                End If
            End If
        End If
        Return DisplayBackground
    End Function

    Function RevealPassword() As String
        If RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Services\WebMail\Options", "Reveal Password", 0, "") = 1 Then
            ' Returns markup to place in the page head: the icon stylesheet under the virtual
            ' root, plus a rule that hides the browser's built-in reveal button so only one toggle
            ' appears.
            Return "<link rel=""stylesheet"" href=""" & Me.VirtualDirectoryRootPath & "/mondo/skins/default/fontawesome/css/all.min.css""><style>::-ms-reveal {display: none !important;}</style>"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Same registry test as RevealPassword, but returned as a Boolean for code-side checks.
    ''' </summary>
    Function RevealPasswordEnabled() As Boolean
        Return (RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Services\WebMail\Options", "Reveal Password", 0, "") = 1)
    End Function

    Private Shared Function GetSystemBackgrounds() As List(Of String)
        Try
            Dim regBackgrounds = modLibrary.GetApplicationDirectory & "\NetWebMail\plugins\backgrounds"
            ' Only file names are kept, not full paths, because callers join them to a URL prefix;
            ' any error, such as a missing folder, is swallowed and leaves the result Nothing.
            If Backgrounds Is Nothing Then
                Dim files = System.IO.Directory.GetFiles(regBackgrounds)
                If Not files Is Nothing AndAlso files.Length > 0 Then
                    Backgrounds = New List(Of String)
                    For Each filePath As String In files
                        Backgrounds.Add(Path.GetFileName(filePath))
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
        Return Backgrounds
    End Function

    Private Function GetRandomNumberInRange(minValue As Integer, maxValue As Integer) As Integer
        Static r As New Random
        ' Random.Next excludes its upper bound, so one is added to make maxValue reachable; for a
        ' list of 4 files, Next(0, 4) returns 0 to 3.
        Dim rand = r.Next(minValue, maxValue + 1)
        If rand < minValue Or rand > maxValue Then
            rand = minValue
        End If
        Return rand
    End Function

    '' <summary>
    '' Randomly selects a new background each time the login page is loaded
    '' </summary>
    Function GetRandomBackgroundGraphic() As String
        Dim backgroundUrl As String = ""
        Try
            Dim backgroundList = GetSystemBackgrounds()
            If Not backgroundList Is Nothing AndAlso backgroundList.Count > 0 Then
                ' URL is the virtual root plus "/plugins/backgrounds/" plus the chosen file, e.g.
                ' "/mewebmail/plugins/backgrounds/sea.jpg".
                backgroundUrl = mVirtualDirName & "/plugins/backgrounds/" & backgroundList(GetRandomNumberInRange(0, backgroundList.Count - 1))
            End If
        Catch ex As Exception
        End Try
        Return backgroundUrl
    End Function

    Private _LogInBackgroundGraphicURL As String = Nothing
    Function GetLoginBackgroundGraphicURL() As String
        ' Cached for the request, so the wallpaper and its small loading version refer to the same
        ' randomly chosen file.
        If _LogInBackgroundGraphicURL Is Nothing Then
            _LogInBackgroundGraphicURL = GetRandomBackgroundGraphic()
        End If
        Return _LogInBackgroundGraphicURL
    End Function

    Function GetLoginLoadingBackgroundGraphicURL() As String
        Dim url As String = GetLoginBackgroundGraphicURL()
        ' Points to the same file name under a "small" subfolder, e.g. ".../backgrounds/sea.jpg"
        ' becomes ".../backgrounds/small/sea.jpg"; an empty URL stays empty.
        Dim smallUrl = url.Replace("/plugins/backgrounds/", "/plugins/backgrounds/small/")
        Return smallUrl
    End Function

    Function SetLoginBrandingGraphic() As Boolean
        ' True only when a branding logo was found; because the lookup passes False for the
        ' default, a skin without its own logo shows none.
        Return Not String.IsNullOrEmpty(GetLoginBrandingGraphicURL)
    End Function

    Private _LogInBrandingGraphicURL As String = Nothing
    Function GetLoginBrandingGraphicURL() As String
        Try
            If _LogInBrandingGraphicURL Is Nothing Then
                ' If the lookup throws, the field stays Nothing and the next call tries again.
                _LogInBrandingGraphicURL = GetSiteGraphic("login_logo.jpg", Session("skin"), Request, Server, False) ' Do not let the default logo_dafault be used if the user doesn't want any logo
            End If
        Catch ex As Exception

        End Try
        Return _LogInBrandingGraphicURL
    End Function

    Function GetDefaultSkin(Optional BaseName As String = Nothing) As String
        ' Loads the skin list first so the default can be checked against the skins that really
        ' exist.
        If SkinListLength = 0 Then
            ' Need to initialise the skin list so we can react if the default is not available
            InitialiseDefaultSkin(SiteName)
        End If
        Dim isValidSystemDefault As Boolean
        Dim defaultSkinName As String = uscStyleHeader.GetSystemDefaultSkin("Mondo")
        ' Matching is exact and case-sensitive, so a system default of "default" does not match a
        ' skin named "Default".
        Dim sComparer As New StringPredicate(defaultSkinName) ' ValuesEqualsPredicate - case misatches will be evaluated as different strings.
        isValidSystemDefault = False
        Try
            ' Array.Exists throws when SkinList is Nothing (no skins were found), which is caught
            ' and counted as no match.
            isValidSystemDefault = Array.Exists(SkinList, AddressOf sComparer.CompareTo)
        Catch
            isValidSystemDefault = False
        End Try
        If isValidSystemDefault Then
            Return defaultSkinName
        ElseIf SkinListLength > 0 Then
            ' Falls back to the first available skin, and only when none exist to the fixed name
            ' "Mondo".
            Return SkinList(0)
        End If
        Return "Mondo"
    End Function

    Function GetCylaTiaVersion() As Integer
        ' Read once per application; when the registry value is absent the default 1 is cached,
        ' and every version check built on it then fails.
        If CylaTiaVersion = 0 Then 'not yet set
            CylaTiaVersion = RegistryAccess.GetRegistryLong("SOFTWARE\" & "cylatia\cylatia\registration", "Product Version", 1, "")
        End If
        Return CylaTiaVersion
    End Function

    Function GetMobileWebMailURL() As String
        Return String.Format("{0}/Login.aspx", UseMobilePrompt.GetMobileWebmailRootUrl(VirtualDirectoryRootPath))
    End Function

    Sub InitMobilePrompt()
        'Redirect the user to mobile Webmail if 
        '- they have not elected in the past to view Mondo on a mobile device, or 
        '- they just selected to view the mobile client

        If (RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Services\WebMail\Options", "Prompt For Mobile", 1, "") = 1 And
            GetCylaTiaVersion() >= 8) Then
            ' Mobile login URL is built the same way as in GetMobileWebMailURL.
            Dim MobileWebmailUrl = String.Format("{0}/Login.aspx", UseMobilePrompt.GetMobileWebmailRootUrl(VirtualDirectoryRootPath))

            'Check to see if the Mobile directory exists and if not return.
            Dim moblieFolder As New DirectoryInfo(String.Format("{0}\NETWebMail\Mobile", Common.GetApplicationDirectory))
            Dim exists = moblieFolder.Exists

            ' No redirect is attempted unless the mobile client is installed under the application
            ' directory.
            If exists Then
                'If we have switched to mobile, let's find out if we have a device type cookie.
                Dim dttp As HttpCookie = Request.Cookies("MEWebMail-DeviceType")
                ' Relies on Page_Load having created oDeviceCapabilities before this is called.
                If oDeviceCapabilities.IsDesktop Then
                    'This is the desktop client, no need to redirect to mobile.                
                Else
                    ' With no device-type cookie the user is asked first; a cookie saying "Mobile"
                    ' goes straight to the mobile login, and any other value keeps them on this
                    ' page.
                    If dttp Is Nothing Then
                        Response.Redirect("UseMobilePrompt.aspx")
                    ElseIf dttp("DeviceType") = "Mobile" Then
                        Response.Redirect(MobileWebmailUrl)
                    End If
                End If
            End If
        End If
    End Sub

    Public Function AllowTwoFactorAuthentication() As Boolean
        'Allow two factor authentication to be turned on or off via the control panel.
        Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Providers\Authentication", "Two Factor Status", 0, "") = 1
    End Function

    Public Function UseAJAXLogin() As String
        ' Returns text rather than a Boolean so it can be written straight into page script; it
        ' simply mirrors the two-factor option.
        Return IIf(AllowTwoFactorAuthentication, "true", "false")
    End Function

    Private Function ProcessMobileOptions(Optional Mode As String = "Desktop") As Boolean
        Dim bResult As Boolean = True

        ' Remembers the desktop/mobile choice in a cookie that InitMobilePrompt reads on later
        ' visits; the result is always True.
        Dim dttp As New HttpCookie("MEWebMail-DeviceType")
        Response.Cookies.Add(dttp)
        dttp.Values.Add("DeviceType", Mode)
        Return bResult
    End Function

    Public Shared Function ApplyNotice() As Integer
        ' Shared cache with -1 as the "not read" marker, so a registry change is seen only after
        ' the application restarts.
        If (_ApplyNotice = -1) Then
            _ApplyNotice = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "WebMail-Apply Notice", 0, "")
        End If
        Return _ApplyNotice
    End Function

    Public Shared Function IsLoggedIn(ByRef Context As System.Web.HttpContext) As Boolean
        Try
            ' A session counts as signed in only when it has a user name and the request also
            ' passes validation against the session's ME_SID value; any exception means not signed
            ' in.
            IsLoggedIn = Not String.IsNullOrEmpty(Context.Session("AUTH_USERNAME"))
            If IsLoggedIn Then
                IsLoggedIn = Not WebRequest.RequestValidationFailed(Context.Request, Context.Session("ME_SID"))
            End If
        Catch ex As Exception
            IsLoggedIn = False
        End Try
    End Function

    Function AllowPersistentLogins() As Boolean
        Return RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "WebMail-Allow Persistent Logins", 0, "") = 1
    End Function

    Private Function MatchesTokenAccount(ByVal userName As String, ByVal mailbox As String, ByVal postoffice As String) As Boolean
        ' A token cookie without both mailbox and postoffice can never match.
        If String.IsNullOrEmpty(mailbox) OrElse String.IsNullOrEmpty(postoffice) Then Return False
        If userName.Contains("@") Then
            Return String.Equals(userName, mailbox & "@" & postoffice, StringComparison.OrdinalIgnoreCase)
        End If
        ' A bare name is accepted only when the site has no postoffice of its own or its
        ' postoffice equals the cookie's.
        Dim sitePostoffice = Features.GetSitePostoffice(SiteName)
        If Not String.IsNullOrEmpty(sitePostoffice) AndAlso Not String.Equals(sitePostoffice, postoffice, StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        Return String.Equals(userName, mailbox, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub ReadDefaultsFromCookie()
        Dim objCookie As HttpCookie = Request.Cookies.Item("MEWebMail-Mondo")
        If Not objCookie Is Nothing Then
            ' Cookie values fill only blanks, so a skin or language already set for the site is
            ' kept.
            If String.IsNullOrEmpty(SiteLanguage) Then
                Try
                    If objCookie.Item("Language") <> Nothing Then
                        SiteLanguage = objCookie.Item("Language").ToString
                    End If
                Catch ex As Exception
                End Try
            End If
            If String.IsNullOrEmpty(SiteSkinName) Then
                Try
                    If objCookie.Item("Skin") <> Nothing Then
                        SiteSkinName = objCookie.Item("Skin").ToString
                    End If
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Must come first: InitMobilePrompt and IsMobile both read these capabilities.
        oDeviceCapabilities = New DeviceCapabilities(Request)

        Dim sVersion As String = ParseRequestArgument("Version", ArgumentShape.Text, "")
        ' "desktop" stores the choice and skips the mobile prompt for this request; "mobile"
        ' stores it and leaves for the mobile client; any other value, or none, goes through the
        ' normal prompt.
        If (Not String.IsNullOrEmpty(sVersion)) Then
            If (sVersion.ToLower = "desktop") Then
                ' Set the parameters in the cookie to be desktop.
                ProcessMobileOptions("Desktop")
            ElseIf (sVersion.ToLower = "mobile") Then
                ProcessMobileOptions("Mobile")
                ' Response.Redirect ends the response here, so nothing below runs for this
                ' request.
                Response.Redirect(GetMobileWebMailURL() & "?Version=Mobile")
            Else
                ' If the version is not specified then determine if it is a valid
                ' device.
                InitMobilePrompt()
            End If
        Else
            InitMobilePrompt()
        End If

        ' An optional argument that replaces the user agent recorded in the session.
        Dim sClientUserAgent = ParseRequestArgument("ClientAgent", ArgumentShape.Text, "")
        If (Not String.IsNullOrEmpty(sClientUserAgent)) Then
            ' This will change the user agent name
            CylaTia.Web.Utilities.SetUserAgent(Session, sClientUserAgent)
        End If

        Dim bIsSecure As Boolean = False
        Dim sLoginUsername As String = ""
        Dim sLoginPassword, sLanguage, sSkinName As String
        Dim SkinFromCookie As String
        ' Must be set before any skin, language or session path is built, since they all start
        ' with this value.
        mVirtualDirName = WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath"))
        If String.Compare(UscStyleHeader1.GetSiteBaseName(), "Mondo", True) = 0 Then
            ' If specifically selected mondo site then read from the site as this will ensure that mobile directory
            ' switching will load up the appropriate skin for the mobile directory.
            SiteSkinName = UscStyleHeader1.GetSiteSkinName(True)
            SiteLanguage = UscStyleHeader1.GetSiteLangName()
        End If

        SiteName = UscStyleHeader1.GetSiteName
        ' SiteName and the postoffice derived from it are needed by the token check, the Facebook
        ' app id and ProcessLogin.
        SiteDefaultPostoffice = Features.GetSitePostoffice(SiteName)

        Dim loginResult As CylaTia.Login.AuthResult

        ' Silent sign-in runs only when the persistent-login option is on; a session that is
        ' already signed in skips the cookie check.
        If AllowPersistentLogins() Then
            loginResult = CylaTia.Login.AuthResult.None
            If IsLoggedIn(Context) Then
                loginResult = CylaTia.Login.AuthResult.OK
            Else
                'Lookip persitent login cookie.
                'bind the authentication cookie
                Dim authCookie = Request.Cookies("AuthenticationToken")
                If Not authCookie Is Nothing Then
                    Dim tokenRepository As New WebSecurityTokenRepository
                    ' The token is checked together with its mailbox, postoffice and the client's
                    ' IP address, so a cookie taken to another address does not validate here.
                    Dim result = tokenRepository.ValidateToken(authCookie.Item("Token"), authCookie.Item("Mailbox"), authCookie.Item("Postoffice"), Request.UserHostAddress)
                    If result Then
                        Dim userName = authCookie.Item("UserName")
                        ' A valid token is still refused when the user name stored in the cookie
                        ' does not belong to the token's mailbox and postoffice.
                        If Not String.IsNullOrEmpty(userName) AndAlso MatchesTokenAccount(userName, authCookie.Item("Mailbox"), authCookie.Item("Postoffice")) Then
                            'Now login the user.
                            Using mLogin As New CylaTia.Login
                                mLogin.UserName = userName
                                If Not userName.Contains("@") Then
                                    Dim siteFeatures As New Features
                                    Dim postoffice = Features.GetSitePostoffice(SiteName)

                                    If Not String.IsNullOrEmpty(postoffice) Then
                                        mLogin.UserName = userName & "@" & postoffice
                                    End If
                                End If
                                mLogin.Password = ""
                                mLogin.Description = ""
                                mLogin.Account = ""
                                mLogin.Rights = ""
                                mLogin.Status = 1

                                ' GetLogin returns 1 when the account is found; the session is
                                ' then filled the same way as after a form login.
                                If mLogin.GetLogin = 1 Then
                                    ' Session user is the mailbox from the cookie, while the
                                    ' password and account come from the lookup result.
                                    Session("AUTH_USERNAME") = authCookie.Item("Mailbox")
                                    Session("AUTH_PASSWORD") = mLogin.Password
                                    Session("VALID") = True
                                    Session("AUTH_ACCOUNT") = mLogin.Account
                                    Session("POSTOFFICE") = mLogin.Account
                                    ReadDefaultsFromCookie()
                                    If String.IsNullOrEmpty(SiteLanguage) Then
                                        SiteLanguage = "en"
                                    End If
                                    If String.IsNullOrEmpty(SiteSkinName) Then
                                        SiteSkinName = "Default"
                                    End If
                                    Session("skin") = mVirtualDirName & "/Mondo/skins/" & SiteSkinName & "/"
                                    Session("lang") = SiteLanguage

                                    Dim oFolders = New MailFolders()
                                    oFolders.InitialiseFolders(Session("POSTOFFICE"), Session("AUTH_USERNAME"), Session("AUTH_PASSWORD"))
                                    Session("POSTOFFICE_ROOT_PATH") = oFolders.PostofficeRootPath

                                    oFolders = Nothing

                                    ' New validation token and session id are made for each silent
                                    ' sign-in; SetSessionKey then ties the new id to this browser,
                                    ' which IsLoggedIn checks on later requests.
                                    Session("ME_VALIDATIONTOKEN") = Guid.NewGuid().ToString()

                                    Session("ME_SID") = Guid.NewGuid().ToString()
                                    WebRequest.SetSessionKey(Request, Response, Session, False)

                                    loginResult = CylaTia.Login.AuthResult.OK
                                End If
                            End Using
                        End If
                    Else
                        'Login was invalid so clear the cookie.
                        WebSecurityTokenRepository.ClearPeristentLogin(Context, True)
                    End If
                End If
            End If
            ' Successful sign-in, from the existing session or the cookie, goes to the client page
            ' with the language, skin and version in the query.
            If loginResult = CylaTia.Login.AuthResult.OK Then
                Context.Response.Redirect("client.aspx" & GetRedirectionParameters())
            End If
        End If

        ' Else redisplay the login form ----'

        FaceBookAppId = GetFaceBookAppId(SiteDefaultPostoffice)
        'If Two Factor Authentication is enabled then display the key text box on the Login page.
        txtKey.Visible = AllowTwoFactorAuthentication()

        ' First view of the page; a postback goes to the branch that handles the submitted form
        ' instead.
        If Not Page.IsPostBack Then
            Session("theme") = Nothing
            'Check authentication method for PIN authentication.
            If UCase(ParseRequestArgument("Method", ArgumentShape.Token, "")) = "AUTO" Then
                ' Method=AUTO signs in from UserID and Password query arguments without showing
                ' the form.
                Dim mSecurity As New Security

                sLoginUsername = ParseRequestArgument("UserID", ArgumentShape.Username, "")
                sLoginPassword = ParseRequestArgument("Password", ArgumentShape.Password, "")

                ' Missing language falls back to "en"; the skin is read with the same narrow
                ' argument shape as the language.
                sLanguage = ParseRequestArgument("LanguageID", ArgumentShape.LanguageStub, "en")
                sSkinName = ParseRequestArgument("Skin", ArgumentShape.LanguageStub, "")

                Dim iLoginResult As New WebMailLoginResult()
                bIsSecure = False
                'Try ;ogin with username and password.
                CylaTia.Login.ProcessLogin(Context, iLoginResult, sLoginUsername, sLoginPassword, txtKey.Text, sLanguage, sSkinName, bIsSecure, False, Page.Cache)

                ' Passes False for bIsSecure, so a failed automatic sign-in leaves the user on
                ' this page rather than going to the failure page.
                CheckForLoginResultFailure(iLoginResult, sLoginUsername, bIsSecure)
            End If


            ' Calls the one-argument overload, which only loads the skin list from the site's
            ' available skins; the overload with the optional argument is the one that binds the
            ' drop-down.
            InitialiseDefaultSkin(SiteName)
            ' With no site skin, the whole list is bound and the default picked; otherwise only
            ' the site skin is added and selected.
            If SiteSkinName = "" Then
                'Select first skin found in folder:
                InitialiseDefaultSkin()
            Else
                Try
                    ddlSkins.Items.Add(SiteSkinName)
                    ddlSkins.SelectedValue = SiteSkinName
                Catch ex As Exception
                End Try
            End If

            ' Fills the language list and selects "en"; the lines below then replace that
            ' selection when a site language exists.
            InitialiseLanguages()

            If String.IsNullOrEmpty(SiteLanguage) Then
                ddlLanguages.SelectedValue = "en"
            Else
                ' First tries the language as a lowercased value, e.g. "DE" finds value "de";
                ' failing that, it tries it as display text, then falls back to "en".
                Dim iLi = ddlLanguages.Items.FindByValue(LCase(SiteLanguage))
                If Not IsNothing(iLi) Then
                    ddlLanguages.SelectedValue = LCase(SiteLanguage)  ' Match Value
                Else
                    iLi = ddlLanguages.Items.FindByText(SiteLanguage)
                    If Not IsNothing(iLi) Then
                        ddlLanguages.SelectedValue = iLi.Value  ' Match Text
                    Else
                        ddlLanguages.SelectedValue = "en"
                    End If
                End If
            End If

            ' Get language, skin and last username ----------------------------------------------
            If Not IsNothing(Request.Cookies("MEWebMail-Mondo")) Then
                ' Values from the remembered-settings cookie override the site values read
                ' earlier.
                Dim cUsername As String = ""

                Try
                    If Request.Cookies("MEWebMail-Mondo")("Username") <> Nothing Then
                        cUsername = Request.Cookies("MEWebMail-Mondo")("Username").ToString
                    End If
                Catch ex As Exception
                End Try
                Try
                    If Request.Cookies("MEWebMail-Mondo")("Language") <> Nothing Then
                        SiteLanguage = Request.Cookies("MEWebMail-Mondo")("Language").ToString
                    End If
                Catch ex As Exception
                End Try

                Try
                    If Request.Cookies("MEWebMail-Mondo")("Skin") <> Nothing Then
                        SiteSkinName = Request.Cookies("MEWebMail-Mondo")("Skin").ToString
                    End If
                Catch ex As Exception
                End Try

                'If cylatia version is 10 and greater then default the skin to default.
                If (Licensing.GetProductVersion("") > 9) Then
                    ' From version 10, an empty skin falls back to the skin named "Default".
                    If (String.IsNullOrEmpty(SiteSkinName)) Then
                        SiteSkinName = "Default"
                    End If
                End If

                ' Pre-filling the last user name lets focus go straight to the password box.
                If Not cUsername = "" Then
                    txtUsername.Text = cUsername
                End If

                ' Cookie values are applied only when they exist in the lists, so a stale skin or
                ' language name leaves the earlier selection in place.
                If Not SiteLanguage = "" AndAlso ddlLanguages.Items.FindByValue(SiteLanguage) IsNot Nothing Then
                    ddlLanguages.SelectedValue = SiteLanguage
                End If

                If Not SiteSkinName = "" AndAlso ddlSkins.Items.FindByValue(SiteSkinName) IsNot Nothing Then
                    ddlSkins.SelectedValue = SiteSkinName
                End If

                ' A settings cookie means the user asked to be remembered before, so the box
                ' starts ticked.
                chkRemember.Checked = True
                Try
                    If Len(txtUsername.Text) > 0 Then
                        oUtilities.Control_SetFocus(Page, txtPassword)
                    Else
                        oUtilities.Control_SetFocus(Page, txtUsername)
                    End If
                Catch
                End Try
            Else
                Try
                    ' With no cookie, a signed-in, non-anonymous session supplies the user name,
                    ' preferring AUTH_USER over AUTH_USERNAME; otherwise the user name from an
                    ' automatic sign-in attempt is used.
                    If Len(Session("AUTH_USERNAME")) > 0 And Session("AUTH_USERNAME") <> "{$ANONYMOUS}" Then
                        If Len(Session("AUTH_USER")) > 0 Then
                            txtUsername.Text = Session("AUTH_USER")
                        Else
                            txtUsername.Text = Session("AUTH_USERNAME")
                        End If
                        oUtilities.Control_SetFocus(Page, txtPassword)
                    Else
                        If Len(sLoginUsername) > 0 Then
                            txtUsername.Text = sLoginUsername
                            oUtilities.Control_SetFocus(Page, txtPassword)

                        Else

                            oUtilities.Control_SetFocus(Page, txtUsername)
                        End If
                    End If
                Catch
                End Try
            End If

        Else
            ' The posted form sets this hidden field to "SubmitLogin"; it is cleared after
            ' handling so the page's next postback does not sign in again.
            If loginParam.Value = "SubmitLogin" Then
                ProcessLogin()
                loginParam.Value = ""
            End If
        End If


        ' Skin order: the site or cookie skin, then the "skin" cookie, then GetDefaultSkin.
        SkinFromCookie = SiteSkinName
        If Len(SiteSkinName) <= 0 Then
            SkinFromCookie = If(IsNothing(Me.Request.Cookies("skin")), "", Me.Request.Cookies("skin").Value)
            If Len(SkinFromCookie) <= 0 Then
                SkinFromCookie = GetDefaultSkin()
            End If
        End If
        Session("SkinName") = SkinFromCookie
        ' Session skin is a virtual folder path ending in a slash, e.g.
        ' "/mewebmail/Mondo/skins/Default/", which graphic lookups add file names to.
        Session("skin") = mVirtualDirName & "/Mondo/skins/" & SkinFromCookie & "/"
        Session("lang") = ddlLanguages.SelectedValue

        ' Tokens are loaded for the language now selected in the drop-down, so the texts below
        ' match the chosen language.
        oLanguageTokens = New LanguageTokens("Webmail", Session("lang"), False)
        oLanguageTokens.LanguageManager = Application("LanguageManager")

        sAccountLogin = uscToken.GetText("[ME_TXT-AccountLogin]", True)
        sLoginBtnText = uscToken.GetText("[ME_TXT-Login]", True)
        sResetBtnText = uscToken.GetText("[ME_TXT-Reset]", True)
        sForgottenPasswordText = uscToken.GetText("[ME_TXT-Forgottenyourpassword]", True)
        chkRemember.Text = uscToken.GetText("[ME_TXT-RememberMySettings]", True)

        ' Handle disabled state
        PasswordRecoveryEnabled = False
        ' Read on every request, so a registry change takes effect at once.
        PasswordRecoveryEnabled = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", _
                                                                "Password Recovery Enabled", 0, "") = 1

    End Sub

    Public Function FaceBookLoginMode() As Integer
        ' Raw registry number returned as is; the page decides what each value means.
        Return RegistryAccess.GetRegistryLong("Software\CylaTia\CylaTia\Providers\Authentication", "FacebookLoginMode", 0, "")
    End Function

    Private Function ClientSupportsJScript() As Boolean
        Dim bResult As Boolean = True
        Try
            Dim str As String = Request.ServerVariables("HTTP_USER_AGENT")
            If Not String.IsNullOrEmpty(str) Then
                'Opera 
                Dim regex As New Regex("opera", RegexOptions.IgnoreCase)
                ' Any user agent containing "opera", in any case, is reported as not supporting
                ' script.
                If regex.IsMatch(str) Then
                    bResult = False
                End If

                regex = New Regex("msie (\d+)", RegexOptions.IgnoreCase)
                Dim match As Match = regex.Match(str)

                If match.Success AndAlso match.Groups.Count > 0 Then
                    Dim iE As Integer = Integer.Parse(match.Groups(1).Value)
                End If
            End If
        Catch ex As Exception
        End Try
        Return bResult
    End Function

    Private Sub CheckForLoginResultFailure(ByRef iLoginResult As WebMailLoginResult, ByVal cUsername As String, ByVal bIsSecure As Boolean)
        ' -1 means the configuration store could not be read, which is reported as an application
        ' error.
        If (iLoginResult.AuthenticationResult = -1) Then
            UscStyleHeader1.ReportApplicationError("CylaTia WebMail", "MEWebMail::oLogin.GetLogin", "ME-WM-002", "Problem Accessing Configuration Repository. Please check Permissions to Configuration Repository")

        ElseIf iLoginResult.bPromptForKey Then
            ' Session is cleared before asking for the key, so the partly signed-in session cannot
            ' be reused.
            CylaTia.Login.ClearSession(Me.Context)
            txtKey.Visible = True
            ' User name is added to the failure URL so that page knows which account needs
            ' verification.
            Response.Redirect("Failure.aspx?Reason=Verification Required&State=VerificationRequired&UserID=" & cUsername)
        Else
            txtKey.Visible = False
            If iLoginResult.bReportLoginFailure Then
                CylaTia.Login.ClearSession(Me.Context)

                ' Only manual logins (bIsSecure True) are sent to the failure page; automatic
                ' logins fail silently and the form is shown again.
                If (bIsSecure) Then
                    Response.Redirect(mVirtualDirName & "/Mondo/lang/sys/Failure.aspx")
                Else
                    ' Say nothing    
                End If
            Else
                ' Success: the client page when a language has been set in the session, otherwise
                ' the default page.
                If Len(Session("lang")) > 0 Then ' Need to check, because for very first time, user does not know what to send as login and password
                    Response.Redirect(mVirtualDirName & "/Mondo/lang/sys/client.aspx" & GetRedirectionParameters())
                Else
                    Response.Redirect("default.aspx")
                End If
            End If
        End If
    End Sub

    Function AllowPageCaching() As Boolean
        Return True
    End Function

    Public Function GetRedirectionParameters() As String
        ' This function will append the language and skin parameters to an address for redirection
        Dim sReturnString As String
        Dim sTemp As String
        ' Query string carries language, skin and application version, e.g.
        ' "?LanguageID=en&Skin=Default&Version=" followed by the stored version.
        sTemp = "?LanguageID=" & SiteLanguage & "&Skin=" & SiteSkinName
        sTemp = sTemp & "&Version=" & GetApplicationVersion()

        ' Display a random number (timestamp in OAdate format) in order 
        ' to avoid page caching at the browser for those browsers that 
        ' do not obey the caching rules. Prevents caching, but still allows
        ' caching for those browsers that obey the caching rules.

        ' If page caching is turned on, we should not add this as an appendage
        If Not (AllowPageCaching()) Then
            ' Adds the current time as an OLE date number so each URL is different; this happens
            ' only when AllowPageCaching returns False.
            sTemp = sTemp & "&CDT=" & Now.ToOADate().ToString
        End If
        sReturnString = sTemp
        Return sReturnString
    End Function

    Public Function GetApplicationVersion() As String
        ' Version is cached in application state, so the registry is read only while that entry is
        ' empty.
        Dim AppVersion As String = Application("Version")
        If (String.IsNullOrEmpty(AppVersion)) Then
            Application("Version") = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Version", "", "")
            AppVersion = Application("Version")
        End If
        Return AppVersion
    End Function

    Private Function InitialiseDefaultSkin() As Integer

        ' Does nothing when a site skin is already set and then returns 0; otherwise it binds the
        ' list for the current site with the default skin.
        If Len(SiteSkinName) <= 0 Then
            Return InitialiseDefaultSkin(UscStyleHeader1.GetSiteName(), "")
        End If
    End Function

    Private Function InitialiseServiceStatus(ByRef PostOfficeName As String, ByRef ServiceName As String) As Boolean
        Dim MEFeatures As Features
        Dim bReturnValue As Boolean
        Try
            MEFeatures = New Features()
            ' A service counts as enabled only when GetServiceStatus returns 1; errors are
            ' reported and counted as disabled.
            bReturnValue = MEFeatures.GetServiceStatus(PostOfficeName, ServiceName) = 1
        Catch excError As Exception
            bReturnValue = False
            UscStyleHeader1.ReportApplicationError("CylaTia WebMail", "Server MEWebMail.Features", 100, excError.Message)
        End Try
        Return bReturnValue
    End Function

    Public Shared Function GetSiteGraphic(ByVal sGraphicName As String, ByVal SkinVirtualDirectory As String, ByVal Request As System.Web.HttpRequest, Server As System.Web.HttpServerUtility, Optional bUseDefault As Boolean = True) As String
        ' Account name comes from the host the request was sent to, so each host can have its own
        ' graphics.
        Dim hostName As String = StoreUtilities.GetAccountFromHostName(Request.ServerVariables("SERVER_NAME"))
        Return GetSiteGraphic(hostName, sGraphicName, SkinVirtualDirectory, Request, Server, bUseDefault)
    End Function

    Public Function GetSitePostoffice() As String
        Dim postoffice As String = ""
        ' Returns an empty string rather than Nothing when the site has no postoffice.
        If Not String.IsNullOrEmpty(SiteDefaultPostoffice) Then
            postoffice = SiteDefaultPostoffice
        End If
        Return postoffice
    End Function

    Public Function GetFaceBookAppId(Optional sPostoffice As String = "") As String
        Return CylaTia.Administration.AuthToken.GetApplicationId("Facebook", sPostoffice)
    End Function

    Private Shared Function GetGraphicDefaultPath(ByVal SkinVirtualDirectory As String, ByVal sGraphicName As String, ByVal server As System.Web.HttpServerUtility, Optional ByVal UseDefaultSkin As Boolean = True) As String
        ' A missing skin folder is treated as empty, so the graphic name is then looked up as a
        ' path on its own.
        If String.IsNullOrEmpty(SkinVirtualDirectory) Then SkinVirtualDirectory = ""
        Dim sGraphicPath = SkinVirtualDirectory & sGraphicName
        ' When the skin has no such file and UseDefaultSkin is set, the same file name is used
        ' from the Mondo skin folder; otherwise an empty string is returned.
        If Not File.Exists(server.MapPath(sGraphicPath)) Then
            If UseDefaultSkin Then
                Dim VirtualDirectory As String = SkinVirtualDirectory.ToLower()
                ' Prefix before "/skins/" is kept in lowercase, e.g.
                ' "/MEWebMail/Mondo/skins/Blue/" with "logo.jpg" gives
                ' "/mewebmail/mondo/skins/Mondo/logo.jpg".
                Dim GraphicNameBuffer = VirtualDirectory.Split(New String() {"/skins/"}, StringSplitOptions.None)
                sGraphicPath = GraphicNameBuffer(0) & "/skins/Mondo/" & sGraphicName
            Else
                Return String.Empty
            End If
        End If

        Return sGraphicPath
    End Function

    Public Shared Function GetSiteGraphic(ByVal sAccountName As String, ByVal sGraphicName As String, ByVal SkinVirtualDirectory As String, ByVal Request As System.Web.HttpRequest, Server As System.Web.HttpServerUtility, Optional UseDefault As Boolean = True) As String
        If Not String.IsNullOrEmpty(sAccountName) Then
            'Check for site specific graphic
            Dim GraphicName As String
            ' Dots and colons become underscores to form a folder name, e.g.
            ' "mail.example.com:8080" becomes "mail_example_com_8080".
            Dim customName As String = sAccountName.Replace(".", "_").Replace(":", "_")
            ' Custom graphics sit under the skin folder, e.g.
            ' ".../skins/Blue/Custom/mail_example_com/login_logo.jpg".
            Dim accountPath As String = SkinVirtualDirectory & "Custom/" & customName & "/" & sGraphicName
            Try
                If File.Exists(Server.MapPath(accountPath)) Then
                    GraphicName = accountPath
                Else
                    GraphicName = GetGraphicDefaultPath(SkinVirtualDirectory, sGraphicName, Server, UseDefault)
                End If
            Catch ex As Exception
                ' If mapping or checking the custom path throws, the skin or default graphic is
                ' used instead.
                GraphicName = GetGraphicDefaultPath(SkinVirtualDirectory, sGraphicName, Server, UseDefault)
            End Try
            Return GraphicName
        Else
            Return GetGraphicDefaultPath(SkinVirtualDirectory, sGraphicName, Server, UseDefault)
        End If
    End Function

    Private Function InitialiseDefaultSkin(ByVal PostOfficeName As String) As Integer
        Dim sAvailableSkins As String
        Dim MEFeatures As Features
        MEFeatures = New Features
        ' Available skins come back as one tab-separated string for the postoffice, checked
        ' against the skins folder on disk.
        sAvailableSkins = MEFeatures.AvailableSkins(PostOfficeName, Server.MapPath(mVirtualDirName & "/Mondo/skins"), False)
        If Len(sAvailableSkins) > 0 Then
            ' Returns 1 and fills the list when any skin exists, otherwise it sets the length to 0
            ' and returns 0.
            SkinList = Split(sAvailableSkins, vbTab)
            SkinListLength = SkinList.Length
            InitialiseDefaultSkin = 1
        Else
            SkinListLength = 0
            InitialiseDefaultSkin = 0
        End If
    End Function

    ' -- Place Skin list in Token
    Private Function InitialiseDefaultSkin(ByVal SiteName As String, Optional ByVal DefaultSkin As String = "") As Integer
        Dim iCnt As Integer
        ' Without a default passed in, GetDefaultSkin is asked; it loads the skin list itself when
        ' the list is still empty.
        If Len(DefaultSkin) <= 0 Then DefaultSkin = GetDefaultSkin()

        ' Binds every skin when there are several and adds the single one when there is one; when
        ' there are none, the drop-down is left alone and 0 is returned.
        If Not (IsNothing(SkinList)) AndAlso SkinList.Length > 0 Then
            If SkinList.Length > 1 Then
                Me.ddlSkins.DataSource = SkinList
                Me.ddlSkins.DataBind()
            Else
                Me.ddlSkins.Items.Add(SkinList(0))
            End If
            Try
                For iCnt = 1 To SkinList.Length
                    ' Picks the first skin whose name contains the default, ignoring case, so
                    ' default "blue" would select "DarkBlue" if it came before "Blue".
                    If InStr(1, SkinList(iCnt - 1), DefaultSkin, CompareMethod.Text) > 0 Then
                        Me.ddlSkins.SelectedValue = SkinList(iCnt - 1)
                        Exit For
                    End If
                Next
            Catch exError As Exception
            End Try
            Return 1
        Else
            Return 0
        End If
    End Function

    Public Sub DisplayLanguages(ByVal SiteName As String)
        Dim sLanguages As String
        Try
            ' Add other languages into dropdown dynamically

            sLanguages = Features.AvailableLanguages(SiteName, Server.MapPath(mVirtualDirName & "/Mondo/lang"))
            ' Writes a select list straight into the response, using the returned string as its
            ' contents; nothing is written when no languages are found.
            If Len(sLanguages) > 0 Then
                Response.Write("<tr><td valign=top class=ME_StandardText><b>Language:</b></td><td><select SIZE=3 style=""width:160px"" class=ME_Input name=LanguageID>")
                Response.Write(sLanguages)
                Response.Write("</select></td></tr>")
            End If
        Catch ex As Exception
        End Try
    End Sub

    ' -- Place Language List in Token
    Private Sub InitialiseLanguages()
        Dim hLanguages As SortedList

        ' Add other languages into dropdown dynamically
        hLanguages = Features.GetAvailableLangData(Server.MapPath(mVirtualDirName & "/Mondo/lang"), "Mondo")
        ' SortedList entries bind with the key as the value and the text as the display name; with
        ' no data, only English ("en") is offered.
        If Not IsNothing(hLanguages) Then
            ddlLanguages.DataSource = hLanguages
            ddlLanguages.DataValueField = "Key"
            ddlLanguages.DataTextField = "Value"
            ddlLanguages.DataBind()
        Else
            ddlLanguages.Items.Add(New ListItem("English", "en"))
        End If
        ' "en" is always selected first and stored in the session; callers change the selection
        ' afterwards where they have a better value.
        ddlLanguages.SelectedValue = "en"
        Session("lang") = ddlLanguages.SelectedValue
    End Sub

    ''' <summary>
    ''' Orders drop-down items by their display text.
    ''' </summary>
    Private Class ListItemComparer
        Implements IComparer
        Public Function Compare(ByVal x As Object, _
                ByVal y As Object) As Integer Implements IComparer.Compare

            Dim lix As ListItem = CType(x, ListItem)
            Dim liy As ListItem = CType(y, ListItem)
            Dim comparer As New System.Collections.CaseInsensitiveComparer()
            ' Compares without regard to case, so "english" and "English" sort as equal.
            Return comparer.Compare(lix.Text, liy.Text)
        End Function
    End Class

    Private Sub Sort(ByVal ddl As DropDownList)
        Dim kitems As ListItem() = Nothing
        Dim counter As Long = 0
        If (ddl.Items.Count > 0) Then
            ' Items are copied out first because the drop-down's collection is cleared before they
            ' are added back.
            For Each item As ListItem In ddl.Items
                ReDim Preserve kitems(counter)
                kitems(counter) = item
                counter = counter + 1
            Next
            Dim s As Array
            s = kitems
            ' Array s refers to the same array as kitems, so sorting s also sorts kitems, which is
            ' then added back in sorted order.
            Array.Sort(s, New ListItemComparer())
            ddl.Items.Clear()
            ddl.Items.AddRange(kitems)

        End If
    End Sub

    ' ====================================================================================
    ' This function is designed to trap all login errors for both manual and auto logins
    ' ====================================================================================
    Private Sub ProcessLogin()
        ' Setting sAutoLoginMode for manual logins is a safeguard against programattically posting 
        ' to the form with the htmlinputhidden - loginParam - == SubmitLogin.

        Dim iLoginResult As New WebMailLoginResult()
        ' Form logins count as secure, so a failure goes to the failure page in
        ' CheckForLoginResultFailure.
        Dim bIsSecure As Boolean = True
        ' Reset login parameters to default locations 
        Dim cUsername As String = txtUsername.Text
        ' Each value comes from its server control first and falls back to the raw posted field of
        ' the same name when the control is empty.
        If String.IsNullOrEmpty(cUsername) Then cUsername = ParseRequestArgument("txtUsername", ArgumentShape.Username, "")

        Dim cLoginPassword As String = txtPassword.Text
        If String.IsNullOrEmpty(cLoginPassword) Then cLoginPassword = ParseRequestArgument("txtPassword", ArgumentShape.Password, "")

        Dim cKey As String = txtKey.Text
        If String.IsNullOrEmpty(cKey) Then cKey = ParseRequestArgument("txtKey", ArgumentShape.LanguageStub, "")

        Dim cLanguage As String = ddlLanguages.SelectedValue
        If String.IsNullOrEmpty(cLanguage) Then cLanguage = ParseRequestArgument("ddlLanguages", ArgumentShape.Language, "")

        Dim cSkinName As String = ddlSkins.SelectedValue
        If String.IsNullOrEmpty(cSkinName) Then cSkinName = ParseRequestArgument("ddlSkins", ArgumentShape.Text, "")

        If Not String.IsNullOrEmpty(cUsername) AndAlso Not cUsername.Contains("@") AndAlso Not String.IsNullOrEmpty(SiteDefaultPostoffice) Then
            cUsername = cUsername & "@" & SiteDefaultPostoffice
        End If

        'check credentials
        CylaTia.Login.ProcessLogin(Context, iLoginResult, cUsername, cLoginPassword, cKey, cLanguage, cSkinName, bIsSecure, chkRemember.Checked, Page.Cache)

        ' Remember-me handling runs only after a successful sign-in (result 1) and only when
        ' persistent logins are allowed.
        If Not iLoginResult Is Nothing AndAlso iLoginResult.AuthenticationResult = 1 AndAlso AllowPersistentLogins() AndAlso chkRemember IsNot Nothing Then
            'If login successful and user wishes their values to be remembered then persist the login.
            If chkRemember.Checked Then
                ' Address must split into exactly two parts at "@", so a name without an "@" or
                ' with two is not persisted.
                Dim userName() As String = cUsername.Split("@"c)
                If userName.Length = 2 Then
                    ' Stores the full address, then the postoffice part and the mailbox part, in
                    ' the persistent token.
                    WebSecurityTokenRepository.PersistLogin(Context, cUsername, userName(1), userName(0))
                End If
            Else
                'clear the Authentication cookie
                WebSecurityTokenRepository.ClearPeristentLogin(Context, True)
            End If
        End If

        'If the site skins is empty default to the one selected in the drop down box.
        If String.IsNullOrEmpty(SiteSkinName) Then
            ' Values chosen on the form fill in only blank site values, so
            ' GetRedirectionParameters can always send a skin and language.
            SiteSkinName = cSkinName
        End If
        If String.IsNullOrEmpty(SiteLanguage) Then
            SiteLanguage = cLanguage
        End If

        ' The name as typed, without the appended postoffice, is passed on for any failure
        ' redirect.
        CheckForLoginResultFailure(iLoginResult, txtUsername.Text, bIsSecure)
    End Sub
End Class
End Namespace
