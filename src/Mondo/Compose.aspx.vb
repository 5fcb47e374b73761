Imports ARPDev
Imports CylaTia.WebMail.Configuration
Imports Keyoti.RapidSpell
Imports CylaTia.Administration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CylaTia.MIME
Imports CylaTia.Messages
Imports System.Configuration
Imports System.Web
Imports CylaTia.Administration.Settings
Imports CylaTia.Administration.Settings.Identities
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Web.Configuration
Imports HtmlAgilityPack


Namespace Mondo
''' <summary>
''' Code-behind for the message composition page. On the first request it reads a mode argument and
''' fills the form fields: from an existing message (reply, reply all, forward), from a stored draft
''' (compose, save), from a contact (attach vCard) or from plain request arguments. On a postback it
''' copies the recipient boxes into public fields and transfers to AddRecipients.aspx. Most work
''' happens in InitialisePage, which calls the private helpers in a fixed order.
''' </summary>
Public Class Compose
    Inherits SecurePage

    Protected WithEvents uscToken As Global.CylaTia.Clients.WebMail.Mondo.uscLanguageToken
    Protected WithEvents litWindowTitle As Global.System.Web.UI.WebControls.Literal
    Protected WithEvents UscStyleHeader1 As Global.CylaTia.Clients.WebMail.Mondo.uscStyleHeader
    Protected WithEvents ScriptsInclude As Global.CylaTia.Clients.WebMail.Mondo.ScriptsInclude
    Protected WithEvents FrmCompose As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ddlPriority As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlMsgFrom As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtMsgTo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgCc As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgBcc As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMsgSubject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlAttachments As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents rapidSpellWebLauncher As Global.Keyoti.RapidSpell.RapidSpellWebLauncher
    Protected WithEvents txtMsgBody As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents LinkBtn1 As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents addrResHeader As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start
    Protected WithEvents addrResFooter As Global.CylaTia.Clients.WebMail.Mondo.uscPageBorder_End

    ''' <summary>
    ''' Public page state set during InitialisePage. Being public, these fields can be reached from
    ''' the page's inline markup and from other code that holds this page instance.
    ''' </summary>
    Public sSkinPath As String
    Public sReconnectPage As String
    Public sLogOffPagePath As String
    Public sTimeOutPagePath As String
    Public bAllowNewWindows As Boolean
    Public MsgFormat As String
    Public oPaths As New WebPath
    ''' <summary>
    ''' Chosen in InitialisePage from the message format. If the format is HTML but TinyMCE is not
    ''' installed, the field keeps the enum's default value. Spell-check setup, focus targets,
    ''' editor script and body reading all branch on it.
    ''' </summary>
    Public SelectedEditor As EditorSelection
    Private RelativeFolderPath As String

    '/* Account variables */
    Private gPostOffice As String
    Private gUserName As String
    Private gPassword As String
    Public MessageID As String
    Public gPageMode As String
    Public gDoSig As String

    ''' <summary>
    ''' The mailbox being worked on. It is either parsed from a URI argument, with an empty
    ''' password, or copied from the session user. It feeds every MailMessage opened by the mode
    ''' handlers.
    ''' </summary>
    Private gSelectedPostoffice As String = ""
    Private gSelectedMailbox As String = ""
    Private gSelectedPassord As String = ""
    Private gSelectedRelativeFolderPath As String = ""

    ''' <summary>
    ''' Values read from the source message by the reply, reply-all and forward handlers, and later
    ''' passed to GetReplyPrefix. From is also compared by InitialiseIdentityList to preselect the
    ''' sender entry.
    ''' </summary>
    Dim bHasAttachments As Boolean
    Private From As String
    Private ToRecipients As String
    Private CCRecipients As String
    Private ReplyTo As String

    ''' <summary>
    ''' Staging values for the form. Each mode handler fills them, and the end of the first-load
    ''' path copies them into the text boxes. AddRecipients refreshes the recipient fields from the
    ''' boxes just before Server.Transfer, so they stay readable on this page instance after the
    ''' transfer.
    ''' </summary>
    Public FrmMsgBcc As String
    Public FrmMsgCc As String
    Public FrmMsgFrom As String
    Public FrmMsgSubject As String
    Public FrmMsgTo As String
    Public FrmMsgBody As String
    Public FrmPriority As String

    ''' <summary>
    ''' Cached licence result for AddressBookAvailable. -1 means the licence has not been checked
    ''' yet.
    ''' </summary>
    Public mAddressBookAvailable As Long = -1

    Private Subject As String
    Private Received As String
    Private Body As String
    Private Recipient As String

    Private gDefaultAddress As String

    '/* Language Token Objects */
    Private oLanguageTokens As LanguageTokens

    Public oUtilities As StoreUtilities
    Private oSecurity As Security

    ''' <summary>
    ''' Autosave interval. The default of 300000 is 5 minutes in milliseconds. A per-mailbox option
    ''' given in minutes is converted to this unit in InitialisePage.
    ''' </summary>
    Public gAutoSaveFrequency As Integer = 300000
    Public gAutoSaveEnabled As Boolean = True

    Public WindowContext As String

    ''' <summary>
    ''' Set from a registry flag in InitialisePage. It switches the sender list, the signature
    ''' source and recipient-based identity selection between identity data and address maps.
    ''' </summary>
    Public bIdentitiesEnabled As Boolean = False
    Public bSendRegistered As Boolean = False

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Init handler. It only runs the designer hook, which is empty, so all real setup happens
    ''' later in the Load handler.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Works out the body format. Older registered versions on iOS devices are forced to TEXT.
    ''' Otherwise the session copy is used when it is not empty; if it is empty, the user option is
    ''' read with "HTML" as the default and then cached in the session. InitialisePage clears the
    ''' session value on first load, so each new compose window reads the option again.
    ''' </summary>
    Public Function GetMsgFormat() As String

        Dim RegVersion As Integer
        Dim MsgFormat As String

        RegVersion = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\registration", "Product Version", 1, "")

        ' And does not short-circuit, so IsTouchClient runs even when the version check already
        ' fails. For example, with version 7 and an iPad user agent the result is "TEXT".
        If RegVersion < 8 And IsTouchClient() Then
            Return "TEXT"
        End If

        If Len(Session("MsgFormat")) > 0 Then
            MsgFormat = Session("MsgFormat")
        Else
            MsgFormat = Options.GetSingleUserOptionValue(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), "MsgFormat", "HTML", "")
            Session("MsgFormat") = MsgFormat
        End If

        Return MsgFormat

    End Function

    ''' <summary>
    ''' Returns 0 when the SessionTimeOutStatus option is 0. Any other value, including the default
    ''' of 1, returns the ASP.NET session timeout, which is measured in minutes.
    ''' </summary>
    Public Function GetSessionTimeOut() As Integer

        Select Case CylaTia.Administration.Options.GetOptionValue("SessionTimeOutStatus", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 1, "WebMail", -1, Nothing)
            Case 0
                Return 0
            Case 1
                Return Session.Timeout
            Case Else
                Return Session.Timeout
        End Select

    End Function

    ''' <summary>
    ''' Reads maxRequestLength (in kilobytes) through late binding on the httpRuntime configuration
    ''' section. Any failure while reading falls back to 0.
    ''' </summary>
    Public Function GetMaximumUploadSize() As Integer

        Dim obj As Object
        Try
            obj = WebConfigurationManager.GetSection("system.web/httpRuntime")
            Return obj.MaxRequestLength
        Catch ex As Exception
            Return 0 '//unlimited
        End Try

    End Function

    ''' <summary>
    ''' Upper-cases the user agent so that a case-sensitive Contains can match the iPhone, iPod and
    ''' iPad tokens anywhere in the header.
    ''' </summary>
    Public Function IsTouchClient() As Boolean
        Dim UserAgent As String

        UserAgent = UCase(Request.ServerVariables("HTTP_USER_AGENT"))

        If UserAgent.Contains("IPHONE") Then
            Return True
        ElseIf UserAgent.Contains("IPOD") Then
            Return True
        ElseIf UserAgent.Contains("IPAD") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Called on every postback. It captures the current To, Cc and Bcc box contents before handing
    ''' the request, with its form and query string preserved, to AddRecipients.aspx.
    ''' Server.Transfer ends the current response, so nothing in InitialisePage after this call runs
    ''' on a postback.
    ''' </summary>
    Public Sub AddRecipients()

        Me.FrmMsgTo = Me.txtMsgTo.Text
        Me.FrmMsgCc = Me.txtMsgCc.Text
        Me.FrmMsgBcc = Me.txtMsgBcc.Text
        Server.Transfer("AddRecipients.aspx", True)

    End Sub

    ''' <summary>
    ''' Every editor choice currently maps to the spell-check launcher's client-side object name, so
    ''' client script always talks to the same object.
    ''' </summary>
    Public Function SpellCheck_GetJSObjectName() As String

        Select Case Me.SelectedEditor
            Case Else
                Return Me.rapidSpellWebLauncher.ClientSideObject
        End Select

    End Function

    ''' <summary>
    ''' TinyMCE replaces the textarea with an iframe whose id is the textarea id plus "_ifr", so
    ''' focus has to target that element. Other editors focus the textarea itself.
    ''' </summary>
    Public Function GetEditorEntryFocusElement() As String

        Select Case Me.SelectedEditor
            Case EditorSelection.TinyMCE
                Return "txtMsgBody_ifr"
            Case Else
                Return "txtMsgBody"
        End Select

    End Function

    ''' <summary>
    ''' True only when a "dictionaries" folder exists under the configured directory and the editor
    ''' is RichSoup or TinyMCE. And is used, so the directory check runs even when the editor test
    ''' fails.
    ''' </summary>
    Public Function AdvertiseSpellButton() As Boolean
        Return System.IO.Directory.Exists(RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "") + "\dictionaries") And (Me.SelectedEditor = EditorSelection.RichSoup Or Me.SelectedEditor = EditorSelection.TinyMCE)
    End Function

    ''' <summary>
    ''' Builds the client script that initialises the editor. Only TinyMCE produces script; every
    ''' other editor yields an empty string.
    ''' </summary>
    Public Function Editor_PageVariableInitialisation(Optional ByVal bInitialiseRapidSpell As Boolean = True) As String
        Dim strEditorJS As String

        strEditorJS = ""
        Select Case Me.SelectedEditor
            Case EditorSelection.TinyMCE
                ' Passes the session language, the user's editor font and size options, ResizeBody
                ' callbacks for both editor hooks, and two application-level switches for
                ' right-to-left support and paste styling.
                strEditorJS = Editor_TinyMCE_Library(Server, Request, "textarea", CStr(Session("lang")), False, False, Options.GetEditorFontSize(CStr(Session("POSTOFFICE")), CStr(Session("AUTH_USERNAME")), Nothing), Options.GetEditorFont(CStr(Session("POSTOFFICE")), CStr(Session("AUTH_USERNAME")), Nothing), "ResizeBody();", "ResizeBody();", Application("Editor_RTLSupport"), Application("Editor_PasteWebKitStyles"))
            Case Else
                strEditorJS = ""
        End Select

        Return strEditorJS
    End Function

    ''' <summary>
    ''' Chooses the element to focus on load. Both reply modes go to the body. When no AddressTo
    ''' argument is present, or in AttachVCard mode, focus goes to the To box. Otherwise the subject
    ''' box is focused. For example, Mode=Forward with AddressTo set focuses txtMsgSubject.
    ''' </summary>
    Public Function GetPageFocusTargetID() As String

        If UCase(gPageMode) = "REPLY" Or UCase(gPageMode) = "REPLYALL" Then
            Return GetEditorEntryFocusElement()
        ElseIf String.IsNullOrEmpty(ParseRequestArgument("AddressTo", SessionValidation.ArgumentShape.Any, "")) Or UCase(gPageMode) = "ATTACHVCARD" Then
            Return "txtMsgTo"
        End If
        Return "txtMsgSubject"

    End Function

    Public Function GetVirtualApplicationPath() As String
        Return WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath"))
    End Function

    ''' <summary>
    ''' Configures the spell-check launcher. The licence key comes from appSettings, and the tooltip
    ''' and button caption from a language token. It then sets the GUI and parser languages and
    ''' picks a dictionary file. The default path is built from the language's full name; for a full
    ''' name of German it would be &lt;config dir&gt;\dictionaries\German\German.dict.
    ''' </summary>
    Private Sub InitialiseSpellChecker(ByVal langID As String)
        Dim LangData As SortedList = Features.GetAvailableLangData("", "")
        Dim LangFullName As String
        Dim sDictPath As String
        Dim sDictFilePath As String

        rapidSpellWebLauncher.LicenseKey = System.Configuration.ConfigurationManager.AppSettings("rsweb-license-key")
        rapidSpellWebLauncher.ToolTip = oLanguageTokens.GetTokenValue("[ME_TXT-CheckSpelling]", True)
        rapidSpellWebLauncher.WarnDuplicates = True
        rapidSpellWebLauncher.Button.Value = oLanguageTokens.GetTokenValue("[ME_TXT-CheckSpelling]", True)

        sDictPath = RegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory", "", "")
        LangFullName = Features.GetLangFullName(LangData, langID)
        sDictFilePath = sDictPath & "\dictionaries\" & LangFullName & "\" + LangFullName + ".dict"

        ' The language code is upper-cased, so "de" and "DE" behave the same. Codes not listed
        ' fall back to the English_UK interface and parser.
        Select Case UCase(langID)
            Case "EN"
                rapidSpellWebLauncher.GuiLanguage = LanguageType.English_UK
                rapidSpellWebLauncher.LanguageParser = LanguageType.English_UK
                ' English ignores the full-name path and always uses the US-English dictionary.
                sDictFilePath = sDictPath & "\dictionaries\US-English\us-english.dict"
            Case "DE"
                rapidSpellWebLauncher.GuiLanguage = LanguageType.German
                rapidSpellWebLauncher.LanguageParser = LanguageType.German
            Case "ES"
                rapidSpellWebLauncher.GuiLanguage = LanguageType.Spanish
                rapidSpellWebLauncher.LanguageParser = LanguageType.Spanish
            Case "FR"
                rapidSpellWebLauncher.GuiLanguage = LanguageType.French
                rapidSpellWebLauncher.LanguageParser = LanguageType.French
            Case "IT"
                rapidSpellWebLauncher.GuiLanguage = LanguageType.Italian
                rapidSpellWebLauncher.LanguageParser = LanguageType.Italian
            Case "NL"
                rapidSpellWebLauncher.GuiLanguage = LanguageType.Dutch
                rapidSpellWebLauncher.LanguageParser = LanguageType.Dutch
            Case "PT"
                rapidSpellWebLauncher.GuiLanguage = LanguageType.Portuguese
                rapidSpellWebLauncher.LanguageParser = LanguageType.Portuguese
            Case "PL"
                rapidSpellWebLauncher.GuiLanguage = LanguageType.English_UK
                rapidSpellWebLauncher.LanguageParser = LanguageType.French
            Case Else
                rapidSpellWebLauncher.GuiLanguage = LanguageType.English_UK
                rapidSpellWebLauncher.LanguageParser = LanguageType.English_UK
        End Select

        ' If the computed dictionary file is absent, the US-English dictionary is used instead.
        ' This keeps DictFile from pointing at a missing file when a language has no installed
        ' dictionary.
        If File.Exists(sDictFilePath) Then
            rapidSpellWebLauncher.DictFile = sDictFilePath
        Else
            sDictFilePath = sDictPath & "\dictionaries\US-English\us-english.dict"
            rapidSpellWebLauncher.DictFile = sDictFilePath
        End If

    End Sub

    ''' <summary>
    ''' Shows or hides the body box and the spell-check launcher together, so the launcher never
    ''' appears without the text it checks.
    ''' </summary>
    Public Sub Editor_Text_SetVisibility(ByVal bVisible As Boolean)

        rapidSpellWebLauncher.Visible = bVisible
        txtMsgBody.Visible = bVisible

    End Sub

    ''' <summary>
    ''' Setup used for every editor except TinyMCE. Right-to-left languages get dir="RTL" on the
    ''' body box, and markup in the text is skipped during checking.
    ''' </summary>
    Private Sub InitialiseSpellChecking_RSWeb(ByVal sLanguage As String)

        If IsRTL(sLanguage) Then
            txtMsgBody.Attributes.Add("dir", "RTL")
        End If
        rapidSpellWebLauncher.IgnoreXML = True

    End Sub

    ''' <summary>
    ''' TinyMCE setup. It applies the same right-to-left handling, but tells the launcher to read
    ''' text through the client-side text box interface instead of setting IgnoreXML.
    ''' </summary>
    Private Sub InitialiseSpellChecking_TinyMCE(ByVal sLanguage As String)

        If IsRTL(sLanguage) Then
            txtMsgBody.Attributes.Add("dir", "RTL")
        End If
        rapidSpellWebLauncher.TextComponentInterface = TextComponentInterfaceType.TextBoxClientSide

    End Sub

    ''' <summary>
    ''' Parses the HTML and removes every style element before returning the document's outer HTML.
    ''' HtmlAgilityPack's SelectNodes returns Nothing when nothing matches, hence the check before
    ''' the loop.
    ''' </summary>
    Private Function PrepareMessageContentsForDisplay(data As String) As String
        Dim doc As HtmlDocument = New HtmlDocument()
        doc.LoadHtml(data)
        If doc.DocumentNode IsNot Nothing Then

            Dim coll As HtmlNodeCollection = doc.DocumentNode.SelectNodes("//style")
            If coll IsNot Nothing Then
                For Each n As HtmlNode In coll
                    n.Remove()
                Next n
            End If

        End If

        Return doc.DocumentNode.OuterHtml
    End Function

    ''' <summary>
    ''' Writes a localized notice with a link to read.aspx in Close mode, carrying the session id
    ''' and validation token. Response.End then stops the request, so the mode handler that called
    ''' it never reaches the form-filling code after its Select Case.
    ''' </summary>
    Private Sub DisplayClosedDraftDeletedMessage()

        Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Messagehasbeendeletedandnolongerexists.]", True) + "<br />")
        Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Pleaseclick]", True) + " <a href='read.aspx?Mode=Close&ME_SID=" & Session("ME_SID") & "&ME_VALIDATIONTOKEN=" & Session("ME_VALIDATIONTOKEN") & "'>")
        Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-Here]", True) + "</a> ")
        Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-toclosethiswindow]", True))

        Response.End()

    End Sub

    ''' <summary>
    ''' Builds the reply subject. "Re: Hi" is kept as is, since the test is case-insensitive. "FW:
    ''' Hi" becomes "RE: Hi" because Mid from position 4 keeps the original space. "Hi" becomes "RE:
    ''' Hi".
    ''' </summary>
    Private Function ComposeReplySubject(ByVal Subject As String) As String

        If UCase(Left(Subject, 3)) = "RE:" Then
            Return Subject
        ElseIf UCase(Left(Subject, 3)) = "FW:" Then
            Return "RE:" & Mid(Subject, 4)
        End If
        Return "RE: " & Subject

    End Function

    ''' <summary>
    ''' Applies only to HTML-capable editors, and acts on FrmMsgBody, so it must run after the body
    ''' has been prepared. The registry limit is in kilobytes, 5000 by default. With that default,
    ''' any body longer than 5000*1024 = 5,120,000 characters is cut to exactly that length.
    ''' </summary>
    Private Sub TruncateMessageForContinueEditing(ByRef oMsg As MailMessage)

        If EditorIsHTMLCapable(Me.SelectedEditor) Then
            Dim lMaxSizeAllowed As Long = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Message Truncation Size", 5000, "")
            If Me.FrmMsgBody.Length > (lMaxSizeAllowed * 1024) Then
                Me.FrmMsgBody = Me.FrmMsgBody.Substring(0, lMaxSizeAllowed * 1024)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds inline images for a reply. It collects images whose src starts with "cid:" and
    ''' creates a new draft in \Drafts under a fresh MessageID. Each referenced part is copied from
    ''' the original message into the draft, the body's image links are rewritten to point at the
    ''' draft, and the draft is saved. It returns the rewritten HTML, or "" when there are no cid
    ''' images, which tells the caller to use the plain body. It also changes MessageID and the
    ''' session folder.
    ''' </summary>
    Private Function ProcessNewHTMLDraftMessageForContinuedEditing(ByRef oMsg As MailMessage) As String

        Dim doc As HtmlDocument
        Dim htmlBody As String

        Dim oReconstitutedMessage As MailMessage = Nothing

        doc = New HtmlDocument

        doc.LoadHtml(oMsg.GetHTMLBody(False, True))

        ' Any exception while copying images is swallowed. If the draft object was already
        ' created, it is still saved below with whatever images were added before the failure.
        Try

            ' The XPath contains() test is case-sensitive and matches "cid:" anywhere in src. The
            ' StartsWith check inside the loop then keeps only true cid: prefixes, in any case.
            Dim imgNodes As HtmlNodeCollection = doc.DocumentNode.SelectNodes("//img[contains(@src,'cid:')]")
            Dim imgSource As String = ""
            Dim contentID As String = ""
            Dim attID As String = ""

            If imgNodes Is Nothing = False Then

                ' Overwrites the page's MessageID. From here on, the ID stored in the session at
                ' the end of first load is the draft created here.
                MessageID = MailMessage.GetUniqueMessageID()

                oReconstitutedMessage = New MailMessage

                oReconstitutedMessage.Postoffice = gSelectedPostoffice
                oReconstitutedMessage.UserName = gSelectedMailbox
                oReconstitutedMessage.RelativeFolderPath = "\Drafts"
                oReconstitutedMessage.MessageID = MessageID

                oReconstitutedMessage.ToRecipients = Me.FrmMsgTo
                oReconstitutedMessage.SetSubject(Me.FrmMsgSubject, "utf-8")

                For Each oImageNode As HtmlNode In imgNodes
                    imgSource = oImageNode.Attributes("src").Value

                    If imgSource.StartsWith("cid:", StringComparison.InvariantCultureIgnoreCase) Then

                        contentID = oImageNode.Attributes("src").Value

                        Dim oAtt As New Message.Attachment
                        Dim ContentType As String = ""

                        oAtt.Postoffice = gSelectedPostoffice
                        oAtt.UserName = gSelectedMailbox
                        ' The source part is looked up under the ID request argument, the original
                        ' message, because MessageID now holds the new draft's ID.
                        oAtt.MessageID = ParseRequestArgument("ID", SessionValidation.ArgumentShape.MessageID, "")
                        oAtt.RelativeFolderPath = oMsg.RelativeFolderPath

                        ' Drops the four-character "cid:" prefix. For example, "cid:img1@x" gives
                        ' the content ID "img1@x", which is reused on the copied attachment so the
                        ' body's references still resolve.
                        oAtt.ContentID = contentID.Substring(4)
                        oAtt.ContentLocation = ""
                        oAtt.SequenceID = ""

                        Dim AttByteArray As Byte() = oAtt.GetAttachmentAsBytes(ContentType)
                        ' Images whose bytes cannot be read are skipped. The draft is still built
                        ' from the remaining images.
                        If AttByteArray Is Nothing = False Then
                            oReconstitutedMessage.AddAttachment(AttByteArray, "", "", ContentType, oAtt.ContentID)
                        End If

                    End If

                Next

            End If

        Catch
        End Try

        If oReconstitutedMessage Is Nothing = False Then
            '// compose has to reference getcontent.aspx and not display cid's because live generation is unsupported.
            htmlBody = oMsg.ConvertIMGCIDToGetContent(oMsg.GetHTMLBody(True, True))

            Me.RelativeFolderPath = "\Drafts"
            Session("RelativeFolderPath") = Me.RelativeFolderPath
            ' Adds the draft's ID and folder to every getcontent.aspx link. For example,
            ' "getcontent.aspx?a=b" becomes "getcontent.aspx?ID=<new id>&FLD=\Drafts&a=b", so the
            ' images load from the saved draft.
            htmlBody = htmlBody.Replace("getcontent.aspx?", "getcontent.aspx?ID=" & MessageID & "&" & "FLD=" & Me.RelativeFolderPath & "&")
            oReconstitutedMessage.SetBodyHTML(htmlBody, False, "utf-8")
            oReconstitutedMessage.Save(False, 0)
            Return htmlBody
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Load handler and main flow. It resolves the session user and the target mailbox and folder,
    ''' reads autosave, window and format settings, picks the editor and sets up spell checking. On
    ''' first load it dispatches on Mode to fill the staging fields and then copies them into the
    ''' controls. On postback it transfers to AddRecipients.
    ''' </summary>
    Private Sub InitialisePage(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim oWebPath As New WebPath

        addrResHeader.Caption = uscToken.GetText("[ME_TXT-AddressResolutionProblem]", True)
        ' Resolved before anything else because InitialiseIdentityList, called from the mode
        ' handlers, compares addresses with it when identities are disabled.
        Me.gDefaultAddress = Me.GetDefaultCompositionAddress

        Me.WindowContext = SessionValidation.ParseArgument(Request.Item("WindowContext"), SessionValidation.ArgumentShape.Any, "", True)
        ' A missing user name means the session has expired. The user is redirected to the
        ' language-specific Timeout page, and Response.Redirect ends the request.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim langRoot As String = oWebPath.GetLanguageRootPath(Request)
            If Not IsNothing(langRoot) Then
                oWebPath = Nothing
                Response.Redirect(langRoot + "Timeout.aspx")
            End If
        End If

        ' The spell checker loads its client scripts from this folder under the application's
        ' virtual directory.
        rapidSpellWebLauncher.ClientFilesFolder = WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath")) + "/Keyoti_RapidSpell_Web_Common/"

        Dim strArg As String
        Dim LangPath As String

        Dim appName As String = WebPath.GetVirtualDirectoryName(Request, "Mondo", Application("MEWebPath"))
        LangPath = appName & "/Mondo/lang/sys/"

        sSkinPath = Session("skin")
        sReconnectPage = LangPath + "Reconnect.aspx"
        sTimeOutPagePath = LangPath + "Timeout.aspx"

        gPostOffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        Me.bIdentitiesEnabled = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Identities Enabled", 0, "") = 1

        ' A URI argument points at another mailbox and folder. That mailbox is opened with an
        ' empty password, and its resource part becomes a backslash-prefixed folder path.
        strArg = ParseRequestArgument("URI", SessionValidation.ArgumentShape.MailboxQuery, "")
        If Not String.IsNullOrEmpty(strArg) Then

            gSelectedPostoffice = Security.GetPostofficeFromURI(strArg)
            gSelectedMailbox = Security.GetMailboxFromURI(strArg)
            gSelectedRelativeFolderPath = "\" & Security.GetResourceFromURI(strArg)
            gSelectedPassord = ""

        Else

            gSelectedPostoffice = gPostOffice
            gSelectedMailbox = gUserName
            gSelectedPassord = gPassword

            ' Without a URI, the session user's own mailbox is used. A Folder argument has its
            ' slashes turned into backslashes, so "/Inbox/Work" becomes "\Inbox\Work". With no
            ' Folder argument, \Drafts is the default.
            If String.IsNullOrEmpty(ParseRequestArgument("Folder", SessionValidation.ArgumentShape.Identifier, "")) Then
                gSelectedRelativeFolderPath = "\Drafts"
            Else
                gSelectedRelativeFolderPath = Replace(ParseRequestArgument("Folder", SessionValidation.ArgumentShape.Identifier, ""), "/", "\")
            End If

        End If

        ' Removes backslash escaping before quotes, so a folder given as "\It\'s" becomes "\It's".
        gSelectedRelativeFolderPath = Replace(gSelectedRelativeFolderPath, "\'", "'")
        gSelectedRelativeFolderPath = Replace(gSelectedRelativeFolderPath, "\""", """")

        gPageMode = ParseRequestArgument("Mode", SessionValidation.ArgumentShape.Any, "")
        MessageID = ParseRequestArgument("ID", SessionValidation.ArgumentShape.MessageID, "")
        gDoSig = ParseRequestArgument("Sig", SessionValidation.ArgumentShape.MessageBody, "")
        Dim sAutoSaveEnabledValue As String = ""
        Dim lAutoSaveEnabledValue As Long = -1

        ' The mailbox option is checked first. A numeric 1 turns autosave on, any other number
        ' turns it off, and a non-numeric value makes CLng throw, which leaves it on. When the
        ' mailbox option is empty, the registry value is used, and -1 means it is unset, so the
        ' default of True stays.
        sAutoSaveEnabledValue = CylaTia.Administration.Options.GetMailboxOption(gSelectedPostoffice, gSelectedMailbox, "AutoSaveEnabled", "", False)
        If sAutoSaveEnabledValue <> "" Then
            Try
                gAutoSaveEnabled = CLng(sAutoSaveEnabledValue) = 1
            Catch ex As Exception
                gAutoSaveEnabled = True
            End Try
        Else
            '/* Use system setting */
            lAutoSaveEnabledValue = RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Autosave Enabled", -1, "")
            If lAutoSaveEnabledValue <> -1 Then
                gAutoSaveEnabled = (lAutoSaveEnabledValue = 1)
            End If

        End If

        ' The interval is only looked up while autosave is enabled. A numeric mailbox value is
        ' taken as minutes, so 2 becomes 2*60*1000 = 120000. Otherwise a non-empty numeric
        ' application value is used unconverted. Otherwise the 300000 default stays.
        If gAutoSaveEnabled Then

            Dim sSystemValue As String = Application("AutoSaveFrequency")
            Dim sMailboxValue As String = ""
            sMailboxValue = CylaTia.Administration.Options.GetMailboxOption(gSelectedPostoffice, gSelectedMailbox, "AutoSaveFrequency", "", False)
            If IsNumeric(sMailboxValue) Then
                gAutoSaveFrequency = CInt(sMailboxValue) * 60 * 1000
            ElseIf (Not sSystemValue Is Nothing AndAlso (sSystemValue.Length() > 0 And IsNumeric(sSystemValue))) Then
                gAutoSaveFrequency = CInt(sSystemValue)
            End If

        End If

        oUtilities = New StoreUtilities

        '/* Language Token Initialisation */
        oLanguageTokens = New LanguageTokens("Webmail", CStr(Session("lang")), False)
        ' The shared language dictionary is taken from application state, so token lookups do not
        ' reload language data for each request.
        oLanguageTokens.LanguageManager = CType(Application("LanguageManager"), Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String))))

        Dim LangData As SortedList
        Dim LangFullName As String

        ' A non-empty session value wins, and only "1" allows new windows. Otherwise the system
        ' option for this user is used.
        If Len(Session("AllowNewWindows")) > 0 Then
            Me.bAllowNewWindows = (Session("AllowNewWindows") = "1")
        Else
            Me.bAllowNewWindows = SystemOption.GetSystemOption("2", CStr(Session("AUTH_ACCOUNT")) + "/" + CStr(Session("AUTH_USERNAME")), "WebMail-AllowNewWindows", "", "", Nothing) = "1"
        End If

        ' Clearing the cached format on first load makes GetMsgFormat read the user option again.
        ' Postbacks keep the format used when the page opened.
        If Not Page.IsPostBack Then
            Session("MsgFormat") = ""
        End If
        MsgFormat = GetMsgFormat()

        ' InStr returns a position, so any format containing "HTML" counts as HTML. TinyMCE is
        ' chosen only if installed under the application path; otherwise SelectedEditor stays
        ' unset. Every non-HTML format selects RichSoup.
        If InStr(UCase(MsgFormat), "HTML") Then
            If IsTinyMCEAvailable(Request.PhysicalApplicationPath) Then
                SelectedEditor = EditorSelection.TinyMCE
            End If
        Else
            SelectedEditor = EditorSelection.RichSoup
        End If

        Dim strLang As String = CStr(Session("lang"))

        Select Case SelectedEditor
            Case EditorSelection.TinyMCE
                InitialiseSpellChecking_TinyMCE(strLang)
            Case Else
                InitialiseSpellChecking_RSWeb(strLang)
        End Select

        ' First request only. It saves the list view state for returning later, sets up the spell
        ' checker, fills the priority list, then builds the message according to Mode.
        If Not Page.IsPostBack Then

            '/* Enter the user's page/sort/filtered views, and store them in session variables for later use */
            Session("Page") = ParseRequestArgument("Page", SessionValidation.ArgumentShape.WholeNumber, "")
            Session("SortMode") = ParseRequestArgument("SortMode", SessionValidation.ArgumentShape.WholeNumber, "")
            Session("FilteredView") = ParseRequestArgument("FilteredView", SessionValidation.ArgumentShape.WholeNumber, "")

            ' The Select has only a Case Else, so the spell checker is set up for every editor.
            Select Case SelectedEditor
                Case Else
                    InitialiseSpellChecker(strLang)
            End Select

            '/* Initialise the priority options */
            '/* determine which mode is active: Compose, Reply, ReplyAll, Forward */
            LangData = Features.GetAvailableLangData("", "")
            LangFullName = Features.GetLangFullName(LangData, strLang)

            ' Must run before SetPriority at the end of this block, because selecting a value
            ' needs the three priority items to exist.
            InitialisePriorityOptions()

            ' Mode is parsed again with the PageMode shape and compared case-sensitively, so only
            ' the exact spellings below match. Anything else, including an empty value, falls to
            ' the generic new-message branch.
            Select Case ParseRequestArgument("Mode", SessionValidation.ArgumentShape.PageMode, "")

                '****** REPLY
                Case "Reply"

                    ' Reply: opens the original message in the selected folder and marks it read.
                    ' HTML-capable editors load it with HTML formatting; plain editors load it in
                    ' compose mode.
                    Dim oMessage As New MailMessage

                    oMessage.Postoffice = gSelectedPostoffice
                    oMessage.UserName = gSelectedMailbox
                    oMessage.Password = gSelectedPassord
                    oMessage.MessageID = MessageID
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    oMessage.RelativeFolderPath = gSelectedRelativeFolderPath

                    oMessage.MarkAsRead = LongBoolean.TRUE
                    oMessage.FlagStatus = CStr(Message.FlagStatus.ReadSeen)

                    If EditorIsHTMLCapable(Me.SelectedEditor) Then
                        oMessage.HTMLFormattingEnabled = True
                        oMessage.ComposeMode = False
                    Else
                        oMessage.HTMLFormattingEnabled = False
                        oMessage.ComposeMode = True
                    End If

                    oMessage.CurrentLanguage = CStr(Session("lang"))
                    oMessage.CurrentBase = "Mondo"
                    ' A failed load means the message no longer exists, and the else branch ends
                    ' the response with the deleted-message notice.
                    If oMessage.GetMessage(True, False, False, True, True, True, True, "") Then

                        ' Marks the original as answered, then caches the post office root path so
                        ' later requests skip resolving it again.
                        oMessage.SetProperty("ANSWERED", "1", 0)

                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                        From = oMessage.FromRecipients
                        ' Must follow the From assignment, since the sender list preselects the
                        ' entry whose address equals From.
                        InitialiseIdentityList()
                        ReplyTo = oMessage.ReplyTo
                        ToRecipients = oMessage.StripAddressList(Server.HtmlDecode(oMessage.ToRecipients))
                        CCRecipients = oMessage.StripAddressList(Server.HtmlDecode(oMessage.CCRecipients))
                        ' Runs after the list is built and replaces the preselection. The first
                        ' identity whose address appears in the original To list becomes the
                        ' sender.
                        SetIdentityFromMailbox(ToRecipients)
                        Subject = oMessage.Subject
                        Received = oMessage.MessageDate
                        Body = oMessage.Body
                        Recipient = oMessage.Recipient
                        ' Gives the reply its own ID, so the draft never overwrites the original
                        ' message.
                        MessageID = MailMessage.GetUniqueMessageID()

                        FrmMsgSubject = ComposeReplySubject(Subject)
                        ' A plain reply goes only to the Reply-To address. Cc is left empty.
                        FrmMsgTo = ReplyTo

                        ' Replies never carry attachments, so the list shows a disabled
                        ' placeholder.
                        ddlAttachments.Enabled = False
                        ddlAttachments.Items.Add(oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]", True))

                        litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Reply]", True) + " - " + Subject

                        Dim ReconstitutedBody As String = ""

                        If oMessage.HTMLFormattingEnabled Then
                            ReconstitutedBody = ProcessNewHTMLDraftMessageForContinuedEditing(oMessage)
                        End If

                        ' Uses the rebuilt HTML body when inline images were copied, otherwise the
                        ' original body. The three-argument overload puts the signature above the
                        ' reply prefix and the quoted text.
                        FrmMsgBody = PrepareMsgBodyText(EditorIsHTMLCapable(Me.SelectedEditor), oMessage.GetReplyPrefix(MsgFormat, From, ToRecipients, CCRecipients, Received), If(ReconstitutedBody.Length = 0, Body, ReconstitutedBody))

                        ' Called after FrmMsgBody is built, because that is the value it limits.
                        TruncateMessageForContinueEditing(oMessage)

                    Else

                        DisplayClosedDraftDeletedMessage()

                    End If

                    oMessage = Nothing


                    '****** REPLY ALL
                Case "ReplyAll"

                    ' Reply all loads the message the same way as Reply, but fills the recipients
                    ' differently: Cc comes from ReplyToCCEmail, and To is built from the Reply-To
                    ' or sender address plus ReplyToEmail.
                    Dim oMessage As New MailMessage

                    oMessage.Postoffice = gSelectedPostoffice
                    oMessage.UserName = gSelectedMailbox
                    oMessage.Password = gSelectedPassord
                    oMessage.MessageID = MessageID
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    oMessage.RelativeFolderPath = gSelectedRelativeFolderPath

                    oMessage.MarkAsRead = LongBoolean.TRUE
                    oMessage.FlagStatus = CStr(Message.FlagStatus.ReadSeen)

                    If EditorIsHTMLCapable(Me.SelectedEditor) Then
                        oMessage.HTMLFormattingEnabled = True
                        oMessage.ComposeMode = False
                    Else
                        oMessage.HTMLFormattingEnabled = False
                        oMessage.ComposeMode = True
                    End If

                    oMessage.CurrentLanguage = CStr(Session("lang"))
                    oMessage.CurrentBase = "Mondo"
                    If oMessage.GetMessage(True, False, False, True, True, True, True, "") Then
                        oMessage.SetProperty("ANSWERED", "1", 0)
                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                        From = oMessage.FromRecipients
                        InitialiseIdentityList()
                        ToRecipients = oMessage.StripAddressList(Server.HtmlDecode(oMessage.ToRecipients))
                        CCRecipients = oMessage.StripAddressList(Server.HtmlDecode(oMessage.ReplyToCCEmail))
                        SetIdentityFromMailbox(ToRecipients)
                        Subject = oMessage.Subject
                        Received = oMessage.MessageDate
                        Body = oMessage.Body
                        ReplyTo = oMessage.ReplyTo
                        Recipient = oMessage.Recipient

                        ' Uses the Reply-To header when it holds a valid address, otherwise the
                        ' sender's address.
                        If IsValidEmail(oMessage.ReplyTo) Then
                            FrmMsgTo = oMessage.ReplyTo
                        Else
                            FrmMsgTo = oMessage.FromRecipientsEmail
                        End If

                        FrmMsgSubject = ComposeReplySubject(Subject)
                        FrmMsgCc = CCRecipients

                        ' Appends ReplyToEmail with a comma separator. For example, an invalid
                        ' Reply-To, a sender of s@x and a ReplyToEmail of r@x give "s@x,r@x".
                        If Not String.IsNullOrEmpty(oMessage.ReplyToEmail) Then
                            If Not String.IsNullOrEmpty(FrmMsgTo) Then
                                FrmMsgTo = FrmMsgTo & ","
                            End If
                            FrmMsgTo = FrmMsgTo & oMessage.ReplyToEmail
                        End If

                        ddlAttachments.Enabled = False
                        ddlAttachments.Items.Add(oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]", True))

                        litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Reply]", True) + " - " + Subject


                        Dim ReconstitutedBody As String = ""

                        If oMessage.HTMLFormattingEnabled Then
                            ReconstitutedBody = ProcessNewHTMLDraftMessageForContinuedEditing(oMessage)
                        End If

                        FrmMsgBody = PrepareMsgBodyText(EditorIsHTMLCapable(Me.SelectedEditor), oMessage.GetReplyPrefix(MsgFormat, From, ToRecipients, CCRecipients, Received), If(ReconstitutedBody.Length = 0, Body, ReconstitutedBody))

                        TruncateMessageForContinueEditing(oMessage)


                    Else

                        DisplayClosedDraftDeletedMessage()

                    End If

                    oMessage = Nothing

                    '****** FORWARD
                Case "Forward"

                    ' Forward: opens the original, with \Inbox as the default folder, flags it as
                    ' forwarded, and copies its stored file into the user's Drafts under a new ID,
                    ' so its attachments come with the draft.
                    Dim oMessage As New MailMessage

                    MessageID = ParseRequestArgument("ID", SessionValidation.ArgumentShape.MessageID, "")

                    oMessage.Postoffice = gSelectedPostoffice
                    oMessage.UserName = gSelectedMailbox
                    oMessage.Password = gSelectedPassord

                    If gSelectedRelativeFolderPath = "" Then gSelectedRelativeFolderPath = "\Inbox"
                    oMessage.RelativeFolderPath = gSelectedRelativeFolderPath
                    oMessage.MarkAsRead = LongBoolean.TRUE
                    oMessage.MessageID = MessageID

                    oMessage.FlagStatus = CStr(Message.FlagStatus.ReadSeen)

                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    If EditorIsHTMLCapable(Me.SelectedEditor) Then
                        oMessage.HTMLFormattingEnabled = True
                        oMessage.ComposeMode = False
                    Else
                        oMessage.HTMLFormattingEnabled = False
                        oMessage.ComposeMode = True
                    End If

                    oMessage.CurrentLanguage = CStr(Session("lang"))
                    oMessage.CurrentBase = "Mondo"

                    If oMessage.GetMessage(True, False, False, True, True, True, True, "") Then

                        oMessage.SetProperty("$Forwarded", "1", 0)
                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                        Dim strOrigFileName As String
                        ' Case-insensitive check that the folder path starts with \PUBLIC. Public
                        ' folders are stored under PUBROOT, mailbox folders under
                        ' MAILROOT\<mailbox>.
                        If InStr(1, gSelectedRelativeFolderPath.ToUpperInvariant(), "\PUBLIC", CompareMethod.Binary) = 1 Then

                            If gSelectedRelativeFolderPath.ToUpperInvariant() = "\PUBLIC" Then
                                strOrigFileName = oMessage.GetPostofficeRootPath() & "\PUBROOT\" & MessageID
                            Else
                                ' Mid from position 8 keeps the remainder after "\PUBLIC",
                                ' including its backslash. So "\Public\Team" gives
                                ' <root>\PUBROOT\Team\<id>.
                                strOrigFileName = oMessage.GetPostofficeRootPath() & "\PUBROOT" & Mid(gSelectedRelativeFolderPath, Len("\PUBLIC") + 1) & "\" & MessageID
                            End If

                        Else
                            strOrigFileName = oMessage.GetPostofficeRootPath() & "\MAILROOT\" & gSelectedMailbox & gSelectedRelativeFolderPath & "\" & MessageID
                        End If

                        MessageID = MailMessage.GetUniqueMessageID()

                        ' The copy always goes into the session user's own Drafts, even when the
                        ' original came from another mailbox through a URI.
                        Dim strNewFileName As String = oMessage.GetPostofficeRootPath() & "\MAILROOT\" & gUserName & "\Drafts\" & MessageID
                        oMessage.CopyForwardFile(strOrigFileName, strNewFileName, "\Drafts")

                        From = oMessage.FromRecipients
                        InitialiseIdentityList()
                        ToRecipients = oMessage.StripAddressList(Server.HtmlDecode(oMessage.ToRecipients))
                        CCRecipients = oMessage.StripAddressList(Server.HtmlDecode(oMessage.CCRecipients))
                        SetIdentityFromMailbox(ToRecipients)
                        Subject = oMessage.Subject
                        Received = oMessage.MessageDate
                        Body = oMessage.Body
                        Recipient = oMessage.Recipient

                        FrmMsgTo = Server.HtmlEncode(oMessage.StripAddressList(From))

                        ' Builds the forward subject. "FW: Hi" is kept, "RE: Hi" becomes "FW: Hi",
                        ' and "Hi" becomes "FW: Hi".
                        If UCase(Left(Subject, 3)) = "FW:" Then
                            FrmMsgSubject = Subject
                        ElseIf UCase(Left(Subject, 3)) = "RE:" Then
                            FrmMsgSubject = "FW:" & Mid(Subject, 4)
                        Else
                            FrmMsgSubject = "FW: " & Subject
                        End If

                        ' The To box ends empty for forwards, whatever was assigned above, so the
                        ' user enters the new recipients.
                        FrmMsgTo = ""

                        FrmMsgBody = PrepareMsgBodyText(EditorIsHTMLCapable(Me.SelectedEditor), oMessage.GetReplyPrefix(MsgFormat, From, ToRecipients, CCRecipients, Received), Body)

                        ' Lists the attachment names of the forwarded message. A message without
                        ' attachments gets the disabled placeholder instead.
                        If oMessage.Attachment Then
                            PopulateForwardWithAttachments(oMessage)
                        Else
                            ddlAttachments.Enabled = False
                            ddlAttachments.Items.Add(oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]", True))
                        End If

                        litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Forwardthismessage]", True) + " - " + Subject

                    Else

                        DisplayClosedDraftDeletedMessage()

                    End If

                    oMessage = Nothing

                ' Compose reopens a saved draft by ID. It does not mark it read. Address headers
                ' are MIME-decoded as UTF-8, the stored body is used without a signature, and the
                ' priority comes from X-Priority.
                Case "Compose"

                    MessageID = ParseRequestArgument("ID", SessionValidation.ArgumentShape.MessageID, "")

                    Dim oMessage As New MailMessage

                    oMessage.Postoffice = gSelectedPostoffice
                    oMessage.UserName = gSelectedMailbox
                    oMessage.Password = gSelectedPassord
                    oMessage.RelativeFolderPath = gSelectedRelativeFolderPath
                    oMessage.MessageID = MessageID
                    oMessage.MarkAsRead = LongBoolean.FALSE
                    oMessage.FlagStatus = CStr(Message.FlagStatus.ReadSeen)

                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    If EditorIsHTMLCapable(Me.SelectedEditor) Then
                        oMessage.HTMLFormattingEnabled = True
                        oMessage.ComposeMode = False
                    Else
                        oMessage.HTMLFormattingEnabled = False
                        oMessage.ComposeMode = True
                    End If

                    oMessage.CurrentLanguage = CStr(Session("lang"))
                    oMessage.CurrentBase = "Mondo"

                    If oMessage.GetMessage(True, False, False, True, True, True, True, "") Then

                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                        From = oMessage.FromRecipients
                        FrmMsgSubject = oMessage.Subject
                        Received = oMessage.Received
                        FrmMsgBody = oMessage.Body
                        InitialiseIdentityList()
                        Recipient = TransferEncoding.DecodeMIMEHeader(oMessage.Recipient, "UTF-8", False, False)
                        FrmMsgTo = TransferEncoding.DecodeMIMEHeader(oMessage.ToRecipientsEmail, "UTF-8", False, False)
                        FrmMsgCc = TransferEncoding.DecodeMIMEHeader(oMessage.CCRecipientsEmail, "UTF-8", False, False)
                        FrmMsgBcc = TransferEncoding.DecodeMIMEHeader(oMessage.BCCRecipients, "UTF-8", False, False)
                        FrmPriority = oMessage.GetHeaderField("X-Priority")

                        litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-ComposeNewMsg]", True) + " - " + FrmMsgSubject

                        If Len(oMessage.GetHeaderField("Disposition-Notification-To")) > 0 Then
                        End If

                        If oMessage.Attachment Then
                            PopulateForwardWithAttachments(oMessage)
                        Else
                            ddlAttachments.Enabled = False
                            ddlAttachments.Items.Add(oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]", True))
                        End If

                    Else

                        DisplayClosedDraftDeletedMessage()
                    End If

                    oMessage = Nothing

                    '****** Handles save and return to draft mail
                Case "Save"

                    Dim strBody As String = ""
                    Dim strCharset As String = String.Empty
                    Using oMailbox As New Mailbox
                        oMailbox.Postoffice = Session("AUTH_ACCOUNT")
                        oMailbox.Mailbox = Session("AUTH_USERNAME")
                        strCharset = oMailbox.GetCharset()
                    End Using

                    Dim oCompose As Compose = CType(Context.Handler, Compose)
                    If oCompose Is Nothing = False Then
                        strBody = oCompose.GetMsgBodyText
                    End If

                    MessageID = SessionValidation.ParseArgument(Request.Item("ID"), SessionValidation.ArgumentShape.MessageID, "", True)

                    Dim oMessage As New MailMessage

                    oMessage.Postoffice = gSelectedPostoffice
                    oMessage.UserName = gSelectedMailbox
                    oMessage.Password = gSelectedPassord
                    oMessage.RelativeFolderPath = gSelectedRelativeFolderPath
                    oMessage.MessageID = MessageID
                    ' Form values are read by control name straight from Request.Form, not from
                    ' the controls.
                    oMessage.FromRecipients = SessionValidation.ParseArgument(Request.Form.Item("ddlMsgFrom"), SessionValidation.ArgumentShape.Any, "", True)
                    oMessage.CCRecipients = SessionValidation.ParseArgument(Request.Form.Item("txtMsgCc"), SessionValidation.ArgumentShape.Any, "", True)
                    oMessage.ToRecipients = SessionValidation.ParseArgument(Request.Form.Item("txtMsgTo"), SessionValidation.ArgumentShape.Any, "", True)
                    oMessage.BCCRecipients = SessionValidation.ParseArgument(Request.Form.Item("txtMsgBcc"), SessionValidation.ArgumentShape.Any, "", True)
                    oMessage.Subject = SessionValidation.ParseArgument(Request.Form.Item("txtMsgSubject"), SessionValidation.ArgumentShape.Any, "", True)
                    oMessage.Received = oUtilities.Date_FormatMailTime(Now)

                    oMessage.FlagStatus = CStr(Message.FlagStatus.Unread)
                    oMessage.CharSet = strCharset

                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    If EditorIsHTMLCapable(Me.SelectedEditor) Then
                        oMessage.HTMLFormattingEnabled = True
                        ' A case-sensitive "<BODY>" within the first 200 characters means a full
                        ' HTML document. Only the text between <BODY> and </BODY> is stored.
                        If InStr(1, Left(strBody, 200), "<BODY>") Then
                            oMessage.Body = StoreUtilities.GetSubString(strBody, "<BODY>", "</BODY>")
                        Else
                            oMessage.Body = strBody
                        End If
                    Else
                        oMessage.HTMLFormattingEnabled = False
                        oMessage.Body = strBody
                    End If

                    oMessage.Compose_SaveMessageDetails(True, True, 0)
                    Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath

                    Dim strPriority As String = Request.Form.Item("ddlPriority")

                    ' "1" and "5" map to the X-Priority and X-MSMail-Priority headers. "3",
                    ' normal, adds neither header.
                    Select Case strPriority
                        Case "1"
                            oMessage.AddHeader("X-Priority", "1")
                            oMessage.AddHeader("X-MSMail-Priority", "High")

                        Case "3"

                        Case "5"
                            oMessage.AddHeader("X-Priority", "5")
                            oMessage.AddHeader("X-MSMail-Priority", "Low")
                    End Select

                    '/* Handle the Notification to Sender */
                    If UCase(CStr(Request.Form.Item("chkNotify"))) = "ON" Then
                        oMessage.AddHeader("Disposition-Notification-To", "<" & oMessage.FromRecipients & ">")
                    Else
                        oMessage.RemoveHeader("Disposition-Notification-To")
                    End If

                    ' A fresh instance reloads the draft just saved, so the form shows the stored,
                    ' normalised values.
                    oMessage = New MailMessage
                    oMessage.MessageID = MessageID
                    oMessage.MarkAsRead = LongBoolean.TRUE
                    oMessage.Postoffice = gSelectedPostoffice
                    oMessage.UserName = gSelectedMailbox
                    oMessage.Password = gSelectedPassord
                    oMessage.RelativeFolderPath = gSelectedRelativeFolderPath
                    oMessage.FlagStatus = CStr(Message.FlagStatus.ReadSeen)

                    If EditorIsHTMLCapable(Me.SelectedEditor) Then
                        oMessage.HTMLFormattingEnabled = True
                        oMessage.ComposeMode = False
                    Else
                        oMessage.HTMLFormattingEnabled = False
                        oMessage.ComposeMode = True
                    End If

                    oMessage.CurrentLanguage = CStr(Session("lang"))
                    oMessage.CurrentBase = "Mondo"

                    If oMessage.GetMessage(True, False, False, True, True, True, True, "") Then

                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath

                        From = oMessage.FromRecipients
                        Recipient = oMessage.Recipient
                        FrmMsgTo = oMessage.StripAddressList(Server.HtmlDecode(oMessage.ToRecipients))
                        FrmMsgCc = oMessage.StripAddressList(Server.HtmlDecode(oMessage.CCRecipients))
                        FrmMsgBcc = oMessage.StripAddressList(Server.HtmlDecode(oMessage.BCCRecipients))
                        FrmMsgSubject = oMessage.Subject
                        InitialiseIdentityList()

                        FrmMsgBody = oMessage.Body

                        litWindowTitle.Text = "Compose" + "-" + FrmMsgSubject

                        ' Maps the X-MSMail-Priority header back to the list values. Unknown or
                        ' missing values leave the list unchanged.
                        Dim strPriorityHdr As String = oMessage.GetHeaderField("X-MSMail-Priority")
                        Select Case strPriorityHdr
                            Case "High"
                                ddlPriority.SelectedValue = "1"
                            Case "Normal"
                                ddlPriority.SelectedValue = "3"
                            Case "Low"
                                ddlPriority.SelectedValue = "5"
                        End Select

                        If Len(oMessage.GetHeaderField("Disposition-Notification-To")) > 0 Then
                        End If

                        If oMessage.Attachment Then
                            PopulateForwardWithAttachments(oMessage)
                        Else
                            ddlAttachments.Enabled = False
                            ddlAttachments.Items.Add(oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]", True))
                        End If

                    Else

                        DisplayClosedDraftDeletedMessage()

                    End If

                    oMessage = Nothing

                ' Attach vCard: the contact is attached only when licence 10104 is granted, the
                ' same licence AddressBookAvailable checks. The body comes from the raw MsgBody
                ' request item.
                Case "AttachVCard"

                    InitialiseIdentityList()

                    If Licensing.GrantedLicense(10104) = 1 Then
                        AttachContactToNewMessage()
                    End If

                    FrmMsgBody = PrepareMsgBodyText(EditorIsHTMLCapable(Me.SelectedEditor), Request.Item("MsgBody"))

                    litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-ComposeNewMsgWindowTitle]", True)

                ' Any other mode starts a new message from request arguments. If no ID was given,
                ' a fresh unique ID is generated.
                Case Else ' In case shiat happens!

                    InitialiseIdentityList()

                    MessageID = ParseRequestArgument("ID", SessionValidation.ArgumentShape.Any, "")
                    FrmMsgFrom = ParseRequestArgument("MsgFrom", SessionValidation.ArgumentShape.Any, "")
                    FrmMsgTo = ParseRequestArgument("MsgTo", SessionValidation.ArgumentShape.Any, "")
                    FrmMsgCc = ParseRequestArgument("MsgCc", SessionValidation.ArgumentShape.Any, "")
                    FrmMsgBcc = ParseRequestArgument("MsgBcc", SessionValidation.ArgumentShape.Any, "")
                    FrmMsgSubject = ParseRequestArgument("MsgSubject", SessionValidation.ArgumentShape.Any, "")
                    FrmMsgBody = PrepareMsgBodyText(EditorIsHTMLCapable(Me.SelectedEditor), ParseRequestArgument("MsgBody", SessionValidation.ArgumentShape.MessageBody, ""))
                    litWindowTitle.Text = oLanguageTokens.GetTokenValue("[ME_TXT-ComposeNewMsgWindowTitle]", True)
                    ddlAttachments.Enabled = False
                    ddlAttachments.Items.Add(oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]", True))

                    If MessageID = "" Then
                        Dim tempMessage As New MailMessage
                        MessageID = MailMessage.GetUniqueMessageID
                        tempMessage = Nothing
                    End If

            End Select
            ' Released only after the Select Case, because the mode handlers and
            ' PopulateForwardWithAttachments read tokens from it. Any token lookup added below
            ' this line would find Nothing.
            oLanguageTokens = Nothing

            ' Stores the ID of the message being edited for later requests, such as autosave or
            ' attaching files.
            Session("MessageID") = MessageID

            ' Normal priority, "3", is used when no X-Priority value was found.
            If Len(FrmPriority) <= 0 Then
                FrmPriority = "3"
            End If
            SetPriority(FrmPriority)

            ' Any failure while writing the controls is swallowed, so the page still renders with
            ' whatever fields were set.
            Try
                txtMsgTo.Text = FrmMsgTo
                txtMsgCc.Text = FrmMsgCc
                txtMsgBcc.Text = FrmMsgBcc
                txtMsgSubject.Text = FrmMsgSubject
                ' The setter writes FrmMsgBody into the body box for every editor.
                SetMsgBodyText = FrmMsgBody
            Catch ex As Exception
            End Try

        Else ' Postback

            AddRecipients()

        End If

        ' Every first load leaves the session's working folder set to \Drafts, where new drafts
        ' and attachments are saved.
        Me.RelativeFolderPath = "\Drafts"
        Session("RelativeFolderPath") = Me.RelativeFolderPath

    End Sub

    ''' <summary>
    ''' Creates an empty draft in the session user's Drafts with a new ID. It copies the contact
    ''' file from the selected mailbox's Contacts folder into Drafts as _myupload.vcf and attaches
    ''' it under a name built from the contact. It returns the attach result, or 0 when an earlier
    ''' step fails.
    ''' </summary>
    Private Function AttachContactToNewMessage() As Integer

        Dim ContactID As String = ParseRequestArgument("ContactID", SessionValidation.ArgumentShape.MessageID, "")
        Dim sRelativeFolderPath As String
        Dim Message As MailMessage
        sRelativeFolderPath = "\Drafts"
        Message = New MailMessage

        Dim strCharset As String = String.Empty
        Using oMailbox As New Mailbox
            oMailbox.Postoffice = gSelectedPostoffice
            oMailbox.Mailbox = gSelectedMailbox
            strCharset = oMailbox.GetCharset()
        End Using

        MessageID = MailMessage.GetUniqueMessageID
        Message.MessageID = MessageID
        Message.Postoffice = gPostOffice
        Message.UserName = gUserName
        Message.RelativeFolderPath = sRelativeFolderPath
        Message.HTMLFormattingEnabled = EditorIsHTMLCapable(Me.SelectedEditor)
        Message.FlagStatus = CStr(CylaTia.Messages.Message.FlagStatus.Unread)
        Message.TimezoneOffset = Session("offset")
        Message.CharSet = strCharset
        Message.CurrentLanguage = CStr(Session("lang"))
        Message.CurrentBase = "Mondo"
        Message.Body = ""

        ' A non-zero result means the draft was written. Only then is the contact copied and
        ' attached.
        If Message.Compose_SaveMessageDetails(True, True, 0) <> 0 Then

            Dim sAttachSource As String
            Dim sAttachDestination As String
            Dim FirstName As String
            Dim LastName As String
            Dim Email As String
            Dim sFullName As String
            Dim oStore As StoreItem

            sAttachSource = ""
            sAttachSource = Message.GetPostofficeRootPath() & "\MAILROOT\" & gSelectedMailbox & "\Contacts\" & ContactID

            If File.Exists(sAttachSource) Then
                sFullName = ""
                sAttachDestination = Message.GetPostofficeRootPath() & "\MAILROOT\" & gUserName & "\Drafts\"
                ' The copy overwrites any earlier _myupload.vcf, so one fixed staging file is
                ' reused for each contact attached.
                System.IO.File.Copy(sAttachSource, sAttachDestination + "_myupload.vcf", True)
                oStore = New StoreItem
                oStore.Postoffice = gSelectedPostoffice
                oStore.Mailbox = gSelectedMailbox
                oStore.Folder = "/Contacts"
                oStore.MessageClass = 1

                If oStore.OpenFolder(1) <> 0 Then
                    If oStore.SelectItem(ContactID) <> 0 Then
                        FirstName = CStr(oStore.GetProperty(ContactID, "PR_GIVEN_NAME"))
                        LastName = CStr(oStore.GetProperty(ContactID, "PR_SURNAME"))
                        ' The name is built from the given name and surname. For example, "Ann"
                        ' and "Lee" give "Ann Lee". If both are empty, it falls back to the
                        ' display name, then the email address, then the word Contact, so "Ann
                        ' Lee.VCF" or "Contact.VCF" becomes the attachment name.
                        sFullName = sFullName + IIf(FirstName.Length > 0, FirstName, "")
                        sFullName = sFullName + IIf(LastName.Length > 0, " " + LastName, "")

                        If sFullName.Length = 0 Then
                            Dim sDisplayName As String = Trim(CStr(oStore.GetProperty(ContactID, "PR_DISPLAY_NAME")))
                            Email = Trim(CStr(oStore.GetProperty(ContactID, "PR_EMAIL_ADDRESS")))
                            If sDisplayName.Length > 0 Then
                                sFullName = sDisplayName
                            ElseIf Email.Length > 0 Then
                                sFullName = Email
                            Else
                                sFullName = "Contact"
                            End If
                        End If

                        If sFullName.Length > 0 Then
                            sFullName = sFullName + ".VCF"
                        Else
                            sFullName = ContactID
                        End If

                        AttachContactToNewMessage = Message.Compose_AddAttachment("text/x-vcard", sAttachDestination, "_myupload.vcf", sFullName, sFullName)

                        ' An Integer in an If test is true when non-zero. A successful attach
                        ' lists the draft's attachments; a failed one shows the disabled
                        ' placeholder.
                        If AttachContactToNewMessage Then
                            PopulateForwardWithAttachments(Message)
                        Else
                            ddlAttachments.Enabled = False
                            ddlAttachments.Items.Add(oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]", True))
                        End If
                    End If
                    oStore.CloseFolder()
                    oStore = Nothing
                End If

            End If

            Message = Nothing

        End If

    End Function

    ''' <summary>
    ''' Default sender address for the session user. InitialisePage stores it for the sender list
    ''' built by InitialiseIdentityList.
    ''' </summary>
    Private Function GetDefaultCompositionAddress() As String
        Return Mailbox.GetDefaultSender(CStr(Session("AUTH_ACCOUNT")), CStr(Session("AUTH_USERNAME")), 1)
    End Function

    ''' <summary>
    ''' Reads the user's ReplyTo system option.
    ''' </summary>
    Private Function GetDefaultAddress() As String
        Return SystemOption.GetSystemOption("2", CStr(Session("AUTH_ACCOUNT")) + "/" + CStr(Session("AUTH_USERNAME")), "ReplyTo", "", "", Nothing)
    End Function

    ''' <summary>
    ''' Fetches the auto signature when identities are disabled. Callers pass true for HTML-capable
    ''' editors, and in that case the signature keeps its markup. When it begins with "&lt;", CR-LF
    ''' pairs become &lt;BR&gt; so line breaks survive in HTML.
    ''' </summary>
    Private Function GetMessageContent(ByVal bStripHTML As Boolean) As String
        Dim strSig As String

        strSig = ""

        If bStripHTML Then
            strSig = GetAutoSignature(False)
            If strSig.IndexOf("<") = 0 Then
                strSig = Replace(strSig, vbCrLf, "<BR>")
            End If
        Else
            strSig = GetAutoSignature(True)
        End If

        Return strSig
    End Function

    ''' <summary>
    ''' Builds the body for a new message: text first, then signature. The signature comes from the
    ''' selected identity, with tags stripped for plain editors, or from the auto signature. HTML
    ''' adds "&lt;br /&gt;" between the two. Plain text adds one CR-LF, plus two more unless the
    ''' signature already starts with two. For example, "Hi" and "\r\n\r\nBob" give
    ''' "Hi\r\n\r\n\r\nBob".
    ''' </summary>
    Private Function PrepareMsgBodyText(ByVal bStripHTML As Boolean, ByVal sText As String) As String

        Dim strSig As String
        Dim strText As String

        strText = ""
        strSig = ""

        If bIdentitiesEnabled Then

            strSig = GetSignatureFromIdentities(True)

            If Not bStripHTML Then
                strSig = StripTags(strSig, True)
            End If

        Else
            strSig = GetMessageContent(bStripHTML)
        End If

        If IsNothing(sText) Then sText = ""

        If bStripHTML Then
            sText += "<br />"
        Else
            sText = sText & vbCrLf

            If Not strSig.StartsWith(vbCrLf & vbCrLf) Then
                sText += vbCrLf & vbCrLf
            End If
        End If

        strText = sText & strSig

        Return strText

    End Function

    ''' <summary>
    ''' Builds the body for replies and forwards: signature first, then the reply prefix and the
    ''' quoted text. HTML wraps the signature in "&lt;br /&gt;" on both sides. Plain text puts three
    ''' CR-LF pairs before the signature and one after, or one before if it already starts with two.
    ''' So "Bob" becomes "\r\n\r\n\r\nBob\r\n" followed by the prefix and the body.
    ''' </summary>
    Private Function PrepareMsgBodyText(ByVal bStripHTML As Boolean, ByVal sText As String, ByVal sSuffix As String) As String

        Dim strSig As String
        Dim strText As String

        strText = ""
        strSig = ""

        If bIdentitiesEnabled Then

            strSig = GetSignatureFromIdentities(True)

            If Not bStripHTML Then
                strSig = StripTags(strSig, True)
            End If

        Else

            strSig = GetMessageContent(bStripHTML)

        End If

        If IsNothing(sText) Then sText = ""
        If IsNothing(sSuffix) Then sSuffix = ""

        If bStripHTML Then

            strSig = "<br />" & strSig & "<br />"

        Else

            If strSig.StartsWith(vbCrLf & vbCrLf) = False Then
                strSig = vbCrLf & vbCrLf & vbCrLf & strSig & vbCrLf
            Else
                strSig = vbCrLf & strSig & vbCrLf
            End If

        End If

        strText = strSig & sText & sSuffix

        Return strText

    End Function

    Private Function GetAutoSignature(ByVal bStripHTML As Boolean) As String
        Return CylaTia.Clients.WebMail.Mondo.Compose.GetAutoSignatureContent(bStripHTML, CStr(Session("AUTH_ACCOUNT")), CStr(Session("AUTH_USERNAME")), Server)
    End Function

    ''' <summary>
    ''' Shared so it can be used without a page instance. It returns "" unless the mailbox's
    ''' auto-signature status is 1. Otherwise it returns the signature after two CR-LF pairs, and
    ''' with bStripHTML it also strips tags and HTML-decodes the result.
    ''' </summary>
    Public Shared Function GetAutoSignatureContent(ByVal bStripHTML As Boolean, ByVal Postoffice As String, ByVal Mailbox As String, ByVal Server As System.Web.HttpServerUtility) As String

        Dim oMailbox As New Mailbox
        Dim enabled As Integer
        Dim strSig As String

        oMailbox.Postoffice = Postoffice
        oMailbox.Mailbox = Mailbox

        enabled = CInt(oMailbox.GetAutoSignatureStatus(Postoffice, Mailbox))

        If enabled = 1 Then
            If bStripHTML Then
                strSig = vbCrLf & vbCrLf & Server.HtmlDecode(StripTags(oMailbox.GetSignature(Postoffice, Mailbox), True))
            Else
                strSig = vbCrLf & vbCrLf & oMailbox.GetSignature(Postoffice, Mailbox)
            End If
        Else
            strSig = ""
        End If

        Return strSig


    End Function
    ''' <summary>
    ''' Uses the sender list's selected value as an identity ID and follows identity, then signature
    ''' ID, then signature text. It returns "" at any step that finds nothing, so it must run after
    ''' the sender list has been filled and selected.
    ''' </summary>
    Private Function GetSignatureFromIdentities(Optional ByVal bIgnoreHTML As Boolean = False) As String

        Dim identities As IdentityCollection

        Dim strBody As String = ""



        Dim strSignatureID As String = ""
        Dim idManager As New IdentitiesManager(gPostOffice, gUserName)
        identities = Nothing
        Dim idSignatures As SignatureCollection = Nothing
        Dim oIdentity As Identity = Nothing
        Dim sig As Signature = Nothing

        If ddlMsgFrom.SelectedItem Is Nothing = False Then

            idManager.DeSerializeIdentitiesData(identities)

            If Not identities Is Nothing Then

                oIdentity = identities.GetIdentityByID(ddlMsgFrom.SelectedValue)
                If Not oIdentity Is Nothing Then
                    strSignatureID = oIdentity.SignatureID
                    idManager.DeSerializeSignaturesData(idSignatures)
                    If Not idSignatures Is Nothing Then
                        sig = idSignatures.GetSignatureByID(strSignatureID)
                        If Not sig Is Nothing Then
                            strBody = sig.GetText(bIgnoreHTML)
                        End If
                    End If
                End If

            End If

        End If

        Return strBody

    End Function

    Private Function GetMailboxDisplayName() As String

        Dim oMailbox As New Mailbox
        Dim strSig As String

        strSig = ""

        oMailbox.Postoffice = gPostOffice
        oMailbox.Mailbox = gUserName

        strSig = oMailbox.GetDisplayName()

        Return strSig

    End Function

    ''' <summary>
    ''' Comparison for List.Sort that orders identities by display name using the current culture.
    ''' </summary>
    Private Shared Function SortIdentities(ByVal item1 As Identity, ByVal item2 As Identity) As Integer
        Return String.Compare(item1.DisplayName, item2.DisplayName)
    End Function

    Private Sub SetIdentityFromMailbox(ByVal FirstToRecipientEmail As String)
        Dim oIdentity As Identity
        If Me.bIdentitiesEnabled Then
            Me.ddlMsgFrom.SelectedValue = "[DEFAULT]"
            If Not String.IsNullOrEmpty(FirstToRecipientEmail) Then
                Dim identities As IdentityCollection
                Dim idManager As New IdentitiesManager(gPostOffice, gUserName)
                identities = Nothing
                oIdentity = Nothing
                If Not idManager.DeSerializeIdentitiesData(identities) = Nothing Then
                    For Each oIdentity In identities.Identities.Values()
                        If FirstToRecipientEmail.IndexOf(oIdentity.EmailAddress, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                            Me.ddlMsgFrom.SelectedValue = oIdentity.ID()
                            Exit For
                        End If
                    Next oIdentity
                End If
            End If
        ElseIf Me.ddlMsgFrom.Items.FindByValue(FirstToRecipientEmail) IsNot Nothing Then
            Me.ddlMsgFrom.SelectedValue = FirstToRecipientEmail
        End If
    End Sub

    ''' <summary>
    ''' Fills the sender list. With identities enabled, it adds the default identity, then the
    ''' identities sorted by display name, then address-map identities that have no entry, which are
    ''' not sorted. An exact match on From selects an entry, and a later match replaces an earlier
    ''' one. With identities disabled, the list is built from this mailbox's address maps.
    ''' </summary>
    Private Sub InitialiseIdentityList()
        'R20140710-combined and updated the functionality from R7&8
        'Update compose page to allow user to selected response email to be used
        '1.      If identities disabled, behaviour should be as is
        '2.      If identities enabled, display the list of identities and allow user to choose the from address. If no identity available, use mailbox email or mailbox alias as the 'default' value.
        '3.      If identities enabled, when replying or forwarding a message, if the to or cc address match an identity, set the compose response address as the corresponding identity.
        If Me.bIdentitiesEnabled Then

            Dim idManager As New IdentitiesManager(gPostOffice, gUserName)
            Dim identities As IdentityCollection = Nothing
            Dim oIdentity As Identity = Nothing
            Dim item As System.Web.UI.WebControls.ListItem
            Dim sItemName As String = ""
            Dim sDisplayName As String = Me.GetMailboxDisplayName()

            If Not idManager.DeSerializeIdentitiesData(identities) = Nothing Then
                Dim sDefaultAddress As String = ""
                Dim oDefaultIdentity As DefaultIdentity
                oDefaultIdentity = identities.GetIdentityByID("[DEFAULT]")
                If Not oDefaultIdentity Is Nothing Then
                    sDefaultAddress = oDefaultIdentity.GetEmail()
                    If sDefaultAddress.Length > 0 Then
                        sItemName = sDisplayName & " [" & sDefaultAddress & "]"
                        item = New System.Web.UI.WebControls.ListItem(sItemName, "[DEFAULT]")
                        Me.ddlMsgFrom.Items.Add(item)
                    End If
                End If

                If sDefaultAddress.Length > 0 Then
                    Dim bSelected As Boolean = False
                    If (Not String.IsNullOrEmpty(Me.From)) AndAlso Me.From = sDefaultAddress Then
                        Me.ddlMsgFrom.SelectedValue = "[DEFAULT]"
                        bSelected = True
                    End If
                End If

                ' Only identities loaded from stored data are sorted. The address-map extras are
                ' appended in the order they are returned.
                Dim list As New List(Of Identity)(identities.Identities.Values)
                list.Sort(AddressOf SortIdentities)
                list.AddRange(identities.GetMissingAddressMapIdentities())
                For Each oIdentity In list
                    sItemName = oIdentity.DisplayName & " [" & oIdentity.EmailAddress & "]"
                    item = New System.Web.UI.WebControls.ListItem(sItemName, oIdentity.ID())
                    Me.ddlMsgFrom.Items.Add(item)
                    Dim bSelected As Boolean = False
                    If (Not String.IsNullOrEmpty(Me.From)) AndAlso Me.From = oIdentity.EmailAddress Then
                        Me.ddlMsgFrom.SelectedValue = oIdentity.ID()
                        bSelected = True
                    End If
                Next oIdentity


            End If
        Else
            ' Lists the SMTP source addresses of address maps that deliver to this mailbox.
            ' Wildcard entries are skipped. An address equal to From, or else to the default
            ' sender, is added at once and selected; the rest are appended after the loop, so
            ' selected addresses come first.
            Using oAddr As New CylaTia.Administration.AddressMap
                Dim ListAddress As List(Of String) = New List(Of String)
                Dim ListAddressItem As String
                Dim sSourceAddress As String
                Dim bIsMailForwarder As Boolean

                oAddr.Account = gPostOffice
                oAddr.DestinationAddress = "[SF:" + gPostOffice + "/" + gUserName + "]"
                oAddr.SourceAddress = ""
                oAddr.Scope = ""
                oAddr.Status = -1

                bIsMailForwarder = True

                If oAddr.FindFirstAddressMap = 1 Then
                    Do
                        If (InStr(1, oAddr.SourceAddress, "[SMTP:") > 0 And InStr(1, oAddr.SourceAddress, "*") = 0) Then
                            sSourceAddress = Mid(oAddr.SourceAddress, 7, Len(oAddr.SourceAddress) - 7)
                            bIsMailForwarder = True

                            Dim bSelected As Boolean = False
                            If (Not String.IsNullOrEmpty(Me.From)) AndAlso Me.From = sSourceAddress Then
                                Me.ddlMsgFrom.Items.Add(sSourceAddress)
                                Me.ddlMsgFrom.SelectedValue = Me.From
                                bSelected = True
                                bIsMailForwarder = False
                            End If

                            If Not bSelected AndAlso gDefaultAddress = sSourceAddress Then
                                Me.ddlMsgFrom.Items.Add(sSourceAddress)
                                Me.ddlMsgFrom.SelectedValue = gDefaultAddress
                                bIsMailForwarder = False
                            End If

                            If bIsMailForwarder Then
                                ListAddress.Add(sSourceAddress)
                            End If
                        End If

                        ' The loop reads each match through SourceAddress, the same property used
                        ' as a filter, so all filter values are set again before each
                        ' FindNextAddressMap.
                        oAddr.Account = gPostOffice
                        oAddr.DestinationAddress = "[SF:" + gPostOffice + "/" + gUserName + "]"
                        oAddr.SourceAddress = ""
                        oAddr.Scope = ""
                        oAddr.Status = -1

                    Loop While oAddr.FindNextAddressMap = 1
                Else
                    ' With no matching address maps, the default sender is the only entry,
                    ' provided it is not empty.
                    If gDefaultAddress <> "" Then
                        Me.ddlMsgFrom.Items.Add(gDefaultAddress)
                        Me.ddlMsgFrom.SelectedValue = gDefaultAddress
                    End If
                End If

                oAddr.FindClose()
                For Each ListAddressItem In ListAddress
                    Me.ddlMsgFrom.Items.Add(ListAddressItem)
                Next
            End Using


        End If

    End Sub
    ''' <summary>
    ''' Item values 1, 3 and 5 are the X-Priority numbers that the Save handler writes and reads
    ''' back.
    ''' </summary>
    Private Sub InitialisePriorityOptions()

        Dim HighItem As New System.Web.UI.WebControls.ListItem
        Dim NormalItem As New System.Web.UI.WebControls.ListItem
        Dim LowItem As New System.Web.UI.WebControls.ListItem

        HighItem.Text = oLanguageTokens.GetTokenValue("[ME_TXT-High]", True)
        HighItem.Value = "1"
        NormalItem.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Normal]", True)
        NormalItem.Value = "3"
        LowItem.Text = oLanguageTokens.GetTokenValue("[ME_TXT-Low]", True)
        LowItem.Value = "5"

        Me.ddlPriority.Items.Add(HighItem)
        Me.ddlPriority.Items.Add(NormalItem)
        Me.ddlPriority.Items.Add(LowItem)

    End Sub

    ''' <summary>
    ''' Selecting a value requires a matching item, so InitialisePriorityOptions must have run
    ''' first.
    ''' </summary>
    Private Sub SetPriority(ByVal Priority As String)

        Me.ddlPriority.SelectedValue = Priority

    End Sub

    ''' <summary>
    ''' Checks licence 10104 once per page instance and caches the result in mAddressBookAvailable.
    ''' Only a licence value of 1 counts as available.
    ''' </summary>
    Public Function AddressBookAvailable() As Boolean

        If mAddressBookAvailable = -1 Then
            mAddressBookAvailable = Licensing.GrantedLicense(10104)
        End If
        Return mAddressBookAvailable = 1

    End Function

    ''' <summary>
    ''' Lists the decoded file name of each row in the first table returned by GetAttachments. A
    ''' Nothing result shows the disabled placeholder. An empty table leaves the list empty but
    ''' enabled.
    ''' </summary>
    Private Sub PopulateForwardWithAttachments(ByRef Message As MailMessage)

        Dim AttachDataset As DataSet
        Dim attachRow As DataRow

        AttachDataset = Message.GetAttachments(True, False)
        If Not AttachDataset Is Nothing Then
            For Each attachRow In AttachDataset.Tables(0).Rows
                Me.ddlAttachments.Items.Add(TransferEncoding.DecodeMIMEHeader(attachRow.Item("ContentDepositionFileName"), "", False, False))
            Next
        Else
            Me.ddlAttachments.Items.Add(oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]", True))
            Me.ddlAttachments.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Reads the editor's body. For TinyMCE, "&lt;br /&gt;" is rewritten as "&lt;BR&gt;"; other
    ''' editors return the text unchanged.
    ''' </summary>
    Public ReadOnly Property GetMsgBodyText() As String
        Get
            Dim strBody As String

            Select Case Me.SelectedEditor
                Case EditorSelection.TinyMCE
                    strBody = Replace(txtMsgBody.Text, "<br />", "<BR>")
                Case Else
                    strBody = txtMsgBody.Text
            End Select

            Return strBody
        End Get
    End Property

    Public WriteOnly Property SetMsgBodyText() As String
        Set(ByVal Value As String)

            Select Case Me.SelectedEditor
                Case EditorSelection.TinyMCE
                    txtMsgBody.Text = FrmMsgBody
                Case Else
                    txtMsgBody.Text = FrmMsgBody
            End Select
        End Set
    End Property


    ''' <summary>
    ''' Creates a new Security object on each call and returns the session key for the session
    ''' user's post office and mailbox.
    ''' </summary>
    Public Function GetSessionKey() As String
        oSecurity = New Security

        GetSessionKey = oSecurity.GetSessionKey(gPostOffice, gUserName)
    End Function

    ''' <summary>
    ''' Exposes the ID of the message being edited, which is set during first load by the active
    ''' mode handler.
    ''' </summary>
    Public Function GetMessageID() As String
        Return MessageID
    End Function

End Class

End Namespace
