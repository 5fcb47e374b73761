' Loads one stored mail message and exposes its header fields, body and attachment details through
' public fields for the print preview markup. Page_Load checks the session and mailbox access,
' reads the message ID and folder from the request, builds the close link, and then either closes
' the dialog or fetches the message through MailMessage.GetMessage. When inline images are
' enabled, image attachments that have no content ID are added to litImgAttachments as links to
' getcontent.aspx, and the type name of every attachment is collected into gAttachmentsList.
' GetContentPath caches a URL built from gURI, so gURI must be set before its first call.
Imports CylaTia.Messages
Imports CylaTia.Administration
Imports System.Text.RegularExpressions

Namespace Mondo
Partial Public Class PrintPreview
    Inherits SecurePage

    ''' <summary>
    ''' Page_Load only ever sets this to Nothing.
    ''' </summary>
    Public oWebmailOptions As Options

    Public CCRecipients As String
    Public WindowTitle As String
    Public Attachments As Boolean
    Public Received As String

    Public gUserName
    Public Body As String
    Public RelativeFolderPath As String
    Public MessageID As String
    Public FlagStatus As String
    Public WebMailWebPath As String
    Public oOptions As Options
    Public HTMLBody As String
    Public Importance As String
    Public gPassword
    Public gPostoffice
    Public Subject As String
    Public ToRecipients As String
    Public sFromAlias As String
    Public sFromEmail
    Public bDisplayHTMLMessages As Boolean
    Public sCharset As String
    Public bDisplayImagesInline As Boolean
    Public oPaths As New WebPath()
    Public mbBlockImages As Boolean
    Public Result
    Public oMessage As CylaTia.Messages.MailMessage
    Public oLanguageTokens As LanguageTokens
    Public oUtilities As New StoreUtilities
    Public mSelectedMailbox As String
    Public mSelectedPostoffice As String
    Public mAccess As String
    Public gURI As String

    ''' <summary>
    ''' Holds either a window.close script or a read.aspx URL with the same message and session
    ''' tokens, chosen by the "method" argument.
    ''' </summary>
    Public gCloseJS As String

    ''' <summary>
    ''' gNumAttachments counts the attachment rows read, and gAttachmentsList joins their
    ''' HTML-encoded type names with ", ".
    ''' </summary>
    Public gNumAttachments As Integer = 0
    Public gAttachmentsList As String = ""

    ''' <summary>
    ''' An empty string means GetContentPath has not built the URL yet.
    ''' </summary>
    Private mGetContentPath As String = ""

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'This method call is required by the Web Form Designer.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Builds the URL on the first call and then returns the cached copy, so later changes to gURI
    ''' are not reflected. With gURI "URI=x&amp;" the result ends in "GetContent.aspx?URI=x&amp;",
    ''' ready for more arguments to be appended.
    ''' </summary>
    Private Function GetContentPath() As String
        If mGetContentPath = "" Then
            mGetContentPath = WebPath.GetVirtualDirectoryName(Me.Request, "Mondo", CStr(Application("MEWebPath"))) & "/Mondo/lang/sys/Forms/MAI/GetContent.aspx?" & gURI
        End If
        Return mGetContentPath
    End Function

    Private Sub Page_Load(ByVal Sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Redirect if page doesn't have required values

        Dim oWebPath As WebPath
        Dim LangPath As String

        ' Len of a missing session value is 0, so an absent user name counts as a timeout. The
        ' redirect happens only when a language root path is found; otherwise the page keeps
        ' loading.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            oWebPath = New WebPath()
            LangPath = oWebPath.GetLanguageRootPath(Me.Request)
            If Not IsNothing(LangPath) Then
                oWebPath = Nothing
                Response.Redirect(LangPath & "Timeout.aspx")
            End If
        End If

        ' An empty ID makes Page_Load skip message retrieval further down.
        MessageID = ParseRequestArgument("ID", SessionValidation.ArgumentShape.ItemId, "")

        ' These raw session values are used only for the options lookup. The message itself is
        ' read from the mailbox that uscAccess selects.
        gPostoffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        ' CheckAccess runs before the selected mailbox, postoffice and access list are read.
        Me.uscAccess.CheckAccess()
        mSelectedMailbox = Me.uscAccess.SelectedMailbox
        mSelectedPostoffice = Me.uscAccess.SelectedPostoffice
        mAccess = Me.uscAccess.AccessList

        ' First see if uri exists - resources must exist to be accessed...
        Dim lURI As String = ParseRequestArgument("URI", SessionValidation.ArgumentShape.ResourceUri, "")
        ' A resource URI takes priority over the Folder argument. Its path gets a leading
        ' backslash if it has no leading slash, so "Inbox" becomes "\Inbox". gURI ends in "&" so
        ' that other arguments can follow it directly.
        If Not String.IsNullOrEmpty(lURI) Then

            RelativeFolderPath = Security.GetResourceFromURI(lURI)
            If Not RelativeFolderPath.StartsWith("/") And Not RelativeFolderPath.StartsWith("\") Then
                RelativeFolderPath = "\" & RelativeFolderPath
            End If
            gURI = "URI=" & lURI & "&"
        Else
            ' Falls back to "\Inbox" when Folder is missing.
            RelativeFolderPath = ParseRequestArgument("Folder", SessionValidation.ArgumentShape.MailboxRelativePath, "\Inbox")
            gURI = ""
        End If
        ' Forward slashes become backslashes, so "/Sent/Old" becomes "\Sent\Old".
        RelativeFolderPath = Replace(RelativeFolderPath, "/", "\")

        oLanguageTokens = New LanguageTokens("Webmail", Session("lang"), False)
        oLanguageTokens.LanguageManager = Application("LanguageManager")

        ' Subject is still unset at this point, so the title is only the token text. It is rebuilt
        ' after a successful retrieval.
        WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-Read-]", True) & Server.HtmlEncode(Subject)

        Select Case ParseRequestArgument("method", SessionValidation.ArgumentShape.Text, "")
            Case "window"
                gCloseJS = "javascript:window.close();"

            Case Else
                gCloseJS = "read.aspx?" & gURI & "ID=" & ParseRequestArgument("ID", SessionValidation.ArgumentShape.ItemId, "") & "&Folder=" & Me.EscapeJS(Server.UrlEncode(Me.RelativeFolderPath)) & "&Page=" & ParseRequestArgument("Page", SessionValidation.ArgumentShape.Integer, "") & "&NewWindow=" & ParseRequestArgument("NewWindow", SessionValidation.ArgumentShape.Integer, "") & "&ME_SID=" & Session("ME_SID") & "&ME_VALIDATIONTOKEN=" & Session("ME_VALIDATIONTOKEN")

        End Select


        ' Mode=Close closes the dialog and skips retrieval completely.
        Select Case ParseRequestArgument("Mode", SessionValidation.ArgumentShape.Text, "")
            Case "Close"
                oUtilities.CloseDialog(Response)
            Case Else

                ' ***************** Get Message from postoffice and display ***************

                ' Don't retrieve images in HTML if block images set
                Dim mbBlockImagesChk As Boolean = Common.GetBlockRemoteImages = 1
                If mbBlockImagesChk Then

                    Try
                        mbBlockImagesChk = ParseRequestArgument("BlockImages", SessionValidation.ArgumentShape.Number, "1") = "1"
                        If Not mbBlockImagesChk Then Session("HTML_BODY") = Nothing
                    Catch ex As Exception
                        mbBlockImagesChk = True
                    End Try
                End If

                mbBlockImages = mbBlockImagesChk

                If Len(MessageID) > 0 Then

                    ' Get Message

                    oMessage = New CylaTia.Messages.MailMessage()
                    ' Reset clears the object before the target mailbox, folder and ID are
                    ' assigned.
                    oMessage.Reset()
                    oMessage.MarkAsRead = -1
                    oMessage.Postoffice = mSelectedPostoffice
                    oMessage.UserName = mSelectedMailbox
                    oMessage.MessageID = MessageID
                    oMessage.RelativeFolderPath = RelativeFolderPath
                    oMessage.MarkAsRead = -1
                    oMessage.FlagStatus = 1
                    oMessage.HTMLFormattingEnabled = True
                    ' Set postoffice path if it's in the Session
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    bDisplayHTMLMessages = True
                    ' Inline display is on only when the user's DisplayImagesInline option equals
                    ' 1.
                    bDisplayImagesInline = CylaTia.Administration.Options.GetOptionValue("DisplayImagesInline", CStr(gPostoffice), CStr(gUserName), 0, "WebMail", -1, Nothing) = 1

                    oWebmailOptions = Nothing

                    ' The content page URL must be assigned before GetMessage is called.
                    oMessage.gGetContentPagePath = GetContentPath()

                    If oMessage.GetMessage(True, True, False, True, True, True, mbBlockImages, "") Then
                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                        ' Display Message
                        Importance = oMessage.Importance
                        FlagStatus = oMessage.FlagStatus
                        Attachments = oMessage.Attachment
                        sFromAlias = Server.HtmlEncode(oMessage.FromRecipientsAlias)
                        ' When the address differs from the alias and is not empty, the sender
                        ' shows as "Alias&nbsp;(address)".
                        If oMessage.FromRecipientsEmail <> oMessage.FromRecipientsAlias Then
                            If Len(oMessage.FromRecipientsEmail) > 0 Then
                                sFromAlias = sFromAlias & "&nbsp;(" & Server.HtmlEncode(oMessage.FromRecipientsEmail) & ")"
                            End If
                        End If
                        Subject = Server.HtmlEncode(oMessage.Subject)
                        WindowTitle = oLanguageTokens.GetTokenValue("[ME_TXT-Read-]", True) & Subject
                        Received = oMessage.MessageDate
                        Body = oMessage.Body
                        HTMLBody = oMessage.Body
                        ToRecipients = Server.HtmlEncode(oMessage.ToRecipientsAlias)
                        CCRecipients = Server.HtmlEncode(oMessage.CCRecipientsAlias)
                        sCharset = "UTF-8"
                        Dim regex As Regex

                        ' Removes a backslash placed before any character other than a backslash,
                        ' so "O\'Brien" becomes "O'Brien". It runs after HTML encoding and only on
                        ' the sender and To fields.
                        regex = New Regex("\\([^\\])")

                        sFromAlias = regex.Replace(sFromAlias, "$1")
                        ToRecipients = regex.Replace(ToRecipients, "$1")


                        If bDisplayImagesInline And bDisplayHTMLMessages Then
                            ' Get details of images
                            Dim dsImages As DataSet = oMessage.GetAttachments(True, False)
                            ' Every row is counted and named below, whatever its type. Only JPEG
                            ' and GIF rows are considered for image output.
                            If dsImages.Tables(0).Rows.Count > 0 Then
                                Dim dr As DataRow
                                ' Write missing images
                                For Each dr In dsImages.Tables(0).Rows
                                    Select Case LCase(dr("ContentType").ToString)
                                        Case "image/jpeg", "image/gif", "image/pjpeg"
                                            ' Images that have no ContentID are appended under the
                                            ' body. Spaces in gURI are turned into "+" in the
                                            ' image URL.
                                            If Len(dr("ContentID")) = 0 Then
                                                litImgAttachments.Text = litImgAttachments.Text & "<hr><center>"
                                                litImgAttachments.Text = litImgAttachments.Text & "<img src=" & Chr(34) & "getcontent.aspx?" & Replace(gURI, " ", "+") & "ID=" & MessageID & "&FLD=" & Server.UrlEncode(RelativeFolderPath) & "&CLOC=" & Server.UrlEncode(CStr(dr("ContentDepositionFileName"))) & "&Seq=" & dr("ContentCount") & Chr(34) & ">"
                                                litImgAttachments.Text = litImgAttachments.Text & "<br><div class=" & Chr(34) & "ME_StandardText" & Chr(34) & ">" & Server.HtmlEncode(dr("ContentDepositionFileName").ToString()) & "</div>"
                                                litImgAttachments.Text = litImgAttachments.Text & "</center>"
                                            End If
                                    End Select
                                    ' The first name has no leading separator, so three rows
                                    ' produce "a, b, c" and gNumAttachments becomes 3.
                                    If gNumAttachments = 0 Then
                                        gAttachmentsList = Server.HtmlEncode(dr("ContentTypeName").ToString())
                                    Else

                                        gAttachmentsList = gAttachmentsList & ", " & Server.HtmlEncode(dr("ContentTypeName").ToString())

                                    End If
                                    gNumAttachments = gNumAttachments + 1
                                Next

                            End If

                        End If
                    Else
                        ' When retrieval fails, the page writes a notice with a Mode=Close link,
                        ' and Response.End stops all further processing.
                        oMessage = Nothing
                        Response.Write("Message has been deleted and no longer exists<br />")
                        Response.Write("Please click <a href=" & Chr(34) & "read.aspx?Mode=Close&ME_SID=" & Session("ME_SID") & "&ME_VALIDATIONTOKEN=" & Session("ME_VALIDATIONTOKEN") & Chr(34) & ">here</a> to close this window.")
                        Response.End()
                    End If
                    ' Releases the message after its values have been copied into the page fields.
                    oMessage = Nothing ' Finished with message, release
                End If
        End Select

    End Sub

End Class
End Namespace
