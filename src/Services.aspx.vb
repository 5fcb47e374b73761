' Builds the HTML for a page of connection-setting cards, one for each mail, calendar, contact and
' file service that the signed-in user can use. GetServicesHTML drives the flow. It resolves the
' user's domain and fills one Replacements dictionary with <%=Prefix.Key%> placeholders, taken
' either from stored AutoDiscover XML files or from probing the local server's ports. It then
' derives service URLs from those entries and asks GetServiceItemHTML for each card whose
' placeholders exist. Cards are rendered with literal placeholders that are swapped for
' Replacements values at the end of each card, so a card shows real settings only if the matching
' keys were added before it was built. Service switches and ports come from the registry, and
' labels and help text come from language tokens with built-in English fallbacks.
Imports CylaTia.Administration
Imports CylaTia.Administration.Autodiscover
Imports ARPDev.Core.Helper
Imports System.Xml.Linq
Imports System.Security.Authentication
Imports System.IO
Imports System.Collections.Generic
Imports System.Net
Imports System.Net.Security
Imports System.Text
Imports CylaTia.Administration.ActiveSyncHelper
Imports System.Net.Sockets

''' <summary>
''' All per-request work is rebuilt on each call: Replacements is created fresh inside
''' GetServicesHTML, the detail dictionaries below are only read, and the lazily created
''' oLanguageTokens is the only field that changes after construction.
''' </summary>
Public Class Services
    Inherits CylaTia.Clients.WebMail.Mondo.SecurePage

    ''' <summary>
    ''' Created on the first GetPageTitle call and reused afterwards; GetServiceItemHTML builds its
    ''' own local token set instead, so each reads Session("lang") as it stands when it runs.
    ''' </summary>
    Dim oLanguageTokens As LanguageTokens = Nothing

    'Detatils to show for WebDAV based services
    Dim MEHTTP_DETAILS_WEBDAV As NonKeyedDictionary = New NonKeyedDictionary(New Dictionary(Of String, String) From {
        {"[ME_TXT-Username]", "<%=Account.Mailbox%>@<%=Account.Postoffice%>"},
        {"[ME_TXT-URL]", "<%=WebDAV.URL%>"}})

    'Detatils to show for ActiveSync based services
    Dim MEHTTP_DETAILS_AS As NonKeyedDictionary = New NonKeyedDictionary(New Dictionary(Of String, String) From {
        {"[ME_TXT-Username]", "<%=Account.Postoffice%>\<%=Account.Mailbox%>"},
        {"[ME_TXT-Server]", "<%=EAS.ServerAddress%>"},
        {"[ME_TXT-Port]", "<%=EAS.Port%>"},
        {"[ME_TXT-SSL]", "<%=EAS.SSL%>"}})

    'Detatils to show for SyncML based services
    Dim MEHTTP_DETAILS_SYNCML As NonKeyedDictionary = New NonKeyedDictionary(New Dictionary(Of String, String) From {
        {"[ME_TXT-Username]", "<%=Account.Mailbox%>@<%=Account.Postoffice%>"},
        {"[ME_TXT-URL]", "<%=SyncML.URL%>"}})

    'Detatils to show for CardDAV based services
    Dim MEHTTP_DETAILS_CARDDAV As NonKeyedDictionary = New NonKeyedDictionary(New Dictionary(Of String, String) From {
        {"[ME_TXT-Username]", "<%=Account.Mailbox%>@<%=Account.Postoffice%>"},
        {"[ME_TXT-URL]", "<%=CardDAV.URL%>"}})

    'Detatils to show for CalDAV based services
    Dim MEHTTP_DETAILS_CALDAV As NonKeyedDictionary = New NonKeyedDictionary(New Dictionary(Of String, String) From {
        {"[ME_TXT-Username]", "<%=Account.Mailbox%>@<%=Account.Postoffice%>"},
        {"[ME_TXT-URL]", "<%=CalDAV.URL%>"}})

    'Detatils to show for ICS publishing
    Dim MEHTTP_DETAILS_ICS As NonKeyedDictionary = New NonKeyedDictionary(New Dictionary(Of String, String) From {
        {"[ME_TXT-Username]", "<%=Account.Mailbox%>@<%=Account.Postoffice%>"},
        {"[ME_TXT-URL]", "<%=ICS.URL%>"}})

    'Detatils to show for email settings for MAPI (IMAP / SMTP)
    Dim MEHTTP_DETAILS_MAPI As NonKeyedDictionary = New NonKeyedDictionary(New Dictionary(Of String, String) From {
        {"[ME_TXT-Username]", "<%=Account.Mailbox%>@<%=Account.Postoffice%>"},
        {"[ME_TXT-Server]", "<%=IMAP.ServerAddress%>"},
        {"[ME_TXT-Port]", "<%=IMAP.Port%>"},
        {"[ME_TXT-SSL]", "<%=IMAP.SSL%>"}})

    'Detatils to show for email settings (IMAP / SMTP)
    Dim MEHTTP_DETAILS_EMAIL As NonKeyedDictionary = New NonKeyedDictionary(New Dictionary(Of String, String) From {
        {"[ME_TXT-Username]", "<%=Account.Mailbox%>@<%=Account.Postoffice%>"},
        {"[ME_TXT-Server]", "<%=IMAP.ServerAddress%>"},
        {"[ME_TXT-Port]", "<%=IMAP.Port%>"},
        {"[ME_TXT-SSL]", "<%=IMAP.SSL%>"}})

    'Detatils to show for Apple devices
    Dim MEHTTP_DETAILS_APPLE As NonKeyedDictionary = New NonKeyedDictionary(New Dictionary(Of String, String) From {
        {"[ME_TXT-URL]", "<%=Apple.URL%>"}})

    Public Function GetImagePath() As String

        ' Skin image root: the web app's virtual directory, looked up with "/mewebmail" as the
        ' third argument, followed by "/Mondo/skins/"; the trailing slash lets callers append a
        ' file name directly.
        Return WebPath.GetVirtualDirectoryName(Request, "", "/mewebmail") + "/Mondo/skins/"
    End Function

    ''' <summary>
    ''' Only the exact, case-sensitive Theme value "Dark" gives True, so "dark", an empty value or a
    ''' missing argument all give False.
    ''' </summary>
    Public Function IsDark() As Boolean

        Dim sTheme As String = SessionValidation.ParseArgument(Request, "Theme", SessionValidation.ArgumentShape.None, "", True)
        If String.IsNullOrEmpty(sTheme) OrElse sTheme <> "Dark" Then
            IsDark = False
            Exit Function
        End If

        IsDark = True
    End Function

    ''' <summary>
    ''' Looks the token up in the given token set. When that yields nothing, the INFO tokens listed
    ''' below fall back to fixed English help text and any other token yields an empty string, so
    ''' the result is never Nothing.
    ''' </summary>
    Public Function GetExtendedToken(ByVal sToken As String, oLanguageTokens As LanguageTokens) As String

        GetExtendedToken = oLanguageTokens.GetTokenValue(sToken, False)
        ' The fallback strings contain <br/> markup and are inserted unescaped into the card HTML
        ' by GetServiceItemHTML.
        If String.IsNullOrEmpty(GetExtendedToken) Then 'Default to some help text
            Select Case sToken
                Case "[ME_TXT-INFO_APPLE]"
                    Return ("Apple devices can be automatically configured for ActiveSync or IMAP/SMTP/CalDAV and CardDAV via the web browser.<br/>To configure your device, simply open the following URL in the browser on your Apple device.")
                Case "[ME_TXT-INFO_EMAIL]"
                    Return ("CylaTia allows desktop e-mail and mobile devices to access messages and folders using standard protocols like IMAP, SMTP and POP3.")
                Case "[ME_TXT-INFO_WEBMAIL]"
                    Return ("Web Mail allows access to your mailbox via desktop and mobile web browsers.")
                Case "[ME_TXT-INFO_WEBADMIN]"
                    Return ("Web Administration allows you to create and manage mailboxes via desktop and mobile web browsers.")
                Case "[ME_TXT-INFO_MAPI]"
                    Return ("CylaTia's Connector for Microsoft Outlook allows desktop users to seamlessly store their messages, contacts, calendar and tasks in the cloud. <br/>You can download the connector from http://www.vendor.example/download and configure it with the following settings.")
                Case "[ME_TXT-INFO_ICS]"
                    Return ("ICS sharing allows computers and mobile devices to remotely access any calendars published by mailbox owners.<br/>Mail users are able to publish their calendars (via ICS) to the CylaTia Server; where it can be accessed by other mail users.")
                Case "[ME_TXT-INFO_CALDAV]"
                    Return ("CalDAV allows computers and mobile devices to remotely access calendar appointments.")
                Case "[ME_TXT-INFO_CARDDAV]"
                    Return ("CardDAV allows computers and mobile devices to remotely access mailbox contacts.")
                Case "[ME_TXT-INFO_AS]"
                    Return ("Exchange ActiveSync is the premium solution for managing your messaging, contacts, appointments, etc across multiple devices. It allows you to fully integrate the messaging, contacts, appointments on your device with the cloud.")
                Case "[ME_TXT-INFO_WEBDAV]"
                    Return ("WebDAV allows computers and mobile devices to access files and folders (requires a DAV enabled web browsers or DAV client software).")
                Case "[ME_TXT-INFO_SYNCML]"
                    Return ("SyncML provides a means for client devices (such as mobile phones, PDA’s etc.) to synchronize contacts, calendar and tasks with the cloud.<br/><br/>All that is needed on the client device with SyncML support (which most mobile phones today will have).")
            End Select

            ' Reached only for tokens not listed above, so an unknown token with no translation
            ' renders as nothing rather than as its key.
            GetExtendedToken = ""
        End If

    End Function

    ''' <summary>
    ''' Builds the path from the registry application directory plus a fixed file name with the
    ''' language code before ".map". For example, Session("lang") = "de" ends the path in
    ''' "-tokens-de.map", and a missing language ends it in "-tokens-en.map".
    ''' </summary>
    Public Function GetTokenFilePath() As String

        Dim sLang As String = Session("lang")
        If String.IsNullOrEmpty(sLang) Then
            sLang = "en" 'No selection, so attempt to load in English (if the customer has installed tokens file)
        End If

        Return RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory", "", "") + "\Webmail-Mondo.net-tokens-" + sLang + ".map"
    End Function

    ''' <summary>
    ''' The title is the [ME_TXT-Services] token; the token set is created here on first use and
    ''' kept in the field for later calls.
    ''' </summary>
    Public Function GetPageTitle() As String
        If oLanguageTokens Is Nothing Then
            oLanguageTokens = New LanguageTokens("Webmail", Session("lang"), True)
            oLanguageTokens.LanguageManager = Application("LanguageManager")
        End If

        Return oLanguageTokens.GetTokenValue("[ME_TXT-Services]", True)
    End Function

    ''' <summary>
    ''' Renders one service card: a heading, the description, an optional two-column details table,
    ''' an optional "more" button, then a final pass that substitutes every Replacements key
    ''' anywhere in the card. Settings values are placeholders such as &lt;%=IMAP.Port%&gt;. Any
    ''' placeholder without a Replacements entry stays as literal text, which is why GetServicesHTML
    ''' checks for the service's placeholder keys before calling this.
    ''' </summary>
    Public Function GetServiceItemHTML(szServiceName As String, Content As String, Optional Settings As NonKeyedDictionary = Nothing, Optional sMoreURL As String = Nothing, Optional ClassName As String = Nothing, Optional ByVal Replacements As Dictionary(Of String, String) = Nothing) As String
        ' A fresh token set per card, separate from the cached field.
        Dim oLanguageTokens As New LanguageTokens("Webmail", Session("lang"), True)
        oLanguageTokens.LanguageManager = Application("LanguageManager")

        Dim sHTML As String = ""
        Dim sURL As String = ""

        'Logo and service name
        sHTML = "<div class=""services_item""><h1>"
        ' A ClassName wraps the name in an anchor carrying that CSS class, for example "caldav"
        ' for the CalDAV card; without one the name is plain heading text.
        If Not String.IsNullOrEmpty(ClassName) Then 'Add a background icon to the service name
            sHTML = sHTML + "<a class=""" + ClassName + """" + " href=""" + sURL + """" + ">" + szServiceName + "</a>"
        Else
            sHTML = sHTML + szServiceName
        End If
        sHTML = sHTML + "</h1>"

        'Description content
        sHTML = sHTML + GetExtendedToken(Content, oLanguageTokens)

        'Optional settings
        If Settings.LongCount > 0 Then
            ' Two line breaks separate the description text from the details table.
            sHTML = sHTML + "<br/><br/>"
            sHTML = sHTML + "<div class=""dataTable_shell""><table" & " class=""dataTable_listTable"">"
            ' The table's first row is a full-width heading taken from the [ME_TXT-Details] token.
            sHTML = sHTML + "<tr><td colspan=""2""><h2>" + oLanguageTokens.GetTokenValue("[ME_TXT-Details]", True) + "</h2></td></tr>"
            For Each kv As KeyValuePair(Of String, String) In Settings.arrData
                ' An entry with a value becomes a label/value row. The key is translated into the
                ' label and given a trailing colon, and the value is emitted raw so its
                ' placeholder can be replaced at the end.
                If Not String.IsNullOrEmpty(kv.Value) Then
                    sHTML = sHTML + "<tr><td class=""dataTable_listTable_label"">" + oLanguageTokens.GetTokenValue(kv.Key, True) + ":</td>" +
                                        "<td>" + kv.Value + "</td></tr>"
                Else
                    ' An entry with an empty value becomes a full-width h3 row; GetServicesHTML
                    ' uses this for the [ME_TXT-IMAP], [ME_TXT-POP] and [ME_TXT-SMTP] section
                    ' headings inside the e-mail card.
                    sHTML = sHTML + "<tr><td colspan=""2""><h3>" + oLanguageTokens.GetTokenValue(kv.Key, True) + "</h3></td></tr>"
                End If
            Next
            sHTML = sHTML + "</table></div>"
        End If

        'URL link to more information
        If Not String.IsNullOrEmpty(sMoreURL) Then
            ' The button label is the [ME_TXT-More] token, and the link opens in a window targeted
            ' "_new".
            sHTML = sHTML + "<br/><a class='bttn_flat lightgrey' href='" + sMoreURL + "' target='_new'>" + oLanguageTokens.GetTokenValue("[ME_TXT-More]", True) + "</a>"
        End If

        sHTML = sHTML + "</div>"

        'Some replacements can occur at HTML generate
        If Not Replacements Is Nothing Then
            ' Substitution runs on the finished card, so placeholders in the description, the
            ' table values and the link all resolve. For example,
            ' "<%=Account.Mailbox%>@<%=Account.Postoffice%>" with mailbox "jo" and postoffice
            ' "sales" becomes "jo@sales". Each key is a plain string replace applied in dictionary
            ' enumeration order.
            For Each kv As KeyValuePair(Of String, String) In Replacements
                sHTML = sHTML.Replace(kv.Key, kv.Value)
            Next
        End If

        Return sHTML
    End Function

    ''' <summary>
    ''' ActiveSync counts as enabled only when the registry value is exactly 1, while the DAV,
    ''' SyncML and file switches below treat any non-zero value as on. A missing value reads as 0 in
    ''' every case.
    ''' </summary>
    Public Function EASEnabled() As Boolean
        Return (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "ActiveSync", 0, "") = 1)
    End Function

    ''' <summary>
    ''' Reads the CalDAV switch under Services\HTTPMail; the default of 0 keeps the service off
    ''' until the value is set.
    ''' </summary>
    Public Function CalDAVEnabled() As Boolean
        Return (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\HTTPMail", "CalDAV Status", 0, "") <> 0)
    End Function

    ''' <summary>
    ''' Same pattern as CalDAVEnabled, for the CardDAV Status value.
    ''' </summary>
    Public Function CardDAVEnabled() As Boolean
        Return (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\HTTPMail", "CardDAV Status", 0, "") <> 0)
    End Function

    ''' <summary>
    ''' Same pattern, for the SyncML Status value.
    ''' </summary>
    Public Function SyncMLEnabled() As Boolean
        Return (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\HTTPMail", "SyncML Status", 0, "") <> 0)
    End Function

    ''' <summary>
    ''' Same pattern, for the File Root Enabled value that gates the WebDAV card.
    ''' </summary>
    Public Function MyFilesEnabled() As Boolean
        Return (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\HTTPMail", "File Root Enabled", 0, "") <> 0)
    End Function

    Public Function FormatURL(ByVal sProtocol As String, ByVal Port As Integer, ByVal bSSL As Boolean, ByVal sHost As String, ByVal Suffix As String) As [String]
        Dim sURL As [String] = ""
        Dim szExtendport As String = ""
        If bSSL Then
            If sProtocol.ToLower() = "http" Then
                sProtocol = "https"
            End If

            If Port <> 443 Then
                szExtendport = ":" + Port.ToString()
            End If
        Else
            If Port <> 80 Then
                szExtendport = ":" + Port.ToString()
            End If
        End If

        ' Suffix is appended as given, so callers pass it with a leading slash.
        sURL = sProtocol + "://" + sHost + szExtendport + Suffix
        Return sURL
    End Function

    ''' <summary>
    ''' Returns the stored value, or Nothing when the key is absent, because TryGetValue resets its
    ''' output on a miss. Callers pass the port text straight into FormatURL's Integer parameter
    ''' through VB's implicit conversion.
    ''' </summary>
    Private Function GetSecureAttribute(ByRef Replacements As Dictionary(Of String, String), ByVal szName As String) As String

        Dim szValue As String = ""
        Replacements.TryGetValue(szName, szValue)
        Return szValue
    End Function

    ''' <summary>
    ''' Maps the app-relative path to disk and checks for the file; any mapping error, such as an
    ''' invalid path, counts as not present instead of propagating.
    ''' </summary>
    Private Function IsServiceExist(ByVal szTargetServiceFileAspx As String) As Boolean

        Dim fileExists As Boolean = False
        Try
            fileExists = File.Exists(Server.MapPath(szTargetServiceFileAspx))
        Catch ex As Exception
            fileExists = False
        End Try

        Return fileExists
    End Function

    ''' <summary>
    ''' Resolves the domain for a postoffice. A dotted account name is tried as a domain first;
    ''' otherwise the part after "@" in the mailbox's reply address is used. If neither gives a
    ''' name, a lookup filtered by account name runs. An empty account returns String.Empty without
    ''' touching the domain store.
    ''' </summary>
    Private Function GetDomain(ByVal sAccount As String, Optional ByVal sMailbox As String = Nothing) As String

        If Not String.IsNullOrEmpty(sAccount) Then
            Using oDomain As New CylaTia.Administration.Domain()
                ' Every search field is set explicitly before FindFirstDomain runs; AccountName
                ' and Status = 1 are the fixed criteria, and DomainName is filled in below.
                oDomain.DomainName = ""
                oDomain.AccountName = sAccount
                oDomain.AliasMode = -1
                oDomain.AliasName = ""
                oDomain.DomainRedirectionHosts = ""
                oDomain.DomainRedirectionStatus = -1
                oDomain.Host = ""
                oDomain.PollForMessages = -1
                oDomain.UpStreamHost = ""
                oDomain.Status = 1

                If sAccount.Contains(".") Then 'The postoffice name may be a domain name
                    oDomain.DomainName = sAccount
                    ' Any result other than 1 counts as no match, which clears the name so the
                    ' account-based lookup at the end runs.
                    If oDomain.FindFirstDomain() <> 1 Then
                        oDomain.DomainName = ""
                    End If
                ElseIf Not String.IsNullOrEmpty(sMailbox) Then 'Take the domain from the mailbox reply address
                    Dim sReplyAddress As String = Options.GetReplyAddress(sAccount, sMailbox)
                    If Not String.IsNullOrEmpty(sReplyAddress) Then
                        Try
                            oDomain.DomainName = Split(sReplyAddress, "@")(1)
                        Catch ex As Exception
                            oDomain.DomainName = ""
                        End Try
                    End If
                End If

                ' AndAlso short-circuits, so the account-based lookup runs only when no name was
                ' found. A failed lookup yields an empty string; a successful one returns whatever
                ' DomainName the lookup leaves on the object.
                If String.IsNullOrEmpty(oDomain.DomainName) AndAlso oDomain.FindFirstDomain() <> 1 Then
                    oDomain.DomainName = ""
                End If

                GetDomain = oDomain.DomainName
            End Using
        Else
            GetDomain = String.Empty
        End If
    End Function

    Public Function ShowLogo() As Boolean
        Return False
    End Function

    Private Function IsDomainHasEnabledAndPublicAutoDiscover(ByVal sServerName As String) As Boolean

        Dim szUrl As String = "https://" + sServerName + "/Autodiscover/Autodiscover.xml"
        Dim obj As SocketServiceResult = SendHTTPSRequest(szUrl, "POST", "")
        If obj.Status = 1 Then
            Return True
        End If

        szUrl = "https://autodiscover." + sServerName + "/Autodiscover/Autodiscover.xml"
        obj = SendHTTPSRequest(szUrl, "POST", "")

        If obj.Status = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds the ServerAddress, Port and SSL placeholders for one prefix. For example, prefix
    ''' "IMAP", port 993 and SSL on give &lt;%=IMAP.Port%&gt; = "993" and &lt;%=IMAP.SSL%&gt; =
    ''' "Yes". The address always comes from the request's SERVER_NAME, not from szServerName.
    ''' Dictionary.Add raises on an existing key, so each prefix may be added only once per
    ''' Replacements.
    ''' </summary>
    Private Sub _DetectSettings(ByRef Replacements As Dictionary(Of String, String), szPrefix As String, szServerName As String, ByVal szListenPort As Integer, bListenPortSSL As Boolean)
        Replacements.Add("<%=" + szPrefix + ".ServerAddress%>", Request.ServerVariables("SERVER_NAME"))
        Replacements.Add("<%=" + szPrefix + ".Port%>", szListenPort)
        Replacements.Add("<%=" + szPrefix + ".SSL%>", IIf(bListenPortSSL, "Yes", "No"))
    End Sub

    ''' <summary>
    ''' Fallback used when no protocol-settings XML loaded: it reads each service's listen port and
    ''' SSL flag from the registry, probes the host named in the request, and adds placeholders only
    ''' for services that answer. Registry defaults are HTTP mail on 8080, IMAP on 143, SMTP on 25
    ''' and POP on 110, all without SSL.
    ''' </summary>
    Public Sub DetectSettings(ByRef Replacements As Dictionary(Of String, String), Optional sAccount As String = "", Optional sMailbox As String = "")
        Dim lListenPortHTTPMail As Long = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\HTTPMail", "Listen Port", 8080, "")
        ' This flag is later compared with 1, so only the value 1 selects https for the HTTP mail
        ' probes. The IMAP, SMTP and POP flags below treat any non-zero value as SSL.
        Dim lListenPortSSLHTTPMail As Long = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\HTTPMail", "Listen Port SSL Enabled", 0, "")

        Dim bListenPortSSLIMAP As Boolean
        Dim lListenPortIMAP As Long = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\IMAP", "Listen Port", 143, "")
        bListenPortSSLIMAP = IIf(RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\IMAP", "Listen Port SSL Enabled", 0, "") = 0, False, True)

        Dim lListenPortSMTP As Long = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Listen Port", 25, "")
        Dim bListenPortSSLSMTP As Boolean = IIf(RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Connectors\SMTP", "Listen Port SSL Enabled", 0, "") = 0, False, True)

        Dim bListenPortSSLPOP As Boolean
        Dim lListenPortPOP As Long = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\POP", "Listen Port", 110, "")
        bListenPortSSLPOP = IIf(RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\POP", "Listen Port SSL Enabled", 0, "") = 0, False, True)

        Dim result As SocketServiceResult = Nothing

        ' Each probe sends no data. A plain service counts as up once it sends a greeting within
        ' the timeout. An SSL service counts as up if it sends data after the handshake or if the
        ' handshake itself fails authentication.
        result = SendSocketServiceRequest(Request.ServerVariables("SERVER_NAME"), lListenPortIMAP, bListenPortSSLIMAP, "")
        If result.Status = 1 Then
            _DetectSettings(Replacements, "IMAP", Request.ServerVariables("SERVER_NAME"), lListenPortIMAP, bListenPortSSLIMAP)
        End If

        result = SendSocketServiceRequest(Request.ServerVariables("SERVER_NAME"), lListenPortSMTP, bListenPortSSLSMTP, "")
        If result.Status = 1 Then
            _DetectSettings(Replacements, "SMTP", Request.ServerVariables("SERVER_NAME"), lListenPortSMTP, bListenPortSSLSMTP)
        End If

        result = SendSocketServiceRequest(Request.ServerVariables("SERVER_NAME"), lListenPortPOP, bListenPortSSLPOP, "")
        If result.Status = 1 Then
            _DetectSettings(Replacements, "POP", Request.ServerVariables("SERVER_NAME"), lListenPortPOP, bListenPortSSLPOP)
        End If

        If CalDAVEnabled() Then
            Dim url As String = FormatURL("http", lListenPortHTTPMail, lListenPortSSLHTTPMail = 1, Request.ServerVariables("SERVER_NAME"), "/calendar")
            result = SendHTTPSRequest(url, "POST", "")
            If result.Status = 1 Then
                _DetectSettings(Replacements, "CalDAV", Request.ServerVariables("SERVER_NAME"), lListenPortHTTPMail, lListenPortSSLHTTPMail = 1)
            End If
        End If

        If CardDAVEnabled() Then
            Dim url As String = FormatURL("http", lListenPortHTTPMail, lListenPortSSLHTTPMail = 1, Request.ServerVariables("SERVER_NAME"), "/contacts")
            result = SendHTTPSRequest(url, "POST", "")
            If result.Status = 1 Then
                _DetectSettings(Replacements, "CardDAV", Request.ServerVariables("SERVER_NAME"), lListenPortHTTPMail, lListenPortSSLHTTPMail = 1)
            End If
        End If

        If SyncMLEnabled() Then
            ' GetServicesHTML gates the SyncML card on <%=SyncML.URL%>, which it derives from the
            ' CalDAV entries rather than from the SyncML keys added here.
            Dim url As String = FormatURL("http", lListenPortHTTPMail, lListenPortSSLHTTPMail = 1, Request.ServerVariables("SERVER_NAME"), "/SyncML")
            result = SendHTTPSRequest(url, "POST", "")
            If result.Status = 1 Then
                _DetectSettings(Replacements, "SyncML", Request.ServerVariables("SERVER_NAME"), lListenPortHTTPMail, lListenPortSSLHTTPMail = 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the ActiveSync placeholders from two registry values when no mobilesync XML exists;
    ''' nothing is probed. Mode 1 prefixes the configured value to the server name ("eas" and
    ''' "example.org" give "eas.example.org"), mode 2 uses the configured value alone, and any other
    ''' mode uses the server name. An empty host adds nothing, so no ActiveSync card appears.
    ''' </summary>
    Private Function DetectEASSettings(ByRef Replacements As Dictionary(Of String, String), Optional ByVal sServerName As String = "") As Boolean

        Dim AutoDiscoverDetectionMode As Long = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Reporting Mode", 0, "")
        Dim AutoDiscoverDomainValue As String = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Domain Value", "", "")
        Dim DetectedHost As [String] = ""

        Select Case AutoDiscoverDetectionMode
            Case 1 'Use the AutoDiscover Domain Value as a prefix to the domain name
                DetectedHost = String.Format("{0}.{1}", AutoDiscoverDomainValue, sServerName)
            Case 2 'Just report the value specified in the AutoDiscover Domain Value
                DetectedHost = AutoDiscoverDomainValue
            Case Else 'Use the exact domain name as the detected host (and default if the registry key is not yet set)
                DetectedHost = sServerName
        End Select

        ' An exception from any Add, for example a key already present, stops the remaining adds
        ' and is discarded, leaving the keys added before it in place.
        Try
            If Not String.IsNullOrEmpty(DetectedHost) Then

                Dim bSSL As Boolean = (RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia", "AutoDiscover Report SSL", 0, "") = 1)
                Replacements.Add("<%=EAS.SSL%>", If(bSSL, "Yes", "No"))

                ' The reported port follows only the SSL reporting switch: 443 when it is 1,
                ' otherwise 80.
                Dim lPort As Long = IIf(bSSL, 443, 80)
                Replacements.Add("<%=EAS.Port%>", lPort)

                Replacements.Add("<%=EAS.ServerAddress%>", DetectedHost)
            End If
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Assembles every card for the signed-in user, whose postoffice and mailbox come from Session
    ''' AUTH_ACCOUNT and AUTH_USERNAME. Replacements is filled in a fixed order: protocol settings
    ''' first, then ActiveSync, then account names and derived URLs. Cards are built last because
    ''' each one substitutes from the dictionary as it stands when the card is built. Add raises on
    ''' a duplicate key, so each key may be added only once.
    ''' </summary>
    Public Function GetServicesHTML() As String

        Dim szServicesHTML As String = ""
        Dim sAccount As String = Session("AUTH_ACCOUNT"), sMailbox As String = Session("AUTH_USERNAME")

        'Get a dictionary of replacements to show settings appropriate to the user
        Dim Replacements As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ' An empty domain skips the per-domain file and goes straight to the "$any.xml" default.
        Dim sDomain As String = GetDomain(sAccount, sMailbox)
        Dim autoDiscoverResponseDoc As XDocument = Nothing
        If Not String.IsNullOrEmpty(sDomain) Then
            Try
                ' The per-domain file is named after the domain, so "example.org" loads
                ' "example.org.xml" from the AutoDiscover folder. A missing or malformed file is
                ' treated the same as having no domain.
                autoDiscoverResponseDoc = XDocument.Load(Common.GetMailConfigDirectory("") + "\AutoDiscover\outlook\" + sDomain + ".xml")
            Catch ex As Exception
                autoDiscoverResponseDoc = Nothing
            End Try
        End If

        'if the response is null, then attempt to load the default schema file s
        If autoDiscoverResponseDoc Is Nothing Then
            Try
                autoDiscoverResponseDoc = XDocument.Load(Common.GetMailConfigDirectory("") + "\AutoDiscover\outlook\$any.xml")
            Catch ex As Exception
                autoDiscoverResponseDoc = Nothing
            End Try
        End If

        If Not autoDiscoverResponseDoc Is Nothing Then
            ' FirstNode is the root element unless the file begins with a comment or processing
            ' instruction; it reaches the XElement parameter through implicit conversion.
            ParseOutlookSchemaResponse(Replacements, autoDiscoverResponseDoc.FirstNode)
        Else 'No schema file present, so attempt to detect the settings automatically
            ' When a settings file loads, no probing happens, so the file alone decides which of
            ' IMAP, POP, SMTP, CalDAV and CardDAV have placeholders.
            DetectSettings(Replacements, "", "")
        End If

        ' Cleared so the ActiveSync lookup below cannot reuse the document loaded above.
        autoDiscoverResponseDoc = Nothing
        If (EASEnabled()) Then

            ' Same per-domain-then-default order as above, in the mobilesync folder; the
            ' registry-based settings are used only when both files are missing or unreadable.
            If Not String.IsNullOrEmpty(sDomain) Then
                Try
                    autoDiscoverResponseDoc = XDocument.Load(Common.GetMailConfigDirectory("") + "\AutoDiscover\mobilesync\" + sDomain + ".xml")
                Catch ex As Exception
                    autoDiscoverResponseDoc = Nothing
                End Try
            End If

            'if the response is null, then attempt to load the default schema file s
            If autoDiscoverResponseDoc Is Nothing Then
                Try
                    autoDiscoverResponseDoc = XDocument.Load(Common.GetMailConfigDirectory("") + "\AutoDiscover\mobilesync\$any.xml")
                Catch ex As Exception
                    autoDiscoverResponseDoc = Nothing
                End Try
            End If

            If Not autoDiscoverResponseDoc Is Nothing Then 'Load in schema to look for message stores
                ParseActiveSyncSchemaResponse(Replacements, autoDiscoverResponseDoc.FirstNode)
            Else 'No schema file present, so attempt to detect the settings automatically
                DetectEASSettings(Replacements, sDomain)
            End If

        End If

        ' The account placeholders feed the Username rows. Mailbox "jo" and postoffice "sales"
        ' render as "jo@sales" in the DAV cards and as "sales\jo" in the ActiveSync card.
        Replacements.Add("<%=Account.Postoffice%>", sAccount)

        Replacements.Add("<%=Account.Mailbox%>", sMailbox)

        If Replacements.ContainsKey("<%=CalDAV.ServerAddress%>") Then
            Replacements.Add("<%=CalDAV.URL%>", FormatURL("http", GetSecureAttribute(Replacements, "<%=CalDAV.Port%>"), GetSecureAttribute(Replacements, "<%=CalDAV.SSL%>") = "Yes", GetSecureAttribute(Replacements, "<%=CalDAV.ServerAddress%>"), "/calendar"))
            Replacements.Add("<%=SyncML.URL%>", FormatURL("http", GetSecureAttribute(Replacements, "<%=CalDAV.Port%>"), GetSecureAttribute(Replacements, "<%=CalDAV.SSL%>") = "Yes", GetSecureAttribute(Replacements, "<%=CalDAV.ServerAddress%>"), "/syncml"))
            Replacements.Add("<%=WebDAV.URL%>", FormatURL("http", GetSecureAttribute(Replacements, "<%=CalDAV.Port%>"), GetSecureAttribute(Replacements, "<%=CalDAV.SSL%>") = "Yes", GetSecureAttribute(Replacements, "<%=CalDAV.ServerAddress%>"), "/myfiles"))
            Replacements.Add("<%=ICS.URL%>", FormatURL("http", GetSecureAttribute(Replacements, "<%=CalDAV.Port%>"), GetSecureAttribute(Replacements, "<%=CalDAV.SSL%>") = "Yes", GetSecureAttribute(Replacements, "<%=CalDAV.ServerAddress%>"), "/calendars/" + sMailbox + "@" + sAccount))
        End If

        If Replacements.ContainsKey("<%=CardDAV.ServerAddress%>") Then
            Replacements.Add("<%=CardDAV.URL%>", FormatURL("http", GetSecureAttribute(Replacements, "<%=CardDAV.Port%>"), GetSecureAttribute(Replacements, "<%=CardDAV.SSL%>") = "Yes", GetSecureAttribute(Replacements, "<%=CardDAV.ServerAddress%>"), "/contacts"))
        End If

        ' A card needs both the user's access as reported by Features.HasAccessToService and the
        ' service's ServerAddress placeholder.
        If Features.HasAccessToService(sAccount, sMailbox, "ActiveSync", True) Then
            If Replacements.ContainsKey("<%=EAS.ServerAddress%>") Then
                szServicesHTML = szServicesHTML + GetServiceItemHTML("ActiveSync", "[ME_TXT-INFO_AS]", MEHTTP_DETAILS_AS, "https://www.vendor.example?Keyword=ActiveSync", "eas", Replacements)
            End If
        End If

        If Features.HasAccessToService(sAccount, sMailbox, "MAPI", True) Then
            If Replacements.ContainsKey("<%=MAPI.ServerAddress%>") Then
                szServicesHTML = szServicesHTML + GetServiceItemHTML("MAPI", "[ME_TXT-INFO_MAPI]", MEHTTP_DETAILS_MAPI, "https://www.vendor.example?Keyword=MAPI", "mapi", Replacements)
            End If
        End If

        ' Collects the rows for one combined e-mail card. Each protocol is introduced by a heading
        ' entry with an empty value, and the Server, Port and SSL label keys repeat under each
        ' heading.
        Dim EmailSettings As New NonKeyedDictionary
        If Features.HasAccessToService(sAccount, sMailbox, "IMAP", True) Then
            If Replacements.ContainsKey("<%=IMAP.ServerAddress%>") Then
                EmailSettings.Add("[ME_TXT-IMAP]", "")
                EmailSettings.Add("[ME_TXT-Server]", "<%=IMAP.ServerAddress%>")
                EmailSettings.Add("[ME_TXT-Port]", "<%=IMAP.Port%>")
                EmailSettings.Add("[ME_TXT-SSL]", "<%=IMAP.SSL%>")
            End If
        End If

        If Features.HasAccessToService(sAccount, sMailbox, "POP", True) Then
            If Replacements.ContainsKey("<%=POP.ServerAddress%>") Then
                EmailSettings.Add("[ME_TXT-POP]", "")
                EmailSettings.Add("[ME_TXT-Server]", "<%=POP.ServerAddress%>")
                EmailSettings.Add("[ME_TXT-Port]", "<%=POP.Port%>")
                EmailSettings.Add("[ME_TXT-SSL]", "<%=POP.SSL%>")
            End If
        End If

        ' SMTP rows are added only when IMAP or POP rows already exist, so a server offering only
        ' SMTP shows no e-mail card.
        If EmailSettings.LongCount > 0 Then
            If Features.HasAccessToService(sAccount, sMailbox, "SMTP", True) Then
                If Replacements.ContainsKey("<%=SMTP.ServerAddress%>") Then
                    EmailSettings.Add("[ME_TXT-SMTP]", "")
                    EmailSettings.Add("[ME_TXT-Server]", "<%=SMTP.ServerAddress%>")
                    EmailSettings.Add("[ME_TXT-Port]", "<%=SMTP.Port%>")
                    EmailSettings.Add("[ME_TXT-SSL]", "<%=SMTP.SSL%>")
                End If
            End If
            szServicesHTML = szServicesHTML + GetServiceItemHTML("EMail", "[ME_TXT-INFO_EMAIL]", EmailSettings, "https://www.vendor.example/Tools/AutoDiscover/ClientConfiguration.asp", "mapi", Replacements)
        End If

        'Attempt to determine the mobile sync URL
        Dim MobileSyncURL = "/Mobile/clients.aspx"
        ' SSL for the mobile URL follows the current request: it is on only when the HTTPS server
        ' variable is "on", compared case-insensitively.
        Dim bSSL As Boolean = (Not String.IsNullOrEmpty(Request.ServerVariables("HTTPS")) AndAlso (Request.ServerVariables("HTTPS").ToLower() = "on"))
        ' The mobile card needs clients.aspx to exist on disk under the app root and needs either
        ' IMAP or ActiveSync settings.
        If (IsServiceExist(MobileSyncURL)) AndAlso (Replacements.ContainsKey("<%=IMAP.ServerAddress%>") Or Replacements.ContainsKey("<%=EAS.ServerAddress%>")) Then
            Replacements.Add("<%=Apple.URL%>", FormatURL("http", Request.ServerVariables("SERVER_PORT"), bSSL, Request.ServerVariables("SERVER_NAME"), WebPath.GetVirtualDirectoryName(Request, "", "/mewebmail") + MobileSyncURL))
            ' The card's "more" button points to the same URL that the details table shows.
            szServicesHTML = szServicesHTML + GetServiceItemHTML("Apple IOS/OSX", "[ME_TXT-INFO_APPLE]", MEHTTP_DETAILS_APPLE, GetSecureAttribute(Replacements, "<%=Apple.URL%>"), "webdav", Replacements)
        End If

        ' The CalDAV and ICS cards share the CalDAV switch and placeholders and are added
        ' together, without a Features.HasAccessToService check.
        If CalDAVEnabled() Then
            If Replacements.ContainsKey("<%=CalDAV.ServerAddress%>") Then
                szServicesHTML = szServicesHTML + GetServiceItemHTML("CalDAV", "[ME_TXT-INFO_CALDAV]", MEHTTP_DETAILS_CALDAV, "https://www.vendor.example?Keyword=CalDAV", "caldav", Replacements)
                szServicesHTML = szServicesHTML + GetServiceItemHTML("ICS Publishing", "[ME_TXT-INFO_ICS]", MEHTTP_DETAILS_ICS, "https://www.vendor.example?Keyword=ICS", "caldav", Replacements)
            End If
        End If

        If CardDAVEnabled() Then
            If Features.HasAccessToService(sAccount, sMailbox, "CardDAV", True) Then
                If Replacements.ContainsKey("<%=CardDAV.ServerAddress%>") Then
                    szServicesHTML = szServicesHTML + GetServiceItemHTML("CardDAV", "[ME_TXT-INFO_CARDDAV]", MEHTTP_DETAILS_CARDDAV, "https://www.vendor.example?Keyword=CardDAV", "carddav", Replacements)
                End If
            End If
        End If

        If SyncMLEnabled() Then
            ' <%=SyncML.URL%> exists only when CalDAV placeholders were found, so this card also
            ' depends on CalDAV settings.
            If Replacements.ContainsKey("<%=SyncML.URL%>") Then
                szServicesHTML = szServicesHTML + GetServiceItemHTML("SyncML", "[ME_TXT-INFO_SYNCML]", MEHTTP_DETAILS_SYNCML, "https://www.vendor.example?Keyword=syncML", "syncml", Replacements)
            End If
        End If

        If MyFilesEnabled() Then
            ' <%=WebDAV.URL%> is likewise derived from CalDAV settings, with the "/myfiles" path.
            If Replacements.ContainsKey("<%=WebDAV.URL%>") Then
                szServicesHTML = szServicesHTML + GetServiceItemHTML("WebDAV", "[ME_TXT-INFO_WEBDAV]", MEHTTP_DETAILS_WEBDAV, "https://www.vendor.example?Keyword=webDAV", "webdav", Replacements)
            End If
        End If

        ' An empty string when no card qualified.
        Return szServicesHTML
    End Function

    Public Function ParseActiveSyncSchemaResponse(ByRef Replacements As Dictionary(Of String, String), oXMLElement As XElement) As Boolean

        'Take the name space of the document
        Dim defaultNamespace As XNamespace = oXMLElement.Elements().[First]().Name.Namespace
        defaultNamespace = oXMLElement.Elements().[First]().Name.Namespace

        Dim FirstElement As XElement
        'Get the document name space
        ParseActiveSyncSchemaResponse = False
        FirstElement = oXMLElement.Descendants(defaultNamespace + "Url").FirstOrDefault()
        If Not FirstElement Is Nothing Then
            Dim AccountServer As Uri
            ' A Url value that is not an absolute URI raises UriFormatException to the caller.
            AccountServer = New Uri(FirstElement.Value)
            'Attempt to determine if it is SSL or not based on the Url
            Replacements.Add("<%=EAS.ServerAddress%>", AccountServer.Host)
            Replacements.Add("<%=EAS.Port%>", AccountServer.Port)
            Replacements.Add("<%=EAS.SSL%>", If(AccountServer.AbsoluteUri.ToUpper.StartsWith("HTTPS:"), "Yes", "No"))
        End If
    End Function

    ''' <summary>
    ''' Turns each Protocol element into placeholders named after its Type: Server becomes
    ''' ServerAddress, plus DomainName, SSL and Port. For example, Type IMAP with Server mail.host,
    ''' Port 993 and SSL on gives &lt;%=IMAP.ServerAddress%&gt; mail.host, &lt;%=IMAP.Port%&gt; 993
    ''' and &lt;%=IMAP.SSL%&gt; Yes. Every Protocol needs a Type child, and two Protocols with the
    ''' same Type raise on the duplicate Add. Returns True once the loop completes.
    ''' </summary>
    Public Function ParseOutlookSchemaResponse(ByRef Replacements As Dictionary(Of String, String), oXMLElement As XElement) As Boolean

        Dim defaultNamespace As XNamespace = oXMLElement.Elements().[First]().Name.Namespace
        Dim lPort As Integer, szName As String, t As XElement

        For Each element As XElement In oXMLElement.Descendants(defaultNamespace + "Protocol")

            szName = element.Element(defaultNamespace + "Type").Value
            lPort = 0

            t = Nothing
            t = element.Element(defaultNamespace + "Port")
            If Not t Is Nothing Then
                ' TryParse leaves lPort at 0 for a missing or non-numeric Port, and the Port key
                ' is still added below, so the card would show 0.
                Int32.TryParse(t.Value, lPort)
            End If

            t = element.Element(defaultNamespace + "DomainName")
            If Not t Is Nothing Then
                Replacements.Add(String.Format("<%={0}.DomainName%>", szName), t.Value)
            End If

            t = element.Element(defaultNamespace + "Server")
            If Not t Is Nothing Then
                Replacements.Add(String.Format("<%={0}.ServerAddress%>", szName), t.Value)
            End If

            t = element.Element(defaultNamespace + "SSL")
            If Not t Is Nothing Then
                ' Only the exact text "on" gives "Yes"; any other value, including "On", gives
                ' "No".
                Replacements.Add(String.Format("<%={0}.SSL%>", szName), If(t.Value = "on", "Yes", "No"))
            End If

            ' lPort is an Integer stored in a String dictionary through implicit conversion.
            Replacements.Add(String.Format("<%={0}.Port%>", szName), lPort)

        Next

        Return True
    End Function

    ''' <summary>
    ''' Reachability probe over raw TCP, optionally wrapped in TLS. Status 1 means the server sent
    ''' at least one byte or TLS authentication failed, which still shows something is listening.
    ''' Any other outcome gives 0, including a refused connection, a timeout or zero bytes read. The
    ''' client is closed in Finally on every path.
    ''' </summary>
    Private Function SendSocketServiceRequest(ByVal szHostName As String, ByVal port As Integer, bUseSSL As Boolean, Optional szInputData As String = "") As SocketServiceResult

        Dim client As New TcpClient()
        Dim returnObj As New SocketServiceResult
        Try

            client.Connect(szHostName, port)

            ' These timeouts apply to the write and read below, not to the Connect call above.
            client.SendTimeout = 4000 'Socket will timeout in 4 seconds if no response to the request is sent
            client.ReceiveTimeout = 4000

            ' VB array bounds are inclusive, so this buffer holds 100001 bytes; only the first
            ' iRead bytes are decoded.
            Dim Buffer(100000) As [Byte]
            Dim SendBuffer As [Byte]() = Encoding.ASCII.GetBytes(szInputData)
            Dim iRead As Integer

            returnObj.Status = 0

            If bUseSSL Then
                Using sslStream As New SslStream(client.GetStream())

                    ' Uses the default certificate checks, so an untrusted or mismatched
                    ' certificate raises AuthenticationException, which the Catch counts as
                    ' reachable.
                    sslStream.AuthenticateAsClient(szHostName)

                    'Send some insert data to the server to avoid the server closing the socket if no data is received initially
                    If Not String.IsNullOrEmpty(szInputData) Then
                        sslStream.Write(SendBuffer, 0, SendBuffer.Length)
                        sslStream.Flush()
                    End If

                    'wait for the response
                    iRead = sslStream.Read(Buffer, 0, client.ReceiveBufferSize)
                End Using

            Else
                ' In plain mode the input is written even when empty. A zero-length write sends
                ' nothing, so the read waits for the server to speak first.
                Dim Stream As NetworkStream = client.GetStream()

                'send data to the server
                Stream.Write(SendBuffer, 0, SendBuffer.Length)
                Stream.Flush()

                'wait for the response
                iRead = Stream.Read(Buffer, 0, client.ReceiveBufferSize)
            End If

            ' Decoded as ASCII. When iRead is 0 because the server closed the connection, the text
            ' is empty and Status stays 0.
            returnObj.ResponseData = Encoding.ASCII.GetString(Buffer, 0, iRead)

            If Not String.IsNullOrEmpty(returnObj.ResponseData) Then
                returnObj.Status = 1
            End If

        Catch ex As Exception
            If TypeOf ex Is AuthenticationException Then
                returnObj.Status = 1
            ElseIf TypeOf ex Is System.Security.Authentication.InvalidCredentialException Then
                returnObj.Status = 1
            Else
                returnObj.Status = 0
            End If
        Finally
            client.Close()
        End Try

        Return returnObj
    End Function

    ''' <summary>
    ''' HTTP(S) reachability probe with an empty body. A 200 response gives Status 1 and keeps any
    ''' body in ResponseData, and a 401 also gives 1 because it proves the endpoint exists. Other
    ''' HTTP errors and DNS, connection or TLS failures give 0.
    ''' </summary>
    Private Function SendHTTPSRequest(ByVal szURL As String, Optional ByVal httpVerb As String = "GET", Optional szInputData As String = "") As SocketServiceResult

        Dim responseData As String
        Dim HTTPSRequest As WebRequest, HTTPPageResponse As WebResponse
        Dim result As New SocketServiceResult
        result.Status = 0

        Try
            HTTPSRequest = WebRequest.Create(szURL)
            HTTPSRequest.Method = httpVerb 'Options, Get, Head, Post, Put, Delete, Trace, Connect:
            HTTPSRequest.ContentLength = 0

            HTTPPageResponse = HTTPSRequest.GetResponse()
            responseData = New StreamReader(HTTPPageResponse.GetResponseStream()).ReadToEnd()

            ' A success code other than 200, such as 204, reaches this line and still gives 0.
            result.Status = IIf(DirectCast(HTTPPageResponse, HttpWebResponse).StatusCode = HttpStatusCode.OK, 1, 0)
            HTTPPageResponse.Close()
            If Not String.IsNullOrEmpty(responseData) Then
                result.ResponseData = responseData
            End If

        Catch ex As WebException
            ' ex.Response is Nothing when no HTTP answer arrived, for example on a DNS or
            ' connection failure, and the check below handles that case.
            Dim webResponse As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
            If (Not webResponse Is Nothing AndAlso webResponse.StatusCode = HttpStatusCode.Unauthorized) Then
                result.Status = 1
            Else
                result.Status = 0
            End If
            If webResponse IsNot Nothing Then webResponse.Close()
        Catch ex As Exception
            result.Status = 0
        End Try

        Return result
    End Function

    Private Function ProcessActiveSyncLookupResult(ByVal szAccountMailbox As String, ByVal szAccountPostoffice As String, ByVal szAccountDomain As String, ByVal sServerName As String, ByVal bIsHTTPS As Integer, bIsSSL As Boolean) As String

        Return ""

    End Function

    ''' <summary>
    ''' Calls EnsureValidSession from the base page on every load of this page.
    ''' </summary>
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        EnsureValidSession()
    End Sub
End Class
