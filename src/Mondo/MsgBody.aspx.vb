#Region " -=<˜>=- Imports -=<˜>=- "
#Region " - Namespace Imports - "
Imports ARPDev.Core
Imports System.Web.UI
Imports System.Web
Imports System.IO
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports ARPDev.Core.Helper
Imports CylaTia.Appointments
Imports System.Text.RegularExpressions
#End Region

#End Region

Namespace Mondo
''' <summary>
''' Shows one mail message's body in the webmail reader. Page_Load works out the user, the folder
''' and whether remote images stay blocked, then loads the message through oMessage. It then either
''' writes a complete HTML document itself (when a Charset argument is present) or fills Body and
''' the public fields that the page markup reads. The other public functions are called from the
''' markup to build script and style strings from that state.
''' </summary>
Public Class MsgBody
    Inherits SecurePage


#Region " -=<˜>=- Page Variables -=<˜>=- "
#Region " - Public Variables - "
    ''' <summary>
    ''' GetAttachmentLink returns an empty string unless this is True.
    ''' </summary>
    Public Attachments As Boolean
    Public Subject As String
    ''' <summary>
    ''' Filled from session values in Page_Load; gPostoffice falls back to the POSTOFFICE session
    ''' value when AUTH_ACCOUNT is empty.
    ''' </summary>
    Public gUserName, gPassword, gPostoffice As String
    Public Received As String
    Public Importance As String
    Public CCRecipients As String
    Public BCCRecipients As String
    Public WebMailWebPath As String
    Public RelativeFolderPath As String
    ''' <summary>
    ''' Filled by getImageAttachments as a side effect of building the inline image list.
    ''' </summary>
    Public oAttachmentsDS As DataSet
    Public oWebmailOptions As CylaTia.Administration.Options
    Public FlagStatus As String
    ''' <summary>
    ''' HTML the page renders for the message. It comes from the cached session HTML_BODY, from the
    ''' loaded message, or from a summary built from a calendar item. It stays Nothing when no
    ''' MessageID is given or on postback.
    ''' </summary>
    Public Body As String
    Public BodyEncodingFormat As Integer
    Public MIMECharset As String
    ''' <summary>
    ''' Final image-blocking decision, after the system setting, the BlockImages argument and the
    ''' sender whitelist have all been applied.
    ''' </summary>
    Public mbBlockImages As Boolean
    Public oPaths As WebPath = New WebPath()
    Public Cmd As String
    Public MessageID As String
    Public TargetFolderPath As String
    ''' <summary>
    ''' Shared by Page_Load, GetPlaylistVideosJSArray and MessageHasYouTubeVideos, so the video
    ''' lookup in Page_Load must run before the markup calls those two.
    ''' </summary>
    Public oMessage As New CylaTia.Messages.MailMessage
    Public Result As Integer
    Public sFromAlias As String
    Public sFromEmail As String
    Public sCharset As String
    Public bDisplayHTMLMessages As Boolean
    Public bDisplayImagesInline As Boolean
    Public ToRecipients As String
    ''' <summary>
    ''' Page to return to; also kept in session so later requests without a Page argument reuse it.
    ''' </summary>
    Public gPage As String
    Public bAllowNewWindows As Boolean = False
    Public bIsNewWindow As Boolean = False
    Public bUseDeletedItemsFolder As Boolean
    ''' <summary>
    ''' The three values below come from uscAccess after CheckAccess has run.
    ''' </summary>
    Public mSelectedMailbox As String
    Public mSelectedPostoffice As String
    Public mAccess As String
    ''' <summary>
    ''' Either empty or "URI=&lt;encoded&gt;&amp;", so it can be added straight onto a query string
    ''' that ends in "?".
    ''' </summary>
    Public gURI As String
    Public oLanguageTokens As LanguageTokens
    Protected WithEvents uscAccess As uscAccess
    Public PreviewPaneEnabled As Boolean = False
    ''' <summary>
    ''' True only when both the license check and the registry option in CheckEmbedVideoLinksFeature
    ''' pass.
    ''' </summary>
    Public EmbedVideoLinks As Boolean = False

#End Region

#Region " - Public Constants - "

#End Region

#End Region

#Region " -=<˜>=- Page Constructors / Destructors -=<˜>=- "
    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Page_Load; uscAccess and the literal controls are expected to be wired up by
    ''' then.
    ''' </summary>
    Private Sub Page_Init(ByVal Sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

#Region " -=<˜>=- Page Events -=<˜>=- "
    ' ---------------------------------------------------------------------------
    '  Procedure  : GetSingleLong
    '  DateTime   : 2/25/2005 2:56:26 PM
    '  Purpose    : Returns a single long value from the querystring or form field set
    '  Inputs     : Request, query name, default return
    ' ---------------------------------------------------------------------------
    Private Function GetSingleLong(ByRef oRequest As HttpRequest, ByVal sQueryName As String, Optional ByVal lDefault As Long = 0) As Long
        ' Reads the argument as a string first; an empty or missing value skips conversion and
        ' falls to the default.
        Dim sTemp As String
        sTemp = SessionValidation.ParseArgument(oRequest, sQueryName, 0, "", True)
        If Not String.IsNullOrEmpty(sTemp) Then
            ' A value CLng cannot convert, such as "abc", raises an exception that is swallowed
            ' here, so the caller gets lDefault. "12" returns 12, and "12.7" rounds to 13.
            Try
                Return CLng(sTemp)
            Catch ex As Exception

            End Try
        End If
        ' Reached both for a missing argument and for a failed conversion.
        Return lDefault
    End Function


    ' ---------------------------------------------------------------------------
    '  Procedure  : Page_Load
    '  DateTime   : 1/13/2005 2:41:56 PM
    '  Purpose    : Prepare webpage for display
    '  Inputs     : Standard page load parameters
    ' ---------------------------------------------------------------------------
    Private Sub Page_Load(ByVal Sender As System.Object, ByVal E As System.EventArgs) Handles MyBase.Load
        Dim blockImages As Boolean
        Dim oOptions As New CylaTia.Administration.Options
        Dim oWebPath As New WebPath
        Dim sLoginPath As String

        'If the user isnt logged in, bung them back to login page..
        If Len(Session("AUTH_USERNAME")) <= 0 Then

            'Get the ME installation root path
            sLoginPath = oWebPath.GetLanguageRootPath(Request)
            ' The redirect happens only when a root path is found; if none is found, execution
            ' carries on with an empty user name.
            If Not (IsNothing(sLoginPath)) Then
                'Dereference our web path object
                oWebPath = Nothing
                Response.Redirect(sLoginPath & "Timeout.aspx")
            End If
        End If

        ' Worked out early because the video lookup at the end of Page_Load depends on it, on
        ' postbacks as well.
        EmbedVideoLinks = CheckEmbedVideoLinksFeature()

        ' A non-empty session value takes priority over the stored system option; only "1" counts
        ' as enabled.
        If Len(Session("AllowNewWindows")) > 0 Then
            bAllowNewWindows = Session("AllowNewWindows") = "1"
        Else
            bAllowNewWindows = CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows", "", "", Nothing) = "1"
        End If

        ' When new windows are allowed, the page is always treated as a new window; otherwise only
        ' an explicit NewWindow=1 argument sets it.
        If bAllowNewWindows Then
            bIsNewWindow = True
        ElseIf ParseRequestArgument("NewWindow", 0, "") = "1" Then
            bIsNewWindow = True
        End If

        ' Same order as above: the session value first, then the per-user system option, with "1"
        ' meaning the Deleted Items folder is used.
        If Len(Session("UseDeletedItemsFolder")) > 0 Then
            bUseDeletedItemsFolder = Session("UseDeletedItemsFolder") = "1"
        Else
            bUseDeletedItemsFolder = CylaTia.Administration.SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-UseDeletedItemsFolder", "", "", Nothing) = "1"
        End If

        ' Set up language tokens
        oLanguageTokens = New LanguageTokens("Webmail", Session("lang"), False)
        ' The language manager must be attached before GetTokenValue is used for the no-message
        ' text further down.
        oLanguageTokens.LanguageManager = Application("LanguageManager")

        ' The messageID of the message form which we want to get the meta info
        MessageID = ParseRequestArgument("ID", 1, "")

        ' The password and mailbox values are read here, but the message itself is opened later
        ' with the mailbox and postoffice chosen through uscAccess.
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")
        gPostoffice = Session("AUTH_ACCOUNT")
        If (gPostoffice = "") Then gPostoffice = Session("POSTOFFICE")

        ' Must run before the three reads below, which return the mailbox, postoffice and access
        ' list it settles.
        uscAccess.CheckAccess()
        mSelectedMailbox = uscAccess.SelectedMailbox
        mSelectedPostoffice = uscAccess.SelectedPostoffice
        mAccess = uscAccess.AccessList

        ' A URI argument takes precedence over Folder, and only then is gURI set; without either,
        ' the folder defaults to \Inbox.
        Dim sURI As String = ParseRequestArgument("URI", 4, "")
        If (sURI <> "") Then
            RelativeFolderPath = CylaTia.Administration.Security.GetResourceFromURI(sURI)
            gURI = "URI=" & Server.UrlEncode(sURI) & "&"
        Else
            RelativeFolderPath = ParseRequestArgument("Folder", 7, "\Inbox")
            gURI = ""
        End If
        ' Forward slashes are turned into backslashes, so "Inbox/Work" becomes "Inbox\Work".
        RelativeFolderPath = Replace(RelativeFolderPath, "/", "\")

        ' Page to return to
        gPage = ParseRequestArgument("Page", 0, "")
        ' An empty Page argument means the value saved in session is reused; a present one
        ' replaces it.
        If Len(gPage) <= 0 Then
            gPage = Session("Page")
        Else
            Session("Page") = gPage
        End If


        ' The system-wide setting decides whether the per-request BlockImages argument is even
        ' consulted; when the setting is off, images are never blocked here.
        blockImages = Common.GetBlockRemoteImages() = 1


        ' The argument defaults to "1", so blocking stays on unless the caller explicitly sends a
        ' value other than "1".
        If blockImages Then
            Try
                '------------------------------------------------------------------------------------
                ' This page is most likely called from MessageView ( in MondoWebmail.aspx )
                ' [ ME_ARG="BlockImages" ]
                ' So by default we need to set it to TRUE incase the argument is NOT passed to us
                ' 9/Nov/2004
                '------------------------------------------------------------------------------------
                ' Did they say wether or not to BLOCK the images.
                blockImages = (ParseRequestArgument("BlockImages", 2, "1") = "1")

                ' If the user has chosen in not to block the images then we want to clean the auth session variable
                ' that decides the behavior per "SITE". (Refer To GetContent.aspx)
                If Not blockImages Then
                    ' Dropping the cached body forces the message to be reloaded below, this time
                    ' with images.
                    Session("HTML_BODY") = Nothing
                End If
            Catch ex As Exception
                ' By default if we get errors, we want to set the mode to blockimages
                ' as safe as possible.
                blockImages = True
            End Try
        End If


        ' A whitelisted sender lifts the block: GetItem returning True (the sender address was
        ' found for this mailbox) sets blockImages to False.
        If (blockImages) Then

            Dim sSenderAddress = ParseRequestArgument("FROM", 17, "")
            If (Not String.IsNullOrEmpty(sSenderAddress)) Then
                Dim whiteList As CylaTia.Administration.Whitelist = New CylaTia.Administration.Whitelist
                With whiteList
                    .Account = Me.mSelectedPostoffice
                    .Mode = 0
                    .User = Me.mSelectedMailbox
                    .Value = sSenderAddress
                    blockImages = Not .GetItem()
                End With
            End If

        End If

        ' Stored for the markup after every override has been applied.
        mbBlockImages = blockImages

        ' The message is loaded only on the first request; on postback Body stays Nothing and the
        ' option flags keep their defaults.
        If Not Page.IsPostBack Then

            Dim t As Stopwatch = New Stopwatch
            t.Start()


            ' A non-empty Charset argument switches to raw mode: the body is written as a bare
            ' HTML document and the response ends. If GetMessage fails, control falls through to
            ' the normal path below.
            If (False = String.IsNullOrEmpty(ParseRequestArgument("Charset", 0, ""))) Then
                oWebmailOptions = New CylaTia.Administration.Options

                oMessage.MarkAsRead = -1
                oMessage.Postoffice = gPostoffice
                oMessage.UserName = mSelectedMailbox
                oMessage.Password = mSelectedPostoffice
                oMessage.MessageID = MessageID
                oMessage.RelativeFolderPath = RelativeFolderPath
                oMessage.MarkAsRead = -1

                ' The virtual directory name is needed so that links built inside the message body
                ' resolve under this installation.
                oMessage.ApplicationPath = WebPath.GetVirtualDirectoryName(Me.Request, "Mondo", Application("MEWebPath"))

                If (oMessage.GetMessage(True, True, False, True, True, True, blockImages, "")) Then
                    ' The response charset is taken from the message so the raw body bytes are
                    ' read correctly by the browser.
                    Response.Charset = oMessage.CharSet
                    Response.Write("<html>" + vbCrLf)
                    Response.Write("<head>" + vbCrLf)
                    Response.Write("<link rel=""stylesheet"" type=""text/css"" href=""" & Session("skin") & Features.GetSkinCSSFileName() & """>" & vbCrLf)
                    Response.Write("<meta name=""ROBOTS"" content=""NOINDEX,NOFOLLOW"">" + vbCrLf)
                    If Len(oMessage.CharSet) > 0 Then
                        Response.Write("<meta http-equiv=""Content-Type"" content=""text/html; charset=" & oMessage.CharSet & """>" + vbCrLf)
                    End If
                    Response.Write("</head>" + vbCrLf)
                    Response.Write("<body class=""ME_Messages"" marginheight=""0"" topmargin=""0"" leftmargin=""0"" rightmargin=""0"" marginwidth=""0"">")
                    Response.Write(oMessage.Body)
                    liImageAttachments.Text = getImageAttachments(oMessage)
                    Response.Write("</body>" + vbCrLf)
                    Response.Write("</html>")
                    ' Stops processing here, so nothing after this line runs and the page's own
                    ' markup is never rendered.
                    Response.End()
                End If
            End If

            ' Saved so the message list can restore its filter and sort order when the user goes
            ' back to it.
            Session("FilteredView") = ParseRequestArgument("FilteredView", 0, "")
            Session("SortMode") = ParseRequestArgument("SortMode", 0, "")

            Dim Duration As String
            Dim Description As String
            Dim Location As String
            Dim Summary As String
            Dim oCal As CylaTia.Appointments.AppointmentItem
            Dim sAttendees As String
            Dim sCalendarContent As String
            Dim oContentTypeMatch As Match
            Dim sGetContentPath As String
            Dim sContentType As String

            ' An empty MessageID skips all loading and leaves Body as Nothing.
            If Len(MessageID) > 0 Then
                oMessage.MarkAsRead = -1
                oMessage.Postoffice = gPostoffice
                oMessage.UserName = mSelectedMailbox
                oMessage.Password = mSelectedPostoffice
                oMessage.MessageID = MessageID
                oMessage.RelativeFolderPath = RelativeFolderPath
                oMessage.MarkAsRead = -1

                oMessage.ApplicationPath = WebPath.GetVirtualDirectoryName(Me.Request, "Mondo", Application("MEWebPath"))

                ' The root path is set only when the session holds one; otherwise the message
                ' object's own value is left as it is.
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If

                ' Both options are per user and count as enabled only when their value is 1;
                ' getImageAttachments needs both.
                bDisplayHTMLMessages = CylaTia.Administration.Options.GetOptionValue("PreviewHTML", gPostoffice, gUserName, 0, "WebMail", -1, Nothing) = 1
                oMessage.HTMLFormattingEnabled = bDisplayHTMLMessages
                bDisplayImagesInline = CylaTia.Administration.Options.GetOptionValue("DisplayImagesInline", gPostoffice, gUserName, 0, "WebMail", -1, Nothing) = 1
                oWebmailOptions = Nothing

                ' gURI is appended so that content fetched through GetContent.aspx stays in the
                ' same URI-based folder.
                sGetContentPath = WebPath.GetVirtualDirectoryName(Me.Request, "Mondo", Application("MEWebPath")) & "/Mondo/lang/sys/Forms/MAI/GetContent.aspx?" & gURI
                oMessage.gGetContentPagePath = sGetContentPath
                oMessage.CurrentLanguage = Session("lang")
                oMessage.CurrentBase = "Mondo"

                ' GetContent.aspx is not shown, so the rule here is only this: a ContentType such
                ' as "text/plain" contains TEXT, which discards any cached HTML and turns off HTML
                ' formatting.
                sContentType = ParseRequestArgument("ContentType", 0, "")
                If sContentType = Nothing Then
                    sContentType = ""
                End If

                If sContentType.ToUpper().Contains("TEXT") Then
                    Body = ""
                    oMessage.HTMLFormattingEnabled = False
                Else
                    Body = Session("HTML_BODY")
                End If
                ' Cleared on every load, so a cached body is used at most once.
                Session("HTML_BODY") = Nothing

                ' The message is fetched only when no cached HTML was used.
                If String.IsNullOrEmpty(Body) Then
                    If oMessage.GetMessage(True, True, False, False, True, True, blockImages, "") Then
                        ' Calendar invitations are shown as a plain-text summary of their first
                        ' vCalendar block instead of the raw body.
                        If UCase(oMessage.HeaderContentType) = "TEXT/CALENDAR" Then
                            sCalendarContent = oMessage.GetFirstVCalendar()
                            If Not String.IsNullOrEmpty(sCalendarContent) Then
                                oCal = New CylaTia.Appointments.AppointmentItem
                                Description = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(sCalendarContent, "DESCRIPTION", 0, 0)
                                Summary = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(sCalendarContent, "SUMMARY", 0, 0)
                                Location = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(sCalendarContent, "LOCATION", 0, 0)
                                Duration = CylaTia.Appointments.AppointmentItem.GetVCALDurationSummary(sCalendarContent, gPostoffice, gUserName)
                                sAttendees = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(sCalendarContent, "ATTENDEE", 0, 0)

                                ' An empty location leaves an empty line in the header built
                                ' below.
                                If Len(Location) > 0 Then
                                    Location = "Where: " & Location
                                Else
                                    Location = ""
                                End If

                                ' The When/Where header is added unless the description already
                                ' holds the separator followed by a blank line. For example, an
                                ' empty description with location "Room 1" becomes "When:
                                ' <duration>", then "Where: Room 1", a blank line and the
                                ' separator.
                                If Len(Description) = 0 Then
                                    Description = "When: " & Duration & vbCrLf & Location & vbCrLf & vbCrLf & "*~*~*~*~*~*~*~*~*~*"
                                ElseIf InStr(Description, "*~*~*~*~*~*~*~*~*~*" & vbCrLf & vbCrLf, CompareMethod.Text) = 0 Then
                                    Description = "When: " & Duration & vbCrLf & Location & vbCrLf & vbCrLf & "*~*~*~*~*~*~*~*~*~*" & vbCrLf & vbCrLf & Description
                                End If

                                ' When the message declares a charset, the description is
                                ' converted through it before it is HTML-formatted, so non-ASCII
                                ' text shows correctly.
                                If Len(oMessage.CharSet) > 0 Then
                                    Body = ARPDev.modStrings.HTMLFormatText(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(Description, ""), oMessage.CharSet))
                                Else
                                    Body = ARPDev.modStrings.HTMLFormatText(Description)
                                End If
                            End If
                        Else
                            Body = oMessage.Body
                        End If

                        ' With a default of 1, the image list is built unless HasAttachments
                        ' explicitly parses to 0.
                        If GetSingleLong(Request, "HasAttachments", 1) <> 0 Then
                            liImageAttachments.Text = getImageAttachments(oMessage)
                        End If
                    Else
                        ' A failed load writes a standalone page with the "no message selected"
                        ' text and ends the response.
                        Response.Write("<html><head><link rel='stylesheet' type='text/css' href='" & Session("skin") & Features.GetSkinCSSFileName() & "'></head><body class=ME_messages marginheight=0 topmargin=0 leftmargin=0 rightmargin=0 marginwidth=0><table class=ME_ButtonBG CELLPADDING=0 CELLSPACING=0 BORDER=0 width='100%'><tr><td valign=top width='100%'><br>&nbsp;<br>")
                        Response.Write("</td></tr></table>")
                        Response.Write("<br><br><br><table width='100%'><tr><td align=center class=ME_StandardText>" & oLanguageTokens.GetTokenValue("[ME_TXT-NoMessageSelected]", True) & "</td></tr></table></body></html>")
                        Response.End()
                    End If
                Else
                    ' Same image-list rule as above, for when the cached session body was used.
                    If GetSingleLong(Request, "HasAttachments", 1) <> 0 Then
                        liImageAttachments.Text = getImageAttachments(oMessage)
                    End If
                End If

                ' For IE10 user agents, the outer html, body and head tags are removed so the body
                ' can be embedded in this page.
                If Me.Request.UserAgent IsNot Nothing AndAlso Me.Request.UserAgent.Contains("MSIE 10") AndAlso Body IsNot Nothing Then
                    Body = Body.Replace("<html>", String.Empty).Replace("</html>", String.Empty).Replace("</body>", String.Empty)
                    Body = Regex.Replace(Body, "\<body[^>]*\>", String.Empty)
                    ' The first style block is captured before the head is removed and then put
                    ' back at the front, so the message's styling survives.
                    oContentTypeMatch = Regex.Match(Body, "\<style\>.*?\</style\>", RegexOptions.Singleline)
                    Body = Regex.Replace(Body, "\<head\>.*?\</head\>", String.Empty, RegexOptions.Singleline)
                    If oContentTypeMatch.Success Then
                        Body = oContentTypeMatch.Value & Body
                    End If
                End If
            End If

        End If

        ' Scans whatever Body holds for video links and fills oMessage's video list; this also
        ' runs on postback, when Body is Nothing.
        If EmbedVideoLinks Then
            oMessage.FindReferencedYouTubeVideos(Body)
        End If
    End Sub

    ''' <summary>
    ''' Both the license check and the registry value must equal 1; if either fails, the result is
    ''' False.
    ''' </summary>
    Private Function CheckEmbedVideoLinksFeature() As Boolean
        If CylaTia.Administration.Licensing.GrantedLicense(13101) = 1 AndAlso CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Embed Video Links", 0, "") = 1 Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns an empty string unless both the inline-image and HTML-preview options are on, which
    ''' also means it returns empty on postback.
    ''' </summary>
    Private Function getImageAttachments(ByVal oMessage As CylaTia.Messages.MailMessage) As String
        getImageAttachments = ""

        If bDisplayImagesInline And bDisplayHTMLMessages Then
            oAttachmentsDS = oMessage.GetAttachments(False, True)
            getImageAttachments = oMessage.GetImageList(oAttachmentsDS, gURI, "")
        End If
    End Function

#End Region

#Region " -=<˜>=- Page Functions -=<˜>=- "
    ''' <summary>
    ''' Matches browser types that start with "IE", such as "IE11", without regard to case.
    ''' </summary>
    Public Function ScrollableDIVsSupported() As Boolean
        If UCase(Left(Request.Browser.Type, 2)) = "IE" Then
            ScrollableDIVsSupported = True
        Else
            ScrollableDIVsSupported = False
        End If
    End Function
    ''' <summary>
    ''' The scrolling style is used only in preview state on a browser that passes
    ''' ScrollableDIVsSupported; "And" evaluates both sides.
    ''' </summary>
    Public Function GetMessageAreaStyle() As String
        If ParseRequestArgument("State", 0, "") = "Preview" And ScrollableDIVsSupported() Then
            GetMessageAreaStyle = " style=""width:auto;height:100;overflow:auto;"""
        Else
            GetMessageAreaStyle = ""
        End If
    End Function
    ''' <summary>
    ''' Builds one JavaScript statement that opens sURL according to Target. For example,
    ''' PreviewPane True and Target 1 with "Compose.aspx?a=1" gives
    ''' "window.parent.location='Compose.aspx?a=1';". A Target outside 0 to 4 returns "".
    ''' </summary>
    Public Function GetComposeAction(ByVal PreviewPane As Boolean, ByVal Target As Integer, ByVal sURL As String) As String

        Dim sTarget1 As String
        Dim sTarget2 As String
        Dim sTarget3 As String

        sTarget1 = "window.location"
        sTarget2 = "window.location"
        sTarget3 = ""

        If PreviewPane Then
            sTarget1 = "window.parent.location"
            sTarget2 = "window.location"
        End If

        Select Case Target
            Case 0  ' Set to open a new (child window)
                If PreviewPane Then
                    ' Inside the preview pane a fixed 700 by 350 child window is opened; outside
                    ' it the current window navigates instead.
                    sTarget3 = "OpenNewWindow( '" & sURL & "',700,350);"
                Else
                    sTarget3 = sTarget2 & "='" & sURL & "';"
                End If

            Case 1  ' Set to open a standard web page  (NO FRAMES)
                sTarget3 = sTarget1 & "='" & sURL & "';"

            Case 2  ' Set to a "Preview Pane" ONLY

                sTarget3 = sTarget2 & "='" & sURL & "';"

            Case 3  ' Set to open a "Preview Pane" then a full window


                If PreviewPane Then
                    ' Appends "&Preview=1", so sURL is expected to already contain a query string.
                    sTarget3 = "window.location='" & sURL & "&Preview=1';"

                Else
                    sTarget3 = "window.location='" & sURL & "';"

                End If

            Case 4  ' Set to open both (DEFAULT)
                If PreviewPane Then
                    sTarget3 = "window.location='" & sURL & "&Preview=1';"
                Else
                    sTarget3 = sTarget1 & "='" & sURL & "';"

                End If

        End Select

        Return sTarget3


    End Function
    ''' <summary>
    ''' Each value is URL-encoded and then has its quotes escaped for the JavaScript string. The TS
    ''' timestamp makes every generated link different, so the browser does not reuse a cached list.
    ''' </summary>
    Public Function GetAttachmentLink() As String

        If Attachments Then
            ' In preview state Preview=1 is sent instead of the State value.
            If Request("State") = "Preview" Then
                Return "window.open('ListAttachments.aspx?Mode=Read&ID=" & EscapeJS_local(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS_local(Server.UrlEncode(ParseRequestArgument("Folder", 0, ""))) & "&ComposeMode=Attachments&Preview=1&Page=" & EscapeJS_local(Server.UrlEncode(ParseRequestArgument("Page", 0, ""))) & "&TS=" & Now.ToOADate & "','_self')"
            Else
                Return "window.open('ListAttachments.aspx?Mode=Read&ID=" & EscapeJS_local(Server.UrlEncode(MessageID)) & "&Folder=" & EscapeJS_local(Server.UrlEncode(ParseRequestArgument("Folder", 0, ""))) & "&ComposeMode=Attachments&State=" & EscapeJS_local(Server.UrlEncode(ParseRequestArgument("State", 0, ""))) & "&Page=" & EscapeJS_local(Server.UrlEncode(ParseRequestArgument("Page", 0, ""))) & "&TS=" & Now.ToOADate & "','_self')"
            End If
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' HTML-encodes the date text so that characters such as "&lt;" are shown literally and not
    ''' read as markup.
    ''' </summary>
    Public Function FixDate(ByVal sDate As String) As String
        FixDate = Server.HtmlEncode(sDate)
    End Function
    ''' <summary>
    ''' Closes the window when new windows are allowed; otherwise it returns to the message list.
    ''' The script is registered under a fixed key, so it is emitted once per request.
    ''' </summary>
    Private Sub CloseChildById(ByVal RefreshID As String)
        Dim sScript As String
        Dim sMode As String

        sMode = ParseRequestArgument("Preview", 0, "")

        sScript = "<script type=""text/javascript"" language=""JavaScript"">" & vbCrLf
        sScript = sScript & "<!--" & vbCrLf

        If bAllowNewWindows Then
            sScript = sScript & "self.close();" & vbCrLf
        Else
            sScript = sScript & "ReturnToMessageList();" & vbCrLf
        End If
        sScript = sScript & "// -->" & vbCrLf
        sScript = sScript & "</script>"
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "ReturnToList", sScript)

    End Sub
    ''' <summary>
    ''' Only single quotes are escaped, so "it's" becomes "it\'s" inside a single-quoted JavaScript
    ''' string.
    ''' </summary>
    Public Function EscapeJS_local(ByRef InString As String) As String
        EscapeJS_local = Replace(InString, "'", "\'")
    End Function

    ''' <summary>
    ''' Registers a call to the client-side MessageDeleted with the given id; the script is emitted
    ''' once per request under its key.
    ''' </summary>
    Private Sub DeleteMessage(ByVal RefreshID As String)
        Dim sScript As String
        sScript = "<script type=""text/javascript"" language=""JavaScript"">" & vbCrLf
        sScript = sScript & "<!--" & vbCrLf
        sScript = sScript & "MessageDeleted('" & RefreshID & "');" & vbCrLf
        sScript = sScript & "// -->" & vbCrLf
        sScript = sScript & "</script>"
        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "DeleteMessage", sScript)
    End Sub
    ''' <summary>
    ''' Registers a script that always returns to the message list, whether or not new windows are
    ''' allowed.
    ''' </summary>
    Private Sub CloseWindow()
        Dim sScript As String
        sScript = "<script type=""text/javascript"" language=""JavaScript"">" & vbCrLf
        sScript = sScript & "<!--" & vbCrLf
        sScript = sScript & "ReturnToMessageList();" & vbCrLf
        sScript = sScript & "// -->" & vbCrLf
        sScript = sScript & "</script>"

        Page.ClientScript.RegisterClientScriptBlock(Page.GetType, "CloseWindow", sScript)

    End Sub

    'returns a javascript array of youtubeids in the current email
    Public Function GetPlaylistVideosJSArray() As String
        ' Builds a JavaScript array literal from the dictionary keys. Keys "a1" and "b2" give
        ' "['a1','b2']", and no keys give "[]". The order follows the dictionary's key
        ' enumeration.
        Dim jsArray = "["
        Dim first = True
        For Each id As String In oMessage.ReferencedYouTubeVideoIds.Keys
            If Not first Then
                jsArray = jsArray & ","
            End If

            jsArray = jsArray & "'" & id & "'"
            first = False
        Next
        jsArray = jsArray & "]"
        Return jsArray
    End Function

    ''' <summary>
    ''' True only after FindReferencedYouTubeVideos in Page_Load has found at least one id, which
    ''' needs EmbedVideoLinks to be on.
    ''' </summary>
    Public ReadOnly Property MessageHasYouTubeVideos As Boolean
        Get
            Return oMessage.ReferencedYouTubeVideoIds.Count > 0
        End Get

    End Property

#End Region
    ''' <summary>
    ''' Controls declared in the page markup; liImageAttachments receives the HTML built by
    ''' getImageAttachments.
    ''' </summary>
    Protected WithEvents ScriptsInclude As ScriptsInclude
    Protected WithEvents UscStyleHeader1 As uscStyleHeader
    Protected WithEvents uscYTPlaylist As uscYouTubePlaylist
    Protected WithEvents liWindowTitle As System.Web.UI.WebControls.Literal
    Protected WithEvents liImageAttachments As System.Web.UI.WebControls.Literal

End Class
End Namespace
