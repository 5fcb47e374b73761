Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.WebControls
Imports CylaTia.Administration
Imports CylaTia.Framework.Web.Utilities
Imports CylaTia.Messages
Imports CylaTia.Web.Controls
Imports CylaTia.Web

Namespace Mondo
''' <summary>
''' Shows one stored mail message and carries out delete and move commands on it. Page_Load reads
''' the folder and command from the request. A delete or move runs and exits early; otherwise
''' loadMessage fetches the message and fills the public fields that the page markup reads to render
''' headers, calendar prompts and attachment links.
''' </summary>
Public Class Read
    Inherits SecurePage

    ''' <summary>
    ''' Set from the message's attachment flag in loadMessage. It gates both gAttachmentLinks and
    ''' GetAttachmentLink, which returns an empty string when this is False.
    ''' </summary>
    Public Attachments As Boolean
    ''' <summary>
    ''' Holds the HTML-encoded subject after loadMessage, and the same text becomes the window
    ''' title.
    ''' </summary>
    Public Subject As String
    ''' <summary>
    ''' gUserName and gPostoffice are copied from the session in Page_Load before any option lookup
    ''' that takes them, so call order matters for GetMailboxOption and the calendar code.
    ''' </summary>
    Public gUserName As String
    Public gPassword As String
    Public gPostoffice As String
    ''' <summary>
    ''' Receives the message date exactly as the message object returns it, with no formatting here.
    ''' </summary>
    Public Received As String = ""
    Public Importance As String
    Public CCRecipients As String = ""
    Public BCCRecipients As String = ""
    Public WebMailWebPath As String = ""
    Public RelativeFolderPath As String = ""
    Public oAttachmentsDS As DataSet
    Public oWebmailOptions As Options
    Public FlagStatus As String = ""
    Public Body As String = ""
    Public BodyEncodingFormat As Integer

    Public MIMECharset As String = ""
    ''' <summary>
    ''' Page-level copy of the image-blocking decision. Page_Load resets it to False, and
    ''' loadMessage overwrites it only after a message is actually loaded.
    ''' </summary>
    Public mbBlockImages As Boolean

    Public oPaths As New WebPath

    ''' <summary>
    ''' Only the values "Delete" and "Move" change the flow. Page_Load may rewrite "Delete" into
    ''' "Move" when a deleted-items folder is in use.
    ''' </summary>
    Public Cmd As String = ""
    ''' <summary>
    ''' Taken from the "ID" argument on the first request. On a next/previous postback it is
    ''' replaced by the value carried in the hCurMsgID hidden field.
    ''' </summary>
    Public MessageID As String = ""
    ''' <summary>
    ''' Destination folder for a Move. It is forced to "\Deleted Items" when a delete is turned into
    ''' a move.
    ''' </summary>
    Public TargetFolderPath As String
    ''' <summary>
    ''' Each load or command helper replaces this with a fresh object. Page_Load clears it at its
    ''' end, but the charset-change handler, which runs after Load, builds a new one.
    ''' </summary>
    Public oMessage As MailMessage
    ''' <summary>
    ''' A value of 1 from DeleteMessage or MoveMessage is treated as success; any other value is
    ''' treated as failure.
    ''' </summary>
    Public Result As Integer

    ''' <summary>
    ''' FromAlias and FromEmail hold HTML-encoded text for display. The Unencoded pair keeps the raw
    ''' values returned by the message.
    ''' </summary>
    Public FromAlias As String = ""
    Public FromEmail As String = ""
    Public UnencodedFromEmail As String = ""
    Public UnencodedFromAlias As String = ""
    ''' <summary>
    ''' Always set to "UTF-8" after a successful load, while MIMECharset keeps the message's own
    ''' charset.
    ''' </summary>
    Public sCharset As String = ""
    Public bDisplayHTMLMessages As Boolean
    Public bDisplayImagesInline As Boolean

    ''' <summary>
    ''' True only when the loaded message is recognised as a calendar item, meaning a text/calendar
    ''' content type or an Appointment content class.
    ''' </summary>
    Public bShowCalHeader As Boolean = False
    Public ToRecipients As String = ""
    Public gPage As String

    ''' <summary>
    ''' Read from the session when present, otherwise from the per-mailbox system option. When True,
    ''' the page is always treated as running in a new window.
    ''' </summary>
    Public bAllowNewWindows As Boolean = False
    Public bIsNewWindow As Boolean = False
    ''' <summary>
    ''' When True and the message is not already in "\Deleted Items", a delete command moves the
    ''' message there instead of removing it.
    ''' </summary>
    Public bUseDeletedItemsFolder As Boolean

    ''' <summary>
    ''' Stays empty unless the message has a notification address that does not start with a space.
    ''' </summary>
    Public DispositionNotificationTo As String = ""

    ''' <summary>
    ''' These three values are filled from uscAccess after CheckAccess runs. Delete and move use the
    ''' selected mailbox and postoffice rather than the signed-in user's own.
    ''' </summary>
    Public mSelectedMailbox As String = ""
    Public mSelectedPostoffice As String = ""
    Public mAccess As String = ""
    ''' <summary>
    ''' Either "URI=&lt;url-encoded uri&gt;&amp;" or empty. It is appended into generated links and
    ''' into the content page path, so it must be set before GetContentPath is first called.
    ''' </summary>
    Public gURI As String = ""
    ''' <summary>
    ''' Cache for GetContentPath. An empty string means the path has not been built yet.
    ''' </summary>
    Private mGetContentPath As String = ""
    Public oLanguageTokens As LanguageTokens

    Public PreviewPaneEnabled As Boolean = False

    ''' <summary>
    ''' Filled at the end of Page_Load with a client-side postback call, so client script can post
    ''' the page back.
    ''' </summary>
    Public gPostbackEventRef As String = ""
    ''' <summary>
    ''' Script list of attachment links, built only when the message has attachments.
    ''' </summary>
    Public gAttachmentLinks As String = ""

    Public oLicensing As New CylaTia.Administration.Licensing
    ''' <summary>
    ''' True only when the mailbox option "MessageReportAsSpam" reads exactly 1.
    ''' </summary>
    Public bMailboxMessageReportAsSpam As Boolean = False

    ''' <summary>
    ''' Set when the message content class marks it as an SMS. GetEditorPage uses it to choose the
    ''' SMS compose page.
    ''' </summary>
    Public IsSMS As Boolean = False

    Public Function IsTouchClient() As Boolean
        Return CylaTia.Web.Utilities.IsTouchClient(Request)
    End Function

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Because Subject is already HTML-encoded, this only adds escaping for a single-quoted
    ''' JavaScript string. An empty or Nothing subject is returned as is, and if the replacement
    ''' throws, the unescaped subject is returned.
    ''' </summary>
    Public ReadOnly Property SubjectForReadReceipt As String
        Get
            SubjectForReadReceipt = Subject
            If Not String.IsNullOrEmpty(Subject) Then
                Try
                    ' Backslashes are doubled before apostrophes are escaped, so the added
                    ' backslashes are not doubled again. For example, O'Ne\il becomes O\'Ne\\il.
                    SubjectForReadReceipt = Subject.Replace("\", "\\").Replace("'", "\'")
                Catch ex As Exception
                End Try
            End If
        End Get
    End Property


    Function GetFromText() As String
        GetFromText = ""

        Try
            If FromAlias = FromEmail Or FromAlias.Contains("[MOBILE:") Then
                GetFromText = FromEmail
            Else
                GetFromText = FromAlias & " (" & FromEmail & ")"
            End If
        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Built once per request from the application's virtual directory plus the fixed
    ''' GetContent.aspx path and gURI. With gURI "URI=abc&amp;", the path ends
    ''' "GetContent.aspx?URI=abc&amp;".
    ''' </summary>
    Private Function GetContentPath() As String
        If mGetContentPath = "" Then
            mGetContentPath = WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath")) & "/Mondo/lang/sys/Forms/MAI/GetContent.aspx?" & gURI
        End If
        Return mGetContentPath
    End Function

    ''' <summary>
    ''' False only when the View argument is exactly "Search View". If reading the argument throws,
    ''' navigation is allowed.
    ''' </summary>
    Function AllowPrevNext() As Boolean
        Try
            AllowPrevNext = Not ParseRequestArgument("View") = "Search View"
        Catch ex As Exception
            AllowPrevNext = True
        End Try
    End Function

    ''' <summary>
    ''' Two levels of control. A registry value of 0 turns the feature off for everyone; otherwise
    ''' the account/user option must equal 1 for modification to be permitted.
    ''' </summary>
    Function PublicFoldersModificationPermitted() As Boolean
        If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Public Folders Modification Permitted") = 0 Then
            'if the registry setting has been disabled for the webmail package, then remain disabled for everybody
            PublicFoldersModificationPermitted = False
        ElseIf Options.GetOptionValue("Public Folders Modification Permitted", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 0, "WebMail") <> 1 Then
            PublicFoldersModificationPermitted = False
        Else
            PublicFoldersModificationPermitted = True
        End If
    End Function


    ''' <summary>
    ''' Returns True when a value looks like markup or script. It checks for a literal "&lt;", an
    ''' encoded "%3C" in any case, "%22", ".cookie", or "script" in any case. For example,
    ''' "javascript:x" is caught by the "script" test.
    ''' </summary>
    Private Shared Function checkSanity(ByVal str As String) As Boolean
        If str.Contains("<") Then Return True
        If str.ToUpper.Contains("%3C") Then Return True
        If str.Contains("%22") Then Return True
        If str.ToLower.Contains(".cookie") Then Return True 'this could be a cookie access attack
        If str.ToLower.Contains("script") Then Return True 'script tags are explicitly blocked
        Return False
    End Function

    ''' <summary>
    ''' Any flagged form value, or any flagged query value except the "from" key, makes the whole
    ''' request count as malicious. Any exception during the scan also returns True, so an
    ''' unreadable request is rejected rather than passed.
    ''' </summary>
    Private Shared Function malCheck(ByRef r As HttpRequest) As Boolean
        Try
            If r.Form.Keys.Count > 0 Then
                For Each sItemName As String In r.Form.Keys
                    If checkSanity(r.Form(sItemName)) Then
                        Return True
                    End If
                Next
            End If

            If r.QueryString.Keys.Count > 0 Then
                For Each sItemName As String In r.QueryString.Keys
                    If sItemName.ToLower <> "from" Then
                        If checkSanity(r.QueryString(sItemName)) Then
                            Return True
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            Return True
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Order matters here. The code checks for a session timeout, validates the request, resolves
    ''' options and the folder, runs any Delete/Move command and exits, and only then renders the
    ''' message on a first request or reloads it on a next/previous postback.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oOptions As New Options
        Dim oPath As WebPath = New WebPath

        mbBlockImages = False

        ' An empty session user name means the session expired. Redirect ends the response when a
        ' language root is found; if none is found, processing continues.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim sLanguagePath As String = oPath.GetLanguageRootPath(Request)
            If Not IsNothing(sLanguagePath) Then
                oPath = Nothing
                Response.Redirect(sLanguagePath & "Timeout.aspx")
            End If
        End If

        ' A failed form token or a flagged request value writes a plain error and ends the
        ' response before any mailbox access takes place.
        If WebRequest.FormValidationFailed(Request, Session("ME_SID"), Session("ME_VALIDATIONTOKEN")) OrElse malCheck(Request) Then
            Response.Write("Validation error")
            Response.End()
        End If

        ' A value cached in the session wins over the stored system option. Only the string "1"
        ' counts as enabled.
        If Len(Session("AllowNewWindows")) > 0 Then
            bAllowNewWindows = (Session("AllowNewWindows") = "1")
        Else
            bAllowNewWindows = SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows") = "1"
        End If

        ' When new windows are allowed, every request is treated as a new window. Otherwise only a
        ' NewWindow argument of "1" marks one.
        If bAllowNewWindows Then
            bIsNewWindow = True
        Else
            If ParseRequestArgument("NewWindow") = "1" Then
                bIsNewWindow = True
            End If
        End If

        ' Same session-then-option precedence as the new-window setting above.
        If Len(Session("UseDeletedItemsFolder")) > 0 Then
            bUseDeletedItemsFolder = (Session("UseDeletedItemsFolder") = "1")
        Else
            bUseDeletedItemsFolder = (SystemOption.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-UseDeletedItemsFolder") = "1")
        End If

        oLanguageTokens = New LanguageTokens("Webmail", Session("lang"))
        oLanguageTokens.LanguageManager = Application("LanguageManager")

        If Options.GetMailboxOption(Session("POSTOFFICE"), Session("AUTH_USERNAME"), "MessageReportAsSpam", "", True) = 1 Then
            bMailboxMessageReportAsSpam = True
        Else
            bMailboxMessageReportAsSpam = False
        End If

        MessageID = ParseRequestArgument("ID", 1)

        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")
        gPostoffice = Session("AUTH_ACCOUNT")

        ' Falls back to the plain POSTOFFICE session value when no account is recorded for the
        ' signed-in user.
        If gPostoffice = "" Then
            gPostoffice = Session("POSTOFFICE")
        End If

        ' CheckAccess has to run before the selected mailbox, postoffice and access list are read
        ' from uscAccess.
        uscAccess.CheckAccess()

        mSelectedMailbox = uscAccess.SelectedMailbox
        mSelectedPostoffice = uscAccess.SelectedPostoffice
        mAccess = uscAccess.AccessList
        ' A URI argument takes precedence over Folder. The resource it names becomes the folder
        ' path, with a leading backslash added unless it already starts with a slash or backslash.
        Dim sURI As String = ParseRequestArgument("URI", SessionValidation.ArgumentShape.Formatted)
        If Not String.IsNullOrEmpty(sURI) Then
            RelativeFolderPath = Security.GetResourceFromURI(sURI)

            If Not RelativeFolderPath.StartsWith("/") And Not RelativeFolderPath.StartsWith("\") Then
                RelativeFolderPath = "\" & RelativeFolderPath
            End If
            gURI = "URI=" & Server.UrlEncode(sURI) & "&"
        Else

            ' Without a URI, the Folder argument is used, defaulting to "\Inbox" when absent.
            RelativeFolderPath = ParseRequestArgument("Folder", SessionValidation.ArgumentShape.Path, "\Inbox")
            gURI = ""
        End If

        ' Undoes escaped quotes, then turns slashes into backslashes and ensures a leading
        ' backslash. For example, "Inbox/Work" ends as "\Inbox\Work".
        RelativeFolderPath = Replace(RelativeFolderPath, "\'", "'")
        RelativeFolderPath = Replace(RelativeFolderPath, "\""", """")

        RelativeFolderPath = Replace(RelativeFolderPath, "/", "\")
        If Mid(RelativeFolderPath, 1, 1) <> "\" Then RelativeFolderPath = "\" & RelativeFolderPath

        ' Check if the current page is coming from the URL or from this aspx page
        gPage = ParseRequestArgument("Page")
        ' A Page argument in the request is remembered in the session; without one, the last
        ' remembered page is reused.
        If Len(gPage) <= 0 Then
            gPage = Session("Page")
        Else
            Session("Page") = gPage
        End If

        Cmd = ParseRequestArgument("Cmd", 9)
        TargetFolderPath = ParseRequestArgument("TargetFolder", SessionValidation.ArgumentShape.Path)

        ' Delete becomes a move to "\Deleted Items" when that folder is in use and the message is
        ' elsewhere. Otherwise the message is removed directly, the client script reports the
        ' result, and rendering is skipped by Exit Sub.
        If Cmd = "Delete" Then

            If RelativeFolderPath <> "\Deleted Items" And bUseDeletedItemsFolder Then
                Cmd = "Move"
                TargetFolderPath = "\Deleted Items"
            Else

                oMessage = New MailMessage
                oMessage.Postoffice = mSelectedPostoffice
                oMessage.UserName = mSelectedMailbox
                oMessage.RelativeFolderPath = RelativeFolderPath
                oMessage.MessageID = MessageID

                ' The postoffice root path is cached in the session, passed into the message
                ' object when known, and written back afterwards so later requests reuse whatever
                ' the object resolved.
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If

                Result = oMessage.DeleteMessage(False, True)

                Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                If Result = 1 Then
                    CloseWindowSuccess(MessageID)
                Else
                    CloseWindowFailure()
                End If
                Exit Sub
            End If
        End If

        ' Also reached from a rewritten Delete. MoveMessage uses the selected mailbox, and success
        ' is reported through the same client call that a delete uses.
        If Cmd = "Move" Then

            oMessage = New MailMessage
            oMessage.Postoffice = mSelectedPostoffice
            oMessage.UserName = mSelectedMailbox
            oMessage.RelativeFolderPath = RelativeFolderPath
            oMessage.MessageID = MessageID
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If

            Result = oMessage.MoveMessage(TargetFolderPath)
            Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath

            If Result = 1 Then
                CloseWindowSuccess(MessageID)
            Else
                CloseWindowFailure()
            End If
            Exit Sub
        End If


        ' Only the first request renders from the query string. Postbacks come from next/previous
        ' navigation or the charset list.
        If Not Page.IsPostBack Then

            ' Any non-empty Charset argument turns the response into a bare HTML page holding only
            ' the message body in its own charset, and the response ends. If the message cannot be
            ' fetched, normal processing continues.
            If ParseRequestArgument("Charset") <> "" Then

                oMessage = New MailMessage
                oWebmailOptions = New Options

                oMessage.MarkAsRead = -1
                oMessage.Postoffice = gPostoffice
                oMessage.UserName = mSelectedMailbox
                oMessage.Password = mSelectedPostoffice

                oMessage.MessageID = MessageID
                oMessage.RelativeFolderPath = RelativeFolderPath
                oMessage.MarkAsRead = -1

                oMessage.ApplicationPath = WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath"))

                ' Passes True in the last flag, the slot where loadMessage passes its
                ' image-blocking decision.
                If oMessage.GetMessage(True, True, False, True, True, True, True) Then
                    Response.Charset = oMessage.CharSet

                    Response.Write("<HTML>" & vbCrLf)
                    Response.Write("<HEAD>" & vbCrLf)
                    Response.Write("<LINK REL=""stylesheet"" TYPE=""text/css"" HREF=""" & Session("skin") & Features.GetSkinCSSFileName() & """>" & vbCrLf)
                    Response.Write("<META name=""ROBOTS"" content=""NOINDEX,NOFOLLOW"">" & vbCrLf)

                    If Len(oMessage.CharSet) > 0 Then
                        Response.Write("<META http-equiv=""Content-Type"" content=""text/html; charset=" & oMessage.CharSet & """>" & vbCrLf)
                    End If
                    Response.Write("</HEAD>" & vbCrLf)
                    Response.Write("<BODY class=ME_Messages marginheight='0' topmargin='0' leftmargin='0' rightmargin='0' marginwidth='0'>")
                    Response.Write(oMessage.Body)
                    Response.Write("</BODY>" & vbCrLf)
                    Response.Write("</HTML>")
                    Response.End()
                End If

            End If

            ' Both values are stored on every first request, even when the arguments are empty, so
            ' a missing argument clears the previous setting.
            Session("FilteredView") = ParseRequestArgument("FilteredView", 9)
            Session("SortMode") = ParseRequestArgument("SortMode", 9)

            ' Mode=CLOSE writes a script that closes a separate window, or otherwise returns the
            ' main application to the personal view and redisplays the selected folder node. The
            ' page then keeps processing.
            If UCase(ParseRequestArgument("Mode")) = "CLOSE" Then
                Response.Write("<script language='javascript'>")
                Response.Write("{")
                If bIsNewWindow Then
                    Response.Write("self.close();")
                Else
                    ' if the mode is close and it isn't a new window then select the level in the tree and display all
                    Response.Write("getTopAppWindow().gCurrentView = getTopAppWindow().VIEW_PERSONAL;")
                    Response.Write("getTopAppWindow().HideOtherPageContexts(getTopAppWindow().VIEW_PERSONAL, false);")
                    Response.Write("getTopAppWindow().DisplaySelectedFolderNode(getTopAppWindow().arrTree, getTopAppWindow().GetSelectedNode(getTopAppWindow().VIEW_PERSONAL));")
                End If
                Response.Write("}")
                Response.Write("</script>")
            End If

            ' A message is loaded only when an ID was given. The From argument goes along for the
            ' sender whitelist check.
            If Len(MessageID) > 0 Then
                Dim fromAddr As String = ParseRequestArgument("From", 17)
                loadMessage(MessageID, fromAddr)
                ' Keeps the displayed ID in the hidden field so a later next/previous postback can
                ' reload it.
                hCurMsgID.Value = MessageID
            End If

        Else

            ' On postback the token is checked again. Only a non-empty "nextprev" form field
            ' triggers a reload, and it uses the ID from hCurMsgID.
            If Not WebRequest.FormValidationFailed(Request, Session("ME_SID"), Session("ME_VALIDATIONTOKEN")) Then
                If Len(Request.Form("nextprev")) > 0 Then
                    MessageID = ParseRequestArgument("hCurMsgID")
                    loadMessage(MessageID)
                End If
            End If

        End If

        gPostbackEventRef = Page.ClientScript.GetPostBackEventReference(Me, "")

        oMessage = Nothing

    End Sub

    ''' <summary>
    ''' Uses the raw Folder argument rather than the normalized RelativeFolderPath. When a URI was
    ''' supplied instead, Folder is usually empty here.
    ''' </summary>
    Function GetJSMsgBodyURL() As String
        GetJSMsgBodyURL = ""


        GetJSMsgBodyURL = "MsgBody.aspx?ID=" & MessageID & "&Folder=" & Server.UrlEncode(ParseRequestArgument("Folder", SessionValidation.ArgumentShape.Path))

    End Function


    ''' <summary>
    ''' Sets or removes the "X-ME-Charset" header on the stored message without fetching it. An
    ''' empty value, which is the default list item, removes the header.
    ''' </summary>
    Private Sub loadCharset(ByVal charSet As String)

        oMessage = New MailMessage
        oMessage.Postoffice = gPostoffice
        oMessage.UserName = mSelectedMailbox
        oMessage.Password = mSelectedPostoffice

        oMessage.MessageID = MessageID
        oMessage.RelativeFolderPath = RelativeFolderPath
        oMessage.ApplicationPath = WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath"))
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        If charSet.Length = 0 Then
            oMessage.RemoveHeader("X-ME-Charset")
        Else
            oMessage.AddHeader("X-ME-Charset", charSet)
        End If

    End Sub

    ''' <summary>
    ''' Control events run after Page_Load, so this rebuilds the message state and then calls
    ''' loadMessage with the request's ID to render it again.
    ''' </summary>
    Private Sub dlCharSet_SelectedIndexChanged(sender As Object, e As EventArgs) Handles dlCharSet.SelectedIndexChanged
        If Not WebRequest.FormValidationFailed(Request, Session("ME_SID"), Session("ME_VALIDATIONTOKEN")) Then
            loadCharset(dlCharSet.SelectedItem.Value)
            loadMessage(ParseRequestArgument("ID"))
        End If

    End Sub

    ''' <summary>
    ''' With SearchAllPossibilities, the general option lookup for the current postoffice and user
    ''' is used. Otherwise a scope-2 system option keyed "postoffice/user" is read, and sValue is
    ''' placed in Value first, so it comes back unchanged if the lookup leaves Value as is.
    ''' </summary>
    Function GetMailboxOption(ByVal sOption As String, Optional ByVal sValue As String = "", Optional ByVal SearchAllPossibilities As Boolean = False) As String


        If SearchAllPossibilities Then
            GetMailboxOption = Options.GetOptionValue(sOption, gPostoffice, gUserName)
        Else
            Using s As New SystemOption
                s.Value = sValue
                s.Scope = 2
                s.ValueName = sOption
                s.Query = gPostoffice & "/" & gUserName
                s.GetOption()
                GetMailboxOption = s.Value
            End Using
        End If

    End Function

    ''' <summary>
    ''' Backslashes are doubled first, then double and single quotes are escaped. For example, a'b\c
    ''' becomes a\'b\\c. Nothing or empty input returns "".
    ''' </summary>
    Public Function EscapeJS_readlocal(ByRef sIn As String) As String
        EscapeJS_readlocal = ""
        If Not String.IsNullOrEmpty(sIn) Then
            EscapeJS_readlocal = (sIn.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'"))
        End If
    End Function

    ''' <summary>
    ''' Builds the message request, decides whether remote images are blocked, fetches the message,
    ''' and fills the display fields and the session body. If the fetch fails, it writes a "no
    ''' message selected" page and ends the response; otherwise it returns 1.
    ''' </summary>
    Private Function loadMessage(ByVal MsgID As String, Optional ByVal fromAddr As String = Nothing) As Integer

        oMessage = New MailMessage

        oMessage.MarkAsRead = -1
        oMessage.Postoffice = gPostoffice
        oMessage.UserName = mSelectedMailbox
        oMessage.Password = mSelectedPostoffice

        oMessage.MessageID = MsgID
        oMessage.RelativeFolderPath = RelativeFolderPath
        oMessage.MarkAsRead = -1
        oMessage.ApplicationPath = WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath"))
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        oMessage.HTMLFormattingEnabled = True
        ' Inline images are shown only when the user's option equals 1.
        bDisplayImagesInline = Options.GetOptionValue("DisplayImagesInline", gPostoffice, gUserName) = 1

        oWebmailOptions = Nothing
        ' GetContentPath depends on gURI, which Page_Load sets before any call to this method.
        oMessage.gGetContentPagePath = GetContentPath()
        oMessage.CurrentLanguage = Session("lang")
        oMessage.CurrentBase = "Mondo"

        ' The local variable shadows the field. Blocking starts on only when the global setting is
        ' 1; then a BlockImages argument other than "1" unblocks and clears the cached session
        ' body, and an error here keeps images blocked.
        Dim mbBlockImages As Boolean = Common.GetBlockRemoteImages() = 1
        If mbBlockImages Then
            Try
                mbBlockImages = ParseRequestArgument("BlockImages", 2, "1") = "1"
                If Not mbBlockImages Then
                    Session("HTML_BODY") = Nothing
                End If
            Catch ex As Exception
                mbBlockImages = True
            End Try
        End If

        If mbBlockImages Then
            ' add ability for user to set a sender on whitelist for which block remote is disabled when they respond to a given mail
            Try
                If Not String.IsNullOrEmpty(fromAddr) Then
                    ' normally we'd assume the email is not null - so the option impact would be limited to inline images - but when coming from mobile client, the fromaddr is set to null
                    fromAddr = fromAddr.Replace("<", "").Replace(">", "")
                    If modConfig.IsValidEmail(fromAddr) Then
                        Dim whatsSafe As New Whitelist
                        whatsSafe.Account = gPostoffice
                        whatsSafe.Mode = 0
                        whatsSafe.User = gUserName
                        whatsSafe.Value = fromAddr
                        mbBlockImages = (Not whatsSafe.GetItem())
                    End If
                End If

            Catch ex As Exception

            End Try

        End If

        ' Copies the final local decision to the page field that the markup reads.
        Me.mbBlockImages = mbBlockImages

        If (oMessage.GetMessage(True, True, False, True, True, True, mbBlockImages)) Then

            Try

                ' The charset list is rebuilt on every load: a default item naming the message
                ' charset, then the full list, with the display charset selected when it is
                ' present.
                dlCharSet.Items.Clear()
                LoadCharSets(oMessage.CharSet)
                SelectCharSet(oMessage.DisplayCharset)
                Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                ' The preview state comes from a State argument of exactly "Preview".
                SetCommandButtons(oLanguageTokens, oMessage.Updated, ParseRequestArgument("State") = "Preview")
                Importance = oMessage.Importance
                FlagStatus = oMessage.FlagStatus

                Attachments = oMessage.Attachment
                ' The encoded copies are used for display, while the unencoded copies keep the raw
                ' values for other uses.
                FromAlias = Server.HtmlEncode(oMessage.FromRecipientsAlias)
                FromEmail = Server.HtmlEncode(oMessage.FromRecipientsEmail)
                UnencodedFromAlias = oMessage.FromRecipientsAlias
                UnencodedFromEmail = oMessage.FromRecipientsEmail
                Subject = Server.HtmlEncode(oMessage.Subject)
                liWindowTitle.Text = Subject
                Received = oMessage.MessageDate
                BodyEncodingFormat = 0

                ' Falls back to a translated "not specified" text when the sender address is
                ' Nothing.
                If IsNothing(FromEmail) Then
                    FromEmail = oLanguageTokens.GetTokenValue("[ME_TXT-NotSpecified]", True)
                End If


                IsSMS = oMessage.ContentClass = "IPM.Note.Mobile.SMS"

                ' A message counts as a calendar item when its content type is text/calendar in
                ' any case, or its content class is "Appointment" or "Appointment.Reply".
                If (UCase(oMessage.HeaderContentType) = "TEXT/CALENDAR") OrElse
                    (oMessage.ContentClass = "Appointment") OrElse
                    (oMessage.ContentClass = "Appointment.Reply") Then

                    bShowCalHeader = True

                    Dim calData As String = oMessage.GetFirstVCalendar

                    ' If the message has no vCalendar data, the session body is set to empty
                    ' rather than to the message body.
                    If Not String.IsNullOrEmpty(calData) Then

                        Dim sType As String = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(calData, "METHOD")
                        Dim sVCalNotes As String = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(calData, "DESCRIPTION", "VALARM")
                        Dim sVCalSubject As String = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(calData, "SUMMARY")
                        Dim sVCalLocation As String = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(calData, "LOCATION")
                        Dim sVCalPeriod As String = CylaTia.Appointments.AppointmentItem.GetVCALDurationSummary(calData, gPostoffice, gUserName)
                        Dim sVCalAttendee As String = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(calData, "ATTENDEE", 0, 0)
                        Dim sRecurrenceId As String = CylaTia.Appointments.AppointmentItem.GetVCALPropVal(calData, "RECURRENCE-ID", 0, 0)

                        Dim sReplacementCalBody As String = ""
                        Dim sFullCalReplacement As String = ""
                        Dim bAppendBodyContent As Boolean = False

                        ' Builds an HTML summary with $WHEN, $WHERE and $DESCRIPTION placeholders.
                        ' The Where line is added only when a location exists, and the Notes line
                        ' only when the notes hold something other than CRLF pairs, spaces and
                        ' tabs. Notes of just CRLF and tabs give no Notes line.
                        sFullCalReplacement = "<span style=""font-family:Calibra,Helvetica;""><span style=""color:#888888;"">When:</span> $WHEN"

                        If Not String.IsNullOrEmpty(sVCalLocation) Then
                            sFullCalReplacement = sFullCalReplacement & "<br /><span style=""color:#888888;"">Where:</span> $WHERE"
                        End If

                        If Not String.IsNullOrEmpty(sVCalNotes) Then
                            If sVCalNotes.Replace(vbCr & vbLf, "").Replace(" ", "").Replace(vbTab, "").Length > 0 Then
                                sFullCalReplacement = sFullCalReplacement & "<br /><span style=""color:#888888;"">Notes:</span> $DESCRIPTION"
                            End If
                        End If

                        sFullCalReplacement = sFullCalReplacement & "<br /><br />*~*~*~*~*~*~*~*~*~*"

                        ' Notes are formatted and appended only when they are non-empty and do not
                        ' already contain the star-tilde separator followed by two CRLFs, compared
                        ' case-insensitively.
                        If String.IsNullOrEmpty(sVCalNotes) Then
                            ' do nothing
                        ElseIf InStr(sVCalNotes, "*~*~*~*~*~*~*~*~*~*" & vbCrLf & vbCrLf, CompareMethod.Text) = 0 Then
                            bAppendBodyContent = True
                        End If

                        ' now, we check the encoding
                        If Not String.IsNullOrEmpty(oMessage.CharSet) Then
                            If oMessage.CharSet.ToLower() <> "utf-8" Then
                                If bAppendBodyContent Then
                                    sVCalNotes = ARPDev.modStrings.HTMLFormatText(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(sVCalNotes, ""), oMessage.CharSet))
                                End If
                                If Not String.IsNullOrEmpty(sVCalLocation) Then
                                    sVCalLocation = ARPDev.modStrings.HTMLFormatText(Common.MakeUTF8ResponseString(Common.ConvertStringToByteArray(sVCalLocation, ""), oMessage.CharSet))
                                End If
                            Else
                                If bAppendBodyContent Then
                                    sVCalNotes = ARPDev.modStrings.HTMLFormatText(sVCalNotes)
                                End If
                                If Not String.IsNullOrEmpty(sVCalLocation) Then
                                    sVCalLocation = ARPDev.modStrings.HTMLFormatText(sVCalLocation)
                                End If
                            End If
                        Else
                            If bAppendBodyContent Then
                                sVCalNotes = ARPDev.modStrings.HTMLFormatText(sVCalNotes)
                            End If
                            If Not String.IsNullOrEmpty(sVCalLocation) Then
                                sVCalLocation = ARPDev.modStrings.HTMLFormatText(sVCalLocation)
                            End If
                        End If

                        ' Fills the placeholders; placeholders absent from the template are simply
                        ' not replaced. The original message body, when present, is appended below
                        ' the summary in the session body.
                        sReplacementCalBody = sFullCalReplacement.Replace("$WHEN", sVCalPeriod).Replace("$WHERE", sVCalLocation).Replace("$DESCRIPTION", sVCalNotes)

                        If bAppendBodyContent Then
                            sReplacementCalBody = sReplacementCalBody & "<br /><br />"
                        End If

                        If oMessage.Body IsNot Nothing Then
                            sReplacementCalBody = sReplacementCalBody & "<br/><br/>" & oMessage.Body
                        End If

                        Session("HTML_BODY") = sReplacementCalBody

                        ' Action prompts are offered only for non-recurrence items, and only when
                        ' the "Calendaring Enabled" option reads "1".
                        If String.IsNullOrEmpty(sRecurrenceId) Then

                            ' Maintain ability to turn calendaring on and off
                            Dim bCalendaringEnabled As Boolean = False
                            bCalendaringEnabled = GetMailboxOption("Calendaring Enabled", "", True) = "1"
                            If bCalendaringEnabled Then

                                Dim sVCalActions As String = ""

                                ' The METHOD value is compared in upper case. REQUEST gives a
                                ' response prompt, COUNTER and PUBLISH give the same update
                                ' prompt, REPLY depends on the attendee status, and CANCEL gives a
                                ' removal prompt. Any other method leaves the action empty, but
                                ' the script block is still registered.
                                If UCase(sType) = "REQUEST" Then
                                    sVCalActions = "AddVCalResponseAction('tdVCalPrompt', '" & oLanguageTokens.GetTokenValue("[ME_TXT-AnAppointmentRequestIsAttachedToThisMessage]", True) & ": ', '" & oMessage.MessageID & "', '" & EscapeJS_readlocal(oMessage.RelativeFolderPath) & "');"
                                ElseIf UCase(sType) = "COUNTER" Then
                                    sVCalActions = "AddVCalUpdateAction('tdVCalPrompt', '" & oLanguageTokens.GetTokenValue("[ME_TXT-AnAppointmentUpdateIsAttachedToThisMessage]", True) & " " & oLanguageTokens.GetTokenValue("[ME_TXT-UpdateYourCalendar?]", True) & " ', '" & oMessage.MessageID & "', '" & EscapeJS_readlocal(oMessage.RelativeFolderPath) & "');"
                                ElseIf UCase(sType) = "REPLY" Then
                                    Dim sAttendeeStatus As String = ""
                                    ' The PARTSTAT part of the ATTENDEE value read earlier is
                                    ' compared in upper case. Only ACCEPTED, DECLINED and
                                    ' TENTATIVE produce a prompt.
                                    sAttendeeStatus = CylaTia.Appointments.AppointmentItem.GetVCalMultipartPropVal(sVCalAttendee, "PARTSTAT").ToUpper()
                                    If sAttendeeStatus = "ACCEPTED" Then
                                        sVCalActions = "AddVCalUpdateAttendeeAction('tdVCalPrompt', '" & oLanguageTokens.GetTokenValue("[ME_TXT-ThisMeetingRequestWasAccepted!]", True) & " " & oLanguageTokens.GetTokenValue("[ME_TXT-UpdateYourCalendar?]", True) & " ', '" & oMessage.MessageID & "', '" & EscapeJS_readlocal(oMessage.RelativeFolderPath) & "');"
                                    End If
                                    If sAttendeeStatus = "DECLINED" Then
                                        sVCalActions = "AddVCalUpdateAttendeeAction('tdVCalPrompt', '" & oLanguageTokens.GetTokenValue("[ME_TXT-ThisMeetingRequestWasDeclined!]", True) & " " & oLanguageTokens.GetTokenValue("[ME_TXT-UpdateYourCalendar?]", True) & " ', '" & oMessage.MessageID & "', '" & EscapeJS_readlocal(oMessage.RelativeFolderPath) & "');"
                                    End If
                                    If sAttendeeStatus = "TENTATIVE" Then
                                        sVCalActions = "AddVCalUpdateAttendeeAction('tdVCalPrompt', '" & oLanguageTokens.GetTokenValue("[ME_TXT-ThisMeetingRequestWasTentativelyAccepted!]", True) & " " & oLanguageTokens.GetTokenValue("[ME_TXT-UpdateYourCalendar?]", True) & " ', '" & oMessage.MessageID & "', '" & EscapeJS_readlocal(oMessage.RelativeFolderPath) & "');"
                                    End If
                                ElseIf UCase(sType) = "PUBLISH" Then
                                    sVCalActions = "AddVCalUpdateAction('tdVCalPrompt', '" & oLanguageTokens.GetTokenValue("[ME_TXT-AnAppointmentUpdateIsAttachedToThisMessage]", True) & " " & oLanguageTokens.GetTokenValue("[ME_TXT-UpdateYourCalendar?]", True) & " ', '" & oMessage.MessageID & "', '" & EscapeJS_readlocal(oMessage.RelativeFolderPath) & "');"
                                ElseIf UCase(sType) = "CANCEL" Then
                                    sVCalActions = "AddVCalCancelAction('tdVCalPrompt', '" & oLanguageTokens.GetTokenValue("[ME_TXT-TheAttachedAppointmentHasBeenCancelled]", True) & " " & oLanguageTokens.GetTokenValue("[ME_TXT-RemoveFromCalendar?]", True) & " ', '" & oMessage.MessageID & "', '" & EscapeJS_readlocal(oMessage.RelativeFolderPath) & "');"
                                End If

                                ' Wraps the action call in a script block and registers it once as
                                ' a startup script under the key "GenerateVCalFields".
                                Dim sVCalFunctions As String = "<script language='JavaScript'>" & vbCrLf
                                sVCalFunctions = sVCalFunctions & "<!--" & vbCrLf
                                sVCalFunctions = sVCalFunctions & sVCalActions & vbCrLf
                                sVCalFunctions = sVCalFunctions & "// -->" & vbCrLf
                                sVCalFunctions = sVCalFunctions & "</script>"

                                Page.ClientScript.RegisterStartupScript(Page.[GetType](), "GenerateVCalFields", sVCalFunctions)

                            End If

                        End If

                    Else

                        Session("HTML_BODY") = ""

                    End If

                Else

                    ' For a non-calendar message, the plain body goes to the session and the
                    ' calendar header is hidden.
                    Session("HTML_BODY") = oMessage.Body

                    bShowCalHeader = False

                End If

                Dim sMessage As New CylaTia.Messages.MailMessages

                ' Recipient headers are decoded as UTF-8. The BCC list is passed through the
                ' address-alias preparation before decoding.
                ToRecipients = ARPDev.TransferEncoding.DecodeMIMEHeader(oMessage.ToRecipientsAlias, "UTF-8")
                CCRecipients = ARPDev.TransferEncoding.DecodeMIMEHeader(oMessage.CCRecipientsAlias, "UTF-8")
                BCCRecipients = ARPDev.TransferEncoding.DecodeMIMEHeader(CylaTia.Messages.MailMessages.WebPrep_AddressAlias(oMessage.BCCRecipients), "UTF-8")

                MIMECharset = oMessage.CharSet

                sCharset = "UTF-8"

                ' Removes a backslash that precedes any non-backslash character. For example,
                ' O\'Neil becomes O'Neil, and a\\b becomes a\b. It is applied only to FromAlias
                ' and ToRecipients.
                Dim oRE As New Regex("\\([^\\])")

                FromAlias = oRE.Replace(FromAlias, "$1")
                ToRecipients = oRE.Replace(ToRecipients, "$1")

                If Me.Attachments Then
                    ' Attachment links are built against the application's virtual directory, and
                    ' only when the message has attachments.
                    gAttachmentLinks = oMessage.GetAttachmentsJSList(WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath")), Request)
                End If

                If Not String.IsNullOrEmpty(oMessage.DispositionNotificationTo) AndAlso Not oMessage.DispositionNotificationTo.StartsWith(" ") Then DispositionNotificationTo = oMessage.DispositionNotificationTo

            Catch ex As Exception
            End Try

        Else
            ' A failed fetch ends the response here with a skinned "no message selected" page, so
            ' nothing after this branch runs.
            Response.Write("<html><head><link rel=""stylesheet"" TYPE=""text/css"" href=""" & Session("skin") & Features.GetSkinCSSFileName() & """><body class=""ME_messages"" marginheight=""0"" topmargin=""0"" leftmargin=""0"" rightmargin=""0"" marginwidth=""0""><table class=""ME_ButtonBG"" cellpadding=""0"" cellspacing=""0"" border=""0"" width=""100%""><tr><td valign=""top"" width=""100%""><br/>&nbsp;<br/>")
            Response.Write("</td></tr></table>")
            Response.Write("<br/><br/><br/><table width=""100%""><tr><td align=""center"" class=""ME_StandardText"">" & oLanguageTokens.GetTokenValue("[ME_TXT-NoMessageSelected]", True) & "</td></tr></table></body></html>")
            Response.End()
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Selects the first list item whose value matches, ignoring case. An empty argument matches
    ''' the default item, whose value is "". With no match, the current selection stays.
    ''' </summary>
    Private Sub SelectCharSet(Optional ByVal sCharSet As String = "")
        Dim dlItem As ListItem

        For Each dlItem In dlCharSet.Items
            If UCase(dlItem.Value) = UCase(sCharSet) Then
                dlCharSet.SelectedValue = dlItem.Value
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first item always has the value "", so choosing it makes loadCharset remove the charset
    ''' override. Its label adds the message charset in brackets when one is known.
    ''' </summary>
    Private Sub LoadCharSets(Optional ByVal sCharset As String = "")
        If sCharset <> "" Then
            dlCharSet.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-Message]", True) & " [" & sCharset & "]", ""))
        Else
            dlCharSet.Items.Add(New ListItem(oLanguageTokens.GetTokenValue("[ME_TXT-Message]", True), ""))
        End If
        Dim oUtils As New CylaTia.Web.Utilities
        oUtils.FillCharsetList(dlCharSet)
    End Sub

    ''' <summary>
    ''' True only when the browser type starts with "IE", ignoring case; in every other case the
    ''' function returns its default of False.
    ''' </summary>
    Public Function ScrollableDIVsSupported() As Boolean
        If UCase(Left(Request.Browser.Type, 2)) = "IE" Then ScrollableDIVsSupported = True
    End Function

    'This method will return the html attributes that allows for the message body area to scroll if it is too long. This method
    'is only performed if the IE version is more recent that the preview pane was available
    Public Function GetMessageAreaStyle() As String

        ' Both a preview state and a browser type starting with "IE" are needed for the
        ' fixed-height scrolling style.
        If ParseRequestArgument("State") = "Preview" And ScrollableDIVsSupported() Then
            Return " style=""width:auto;height:100px;overflow:auto;"""
        End If
        GetMessageAreaStyle = ""

    End Function


    ''' <summary>
    ''' Uses the target numbering of GetComposeAction: 0 opens a new window or dialog, and 1 uses
    ''' the opposite pane.
    ''' </summary>
    Function GetTarget() As Integer
        If bAllowNewWindows Then GetTarget = 0 Else GetTarget = 1
    End Function

    Function GetNewWindowStatusCode() As Integer
        If Not bIsNewWindow Then
            GetNewWindowStatusCode = 0
        Else
            GetNewWindowStatusCode = 1
        End If
    End Function

    ''' <summary>
    ''' Example: with PreviewPane True, Target 1 and URL "a.aspx?x=1", the result is
    ''' "window.parent.location='a.aspx?x=1';". Targets 3 and 4 in preview add "&amp;Preview=1", so
    ''' the URL must already hold a query string. Any target outside 0 to 4 returns "".
    ''' </summary>
    Function GetComposeAction(ByVal PreviewPane As Boolean, ByVal Target As Integer, ByVal sURL As String) As String
        '"Target" refers to where the follow on window will appear, 0=New Window/Dialog, 1=Opposite Pane in Webmail, 2=Same Window, 3=Same Window except Preview pane allowed, 4= Opposite pane except Preview pane allowed
        Dim sLocationProperty As String = "window.location"
        Dim sLocationExpression As String

        Dim sWindowLocation As String = "window.location"

        GetComposeAction = ""
        ' In preview, only the opposite-pane property switches to the parent window; same-window
        ' navigation still uses window.location.
        If PreviewPane Then sLocationProperty = "window.parent.location" : sWindowLocation = "window.location"

        Select Case Target

            Case 0

                ' In preview, target 0 opens a 700 by 350 window through OpenNewWindow. Outside
                ' preview it navigates the current window.
                If PreviewPane Then GetComposeAction = "OpenNewWindow( '" & sURL & "',700,350);" Else GetComposeAction = sWindowLocation & "='" & sURL & "';"

            Case 1

                GetComposeAction = sLocationProperty & "='" & sURL & "';"

            Case 2

                GetComposeAction = sWindowLocation & "='" & sURL & "';"

            Case 3

                If PreviewPane Then GetComposeAction = "window.location='" & sURL & "&Preview=1';" Else GetComposeAction = "window.location='" & sURL & "';"

            Case 4

                If PreviewPane Then GetComposeAction = "window.location='" & sURL & "&Preview=1';" Else GetComposeAction = sLocationProperty & "='" & sURL & "';"


        End Select

    End Function


    ''' <summary>
    ''' Enabled only when the registry value "SMS" equals 1; an absent or other value leaves it off.
    ''' </summary>
    Function AllowSMSConversations() As Boolean
        AllowSMSConversations = False

        If RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "SMS") = 1 Then
            AllowSMSConversations = True
        End If

    End Function

    ''' <summary>
    ''' Both branches add the current time as an OLE date, so each generated URL differs. The
    ''' non-preview branch also forwards State, NewWindow and WindowContext. Without attachments the
    ''' link is empty.
    ''' </summary>
    Function GetAttachmentLink() As String

        If Attachments Then

            If ParseRequestArgument("State") = "Preview" Then
                GetAttachmentLink = "window.open('ListAttachments.aspx?Mode=Read&ID=" & MessageID & "&Folder=" & EscapeJS_readlocal(Server.UrlEncode(ParseRequestArgument("Folder", SessionValidation.ArgumentShape.Path))) & "&ComposeMode=Attachments&Preview=1&Page=" & ParseRequestArgument("Page") & "&" & EscapeJS_readlocal(gURI) & "&TS=" & Now.ToOADate & "','_self')"
            Else
                ' Note that "_self" is the specified param for target, instead of "_top" because it uses the "cylatia.js" version of window.open
                GetAttachmentLink = "window.open('ListAttachments.aspx?Mode=Read&ID=" & MessageID & "&Folder=" & EscapeJS_readlocal(Server.UrlEncode(ParseRequestArgument("Folder", SessionValidation.ArgumentShape.Path))) & "&ComposeMode=Attachments&State=" & ParseRequestArgument("State") & "&Page=" & ParseRequestArgument("Page") & "&NewWindow=" & ParseRequestArgument("NewWindow") & "&WindowContext=" & ParseRequestArgument("WindowContext") & "&" & EscapeJS_readlocal(gURI) & "&TS=" & Now.ToOADate & "','_self')"
            End If

        Else
            GetAttachmentLink = ""
        End If

    End Function

    ''' <summary>
    ''' The argument is URL-encoded and any apostrophes left in the encoded text are removed, so it
    ''' can sit in a single-quoted script string. Any error gives "".
    ''' </summary>
    Function GetRequestItem(ByVal sItem As String) As String

        Try
            GetRequestItem = Replace(HttpUtility.UrlEncode(ParseRequestArgument(sItem)), "'", "")
        Catch ex As Exception
            GetRequestItem = ""
        End Try

    End Function

    ''' <summary>
    ''' SMS messages open the SMS compose page one folder up; all others open the regular compose
    ''' page.
    ''' </summary>
    Public Function GetEditorPage() As String
        If Not IsSMS Then

            Return "compose.aspx"

        End If

        Return "../SMS/compose.aspx"

    End Function

    ''' <summary>
    ''' Folder access comes from a security check with the "F" right when a URI argument exists.
    ''' Otherwise it comes from the public folder setting, or from the path not containing
    ''' "\Public". Preview mode forces MessageReadOnly to False whatever the access result.
    ''' </summary>
    Public Sub SetCommandButtons(ByVal oLanguageTokens As LanguageTokens, ByVal MessageChanged As Boolean, ByVal PreviewPane As Boolean)

        Dim FolderAccessFlag As Boolean = True
        Dim MessageReadOnly As Boolean

        Dim oSecurity As New Security()

        oSecurity.CurrentUser = gUserName
        oSecurity.CurrentPostoffice = gPostoffice

        If Len(ParseRequestArgument("URI")) > 0 Then
            FolderAccessFlag = oSecurity.HasAccess(ParseRequestArgument("URI"), "F")
        Else
            ' The match is case-insensitive and can occur anywhere in the path. "\Public
            ' Folders\Sales" matches, while "\Inbox" does not.
            FolderAccessFlag = PublicFoldersModificationPermitted() Or Not Regex.IsMatch(RelativeFolderPath, "\\Public", RegexOptions.IgnoreCase)
        End If

        If FolderAccessFlag Then
            MessageReadOnly = False
        Else
            MessageReadOnly = True
        End If

        If PreviewPane Then
            MessageReadOnly = False
        End If

    End Sub

    ''' <summary>
    ''' Builds the headers URL from the normalized folder path. NewWindow is forwarded only when new
    ''' windows are allowed, and CloseWindow=1 is added in a new window. The URL is then routed to
    ''' the opposite pane (target 1).
    ''' </summary>
    Function GetViewHeadersJSAction() As String

        GetViewHeadersJSAction = ""

        Dim sTargetURL As String

        sTargetURL = "Headers.aspx?ID=" & MessageID & "&Folder=" & EscapeJS_readlocal(Server.UrlEncode(RelativeFolderPath)) & "&Page=" & gPage & "&" & EscapeJS_readlocal(gURI)

        If bAllowNewWindows Then
            sTargetURL = sTargetURL & "&NewWindow=" & ParseRequestArgument("NewWindow")
        End If
        If bIsNewWindow Then sTargetURL = sTargetURL & "&CloseWindow=1"

        GetViewHeadersJSAction = GetComposeAction((ParseRequestArgument("State") = "Preview"), 1, sTargetURL)

    End Function

    ''' <summary>
    ''' Uses target 3 when new windows are allowed and target 4 otherwise, so in preview both end in
    ''' the current window with "&amp;Preview=1".
    ''' </summary>
    Function GetViewAttachmentsJSAction() As String

        GetViewAttachmentsJSAction = ""
        If bAllowNewWindows Then
            GetViewAttachmentsJSAction = GetComposeAction((ParseRequestArgument("State") = "Preview"), 3, "ListAttachments.aspx?Mode=Read&ID=" & MessageID & "&Folder=" & EscapeJS_readlocal(Server.UrlEncode(RelativeFolderPath)) & "&Page=" & gPage & "&NewWindow=" & ParseRequestArgument("NewWindow") & "&WindowContext=" & GetRequestItem("WindowContext") & "&" & EscapeJS_readlocal(gURI))
        Else
            GetViewAttachmentsJSAction = GetComposeAction((ParseRequestArgument("State") = "Preview"), 4, "ListAttachments.aspx?Mode=Read&ID=" & MessageID & "&Folder=" & EscapeJS_readlocal(Server.UrlEncode(RelativeFolderPath)) & "&Page=" & gPage & "&NewWindow=" & ParseRequestArgument("NewWindow") & "&WindowContext=" & GetRequestItem("WindowContext") & "&" & EscapeJS_readlocal(gURI))
        End If

    End Function

    ''' <summary>
    ''' Only HTML-encodes the date text; it does not parse or reformat it.
    ''' </summary>
    Function FixDate(ByVal sDate As String) As String
        FixDate = Server.HtmlEncode(sDate)
    End Function

    ''' <summary>
    ''' The script closes the window when new windows are allowed; otherwise it calls the client
    ''' ReturnToMessageList. It is registered under the key "ReturnToList".
    ''' </summary>
    Private Sub ReturnToMessageList(ByVal sMessageID As String)
        Dim sScript As String, sLocationProperty As String, Preview As String = ParseRequestArgument("Preview")

        sScript = "<script language=""javascript"">" & vbCrLf
        sScript = sScript & "<!--" & vbCrLf

        If bAllowNewWindows Then
            sScript = sScript & "self.close();" & vbCrLf
        Else
            sScript = sScript & "ReturnToMessageList();" & vbCrLf
        End If

        sScript = sScript & "// -->" & vbCrLf
        sScript = sScript & "</script>"

        Page.ClientScript.RegisterClientScriptBlock(Page.[GetType](), "ReturnToList", sScript)

    End Sub


    ''' <summary>
    ''' Used for both delete and move success. For ID "123" in a new window, the script calls
    ''' MessageDeleted('123', 1); in the main window, the second argument is 0.
    ''' </summary>
    Private Sub CloseWindowSuccess(ByVal sMessageID As String)
        Dim sScript As String, sCloseWindow As Integer = 0

        If bIsNewWindow Then
            sCloseWindow = 1
        End If

        sScript = "<script language=""javascript"">" & vbCrLf
        sScript = sScript & "<!--" & vbCrLf

        sScript = sScript & "MessageDeleted('" & sMessageID & "', " & sCloseWindow & ");" & vbCrLf

        sScript = sScript & "// -->" & vbCrLf
        sScript = sScript & "</script>"

        Page.ClientScript.RegisterClientScriptBlock(Page.[GetType](), "DeleteMessage", sScript)

    End Sub

    ''' <summary>
    ''' On a failed delete or move, the script returns the client to the message list under the key
    ''' "CloseWindow".
    ''' </summary>
    Private Sub CloseWindowFailure()
        Dim sScript As String

        sScript = "<script language=""JavaScript"">" & vbCrLf
        sScript = sScript & "<!--" & vbCrLf

        sScript = sScript & "ReturnToMessageList();" & vbCrLf

        sScript = sScript & "// -->" & vbCrLf
        sScript = sScript & "</script>"

        Page.ClientScript.RegisterClientScriptBlock(Page.[GetType](), "CloseWindow", sScript)

    End Sub

End Class
End Namespace
