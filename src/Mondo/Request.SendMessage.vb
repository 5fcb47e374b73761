Imports ARPDev
Imports ARPDev.DateTimeHelper
Imports CylaTia.Administration
Imports CylaTia.Framework.Core.Utility

Imports System.Collections.Generic
Imports Quickwebsoft.Web.UI.WebControls

Imports CylaTia.Framework.Utility
Imports System.Linq
Imports ARPDev.DateTimeManager
Imports System.Web.Script.Serialization
Imports CylaTia.Framework.Core.Data

Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Runs only when the request value "rmail" is exactly "1". Each option below is a separate
    ''' request value compared with a literal string. Each option that is set adds one delivery
    ''' header, mostly with the value "1". SendMessage calls this after the compose save and just
    ''' before sending, so the headers and the recipient rewrite at the end are applied to the
    ''' object that is then sent.
    ''' </summary>
    Public Sub AddRPost(oMessage As CylaTia.Messages.MailMessage)
        If MyValue("rmail", "", SessionValidation.ArgumentShape.Text) = "1" Then
            Dim bSidenote As Boolean
            Dim sRecipients As String
            Dim sSidenote As String

            ' Exactly one type header is written whenever the feature is on: "1" when
            ' "rmail_marked" echoes its own name, and "2" for any other value, including an empty
            ' one.
            If MyValue("rmail_marked", "", SessionValidation.ArgumentShape.Text) = "rmail_marked" Then
                oMessage.AddHeaderForDelivery("X-RPost-Type", "1")
            Else
                oMessage.AddHeaderForDelivery("X-RPost-Type", "2")
            End If

            ' The password options are read only inside the encryption branch. The auto-password
            ' and custom-password checks are independent Ifs, so both sets of headers can be added
            ' together.
            If MyValue("rmail_encrypt", "", SessionValidation.ArgumentShape.Text) = "true" Then
                oMessage.AddHeaderForDelivery("X-RPOST-SecuRmail", "1")
                If MyValue("rmail_withpassword", "", SessionValidation.ArgumentShape.Text) = "true" Then
                    oMessage.AddHeaderForDelivery("X-RPOST-SecuRmail-AutoPassword", "1")
                    oMessage.AddHeaderForDelivery("X-RPOST-TLS", "1")
                End If
                If MyValue("rmail_withcustompassword", "", SessionValidation.ArgumentShape.Text) = "true" Then
                    ' The password is part of a single header name
                    Dim sPassword As String = MyValue("rmail_password", Nothing, SessionValidation.ArgumentShape.Text)
                    ' A missing "rmail_password" leaves sPassword as Nothing. VB's & operator
                    ' treats Nothing as an empty string, so the header name below is then just the
                    ' fixed prefix. Carriage returns and line feeds are stripped so the header
                    ' name stays on one line.
                    If sPassword IsNot Nothing Then
                        sPassword = sPassword.Replace(vbCr, "").Replace(vbLf, "")
                    End If
                    ' The password becomes part of the header name itself, not its value. For
                    ' example, the password "abc" yields the header name "X-RPOST-SecuRmail-abc"
                    ' with the value "1".
                    oMessage.AddHeaderForDelivery("X-RPOST-SecuRmail-" & sPassword, "1")
                    oMessage.AddHeaderForDelivery("X-RPost-SendPassword", "1")
                End If
            End If

            ' Signing and sequential signing are checked separately, so either one can be set
            ' without the other.
            If MyValue("rmail_sign", "", SessionValidation.ArgumentShape.Text) = "true" Then
                oMessage.AddHeaderForDelivery("X-RPost-Esign", "1")
            End If

            If MyValue("rmail_signsequential", "", SessionValidation.ArgumentShape.Text) = "true" Then
                oMessage.AddHeaderForDelivery("X-RPost-Esign-Sequential", "1")
            End If

            ' Either of the two PDF values turns on the general conversion header. The per-format
            ' headers below are added independently of it.
            If MyValue("rmail_pdf", "", SessionValidation.ArgumentShape.Text) = "true" Or MyValue("rmail_pdf_all", "", SessionValidation.ArgumentShape.Text) = "true" Then
                oMessage.AddHeaderForDelivery("X-RPost-Convert-Pdf", "1")
            End If

            If MyValue("rmail_pdf_word", "", SessionValidation.ArgumentShape.Text) = "true" Then
                oMessage.AddHeaderForDelivery("X-RPost-Convert-Pdf-Doc", "1")
            End If

            If MyValue("rmail_pdf_excel", "", SessionValidation.ArgumentShape.Text) = "true" Then
                oMessage.AddHeaderForDelivery("X-RPost-Convert-Pdf-Xls", "1")
            End If

            If MyValue("rmail_pdf_pp", "", SessionValidation.ArgumentShape.Text) = "true" Then
                oMessage.AddHeaderForDelivery("X-RPost-Convert-Pdf-Ppt", "1")
            End If

            ' bSidenote records whether a Cc or Bcc side-note header was added. The note text
            ' header is written only when at least one of them was.
            bSidenote = False
            If MyValue("rmail_sidenotecc", "", SessionValidation.ArgumentShape.Text) = "true" Then
                oMessage.AddHeaderForDelivery("X-RPost-Sidenote-Cc", "1")
                bSidenote = True
            End If

            If MyValue("rmail_sidenotebcc", "", SessionValidation.ArgumentShape.Text) = "true" Then
                oMessage.AddHeaderForDelivery("X-RPost-Sidenote-Bcc", "1")
                bSidenote = True
            End If

            If bSidenote Then
                ' The side note is sent as a single header line
                sSidenote = MyValue("rmail_sidenote", "", SessionValidation.ArgumentShape.Text)
                ' The text is cut to 512 characters first. The replacements that follow never
                ' lengthen it, so the header value stays at most 512 characters. Example: "a" CR
                ' LF "b" becomes "a  b" and then "a b". One Replace pass of two spaces turns three
                ' spaces into two. Tabs are turned into spaces after that pass, so they are not
                ' collapsed.
                If sSidenote.Length > 512 Then
                    sSidenote = sSidenote.Substring(0, 512)
                End If
                sSidenote = sSidenote.Replace(vbCr, " ")
                sSidenote = sSidenote.Replace(vbLf, " ")
                sSidenote = sSidenote.Replace("  ", " ")
                sSidenote = sSidenote.Replace(vbTab, " ")
                oMessage.AddHeaderForDelivery("X-RPost-Sidenote-Text", sSidenote)
            End If

            ' Inserts the suffix shown before every "]" in the resolved list, so a recipient
            ' written as "[name]" becomes "[name" plus the suffix plus "]". Entries without
            ' brackets are left as they are.
            sRecipients = oMessage.ResolvedRecipients
            oMessage.ResolvedRecipients = sRecipients.Replace("]", ".rpost.biz]")
        End If
    End Sub

    ''' <summary>
    ''' Builds an SMS item from request values and saves it into the mailbox's Outbox through
    ''' Compose_SaveMessageDetails. It never calls SendMessage. Any exception is caught and leaves
    ''' bSent False, so the client then receives the failure document with ERROR_VALUE 3.
    ''' </summary>
    Public Sub SendSMSMessage()
        Dim bSent As Boolean = False
        Dim sRecipients As String
        Dim oMessage As CylaTia.Messages.MailMessage
        Dim sRootPath As String
        Dim aRecipients As String()
        Dim i As Integer

        Try
            ' Permission is checked against the session's post office and authenticated user. If
            ' permission is refused or "To" is empty, nothing is built and the failure response is
            ' written.
            If Options.CanSend(Session("POSTOFFICE"), Session("AUTH_USERNAME")) Then
                sRecipients = MyValue("To", Nothing, SessionValidation.ArgumentShape.Text)
                If Not String.IsNullOrEmpty(sRecipients) Then
                    oMessage = New CylaTia.Messages.MailMessage()
                    ' A message ID supplied by the caller is reused. Otherwise a new GUID with the
                    ' ".MAI" suffix becomes the ID.
                    oMessage.MessageID = MyValue("ID", Nothing, SessionValidation.ArgumentShape.MessageID)
                    If String.IsNullOrEmpty(oMessage.MessageID) Then
                        oMessage.MessageID = StoreLibrary.getGUID() & ".MAI"
                    End If
                    oMessage.RelativeFolderPath = MyValue("Folder", Nothing, SessionValidation.ArgumentShape.Folder)
                    oMessage.Postoffice = SelectedUser.Postoffice
                    oMessage.UserName = SelectedUser.Mailbox
                    ' The root path cached in the session is applied only when one exists.
                    ' Otherwise GetPostofficeRootPath below determines the path.
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    ' Recipients must be in the mobile address format
                    If Not sRecipients.Contains("[MOBILE:") Then
                        ' Plain numbers are split on ";", trimmed, wrapped in the mobile marker
                        ' and joined with ",". For example, "123; 456" becomes
                        ' "[MOBILE:123],[MOBILE:456]". Split always returns at least one element,
                        ' so the length check always passes. A trailing ";" produces an entry
                        ' "[MOBILE:]".
                        aRecipients = sRecipients.Split(New Char() {";"c})
                        If aRecipients.Length > 0 Then
                            For i = 0 To aRecipients.Length - 1
                                aRecipients(i) = "[MOBILE:" & Trim(aRecipients(i)) & "]"
                            Next
                        End If
                        sRecipients = String.Join(",", aRecipients)
                    Else
                        ' Lists that already contain the marker are passed to
                        ' FormatMobileRecipientList instead of being wrapped again.
                        sRecipients = WebRequest.FormatMobileRecipientList(sRecipients)
                    End If

                    oMessage.FromRecipients = GetDefaultSender(0, "", "")
                    oMessage.ToRecipients = sRecipients
                    oMessage.Subject = MyValue("Subject", Nothing, SessionValidation.ArgumentShape.Text)
                    ' The body arrives URL-encoded and is decoded here, so "%20" and "+" both
                    ' become spaces.
                    oMessage.Body = Server.UrlDecode(MyValue("MsgBody", Nothing, SessionValidation.ArgumentShape.Text))
                    oMessage.ContentClass = "IPM.Note.Mobile.SMS"

                    sRootPath = oMessage.GetPostofficeRootPath()
                    ' Creates the folder <root>\MAILROOT\<user>\Outbox before saving.
                    ' RelativeFolderPath is then forced to "/Outbox", so the save lands there
                    ' whatever "Folder" held.
                    If Not System.IO.Directory.Exists(sRootPath & "\MAILROOT\" & oMessage.UserName & "\Outbox") Then
                        Common.MakeDir(sRootPath & "\MAILROOT\" & oMessage.UserName & "\Outbox")
                    End If
                    oMessage.RelativeFolderPath = "/Outbox"
                    oMessage.HeaderContentTypeMethod = ""
                    ' Any nonzero return from the compose save counts as sent. A return of zero
                    ' gives the failure response.
                    bSent = Not (oMessage.Compose_SaveMessageDetails(False, False, 0) = 0)
                End If
            End If
        Catch ex As Exception
        End Try

        ' Exactly one result document is written on every path. It contains the header,
        ' RETURNVALUE 1 or 0, on failure a localized ERROR block with ERROR_VALUE 3, and the
        ' closing BASEELEMENT tag.
        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") & vbCrLf)
        If bSent Then
            Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)
        Else
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
            Response.Write("<ERROR>" & vbCrLf)
            Response.Write("<ERROR_VALUE>3</ERROR_VALUE>" & vbCrLf)
            Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-Failedtosendmessage]")) & "</ERROR_DESCRIPTION>" & vbCrLf)
            Response.Write("</ERROR>" & vbCrLf)
        End If
        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Main send path. It checks the session, saves the draft, checks permission, and reloads and
    ''' re-resolves the recipients. It then enforces the registry recipient limits, applies the
    ''' chosen identity, inlines data-URI images and saves the message. Finally AddRPost runs and
    ''' the message is sent. Each exit writes one XML result document. There is no Catch, so
    ''' exceptions propagate after the Finally block disposes oSystemOptions.
    ''' </summary>
    Public Sub SendMessage(Optional QuickReply As String = "")
        Dim oMessage As New CylaTia.Messages.MailMessage

        ' One SystemOption instance is shared by every GetSystemOption call below and disposed in
        ' Finally.
        Dim oSystemOptions As New SystemOption

        Dim bIsHTML As Boolean
        Dim ResultCode As Integer
        Try
            'Check if the user has logged in successfully before proceeding with sending the message
            If Session("valid") <> True Then
                ' Populate details
                If (Len(MyValue("PostOffice", Nothing, SessionValidation.ArgumentShape.Text)) > 0 And Len(MyValue("Mailbox", Nothing, SessionValidation.ArgumentShape.Text)) > 0) Then
                    ' With a valid session key the draft is saved for the post office and mailbox
                    ' given in the request. Control still falls through to the timeout response
                    ' below either way.
                    Dim sSessionKey As String = MyValue("SessionKey", Nothing, SessionValidation.ArgumentShape.Text)
                    Dim oSecurity As New Security()

                    SelectedUser.Postoffice = MyValue("PostOffice", Nothing, SessionValidation.ArgumentShape.Text)
                    SelectedUser.Mailbox = MyValue("Mailbox", Nothing, SessionValidation.ArgumentShape.Text)

                    If oSecurity.ValidSession(sSessionKey, SelectedUser.Postoffice, SelectedUser.Mailbox) Then
                        ResultCode = SaveDraft(oMessage, QuickReply)
                    End If
                End If

                ' Every invalid-session request gets ERROR_VALUE 5. In ASP.NET, Response.End
                ' normally ends the request by raising ThreadAbortException, and the Finally block
                ' still runs.
                Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") & vbCrLf)
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                Response.Write("<ERROR>" & vbCrLf)
                Response.Write("<ERROR_VALUE>5</ERROR_VALUE>" & vbCrLf)
                Response.Write("<ERRORDETAILS>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-SessionTimedOut]")) & "</ERRORDETAILS>" & vbCrLf)
                Response.Write("</ERROR>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
                Response.End()

                Return
            End If

            ' Populate details
            If Not String.IsNullOrEmpty(QuickReply) Then
                ' For a quick reply, an HTML view mode (matched case-insensitively through UCase)
                ' HTML-encodes the text and marks the message as HTML. Otherwise bIsHTML keeps its
                ' default False. A normal compose uses "HTMLFormat" = "1".
                If InStr(UCase(ViewMode), "HTML") Then
                    'remove any potentially malicious script
                    QuickReply = modStrings.HTMLEncode(QuickReply, True)
                    bIsHTML = True
                End If
            Else
                bIsHTML = MyValue("HTMLFormat", Nothing, SessionValidation.ArgumentShape.Text) = "1"
            End If
            ' SaveDraft fills oMessage from the request and returns a code that is tested below.
            ResultCode = SaveDraft(oMessage, QuickReply)

            ' This is a non-short-circuit And, so CanSend is always evaluated. If CanSend yields
            ' True (-1 as an Integer), the expression equals ResultCode. If it yields False, the
            ' result is 0. A zero ResultCode also ends in the not-authorised response.
            If ResultCode And Options.CanSend(Session("POSTOFFICE"), Session("AUTH_USERNAME")) Then
                ' Set the HTML formatting flag for the message
                If bIsHTML Then
                    oMessage.HTMLFormattingEnabled = True
                    oMessage.ComposeMode = False
                Else
                    oMessage.HTMLFormattingEnabled = False
                    oMessage.ComposeMode = True
                End If

                oMessage.CurrentLanguage = Session("lang")
                oMessage.CurrentBase = "enterprise"

                ' Get the message details, then resolve the recipients, and get the resolved list
                ' back from the message object
                oMessage.GetMessage(True, False, False, True, True, True, Common.GetBlockRemoteImages = 1, "")

                'added to handle file upload
                Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath

                '---- Now, modify the subseqeunt properties on the message so that we can
                '     send with the required options
                Dim sFromRecipients As String = oMessage.FormatRecipientHeader(oMessage.FromRecipients, True, True)
                ' To and Cc also pass through FormatAddressHeader, while From and Bcc are only
                ' formatted. The sender is captured here because it is written back only when no
                ' identity is chosen.
                Dim sToRecipients As String = modStrings.FormatAddressHeader(oMessage.FormatRecipientHeader(oMessage.ToRecipients, True, True))
                Dim sCcRecipients As String
                sCcRecipients = modStrings.FormatAddressHeader(oMessage.FormatRecipientHeader(oMessage.CCRecipients, True, True))
                Dim sBccRecipients As String
                sBccRecipients = oMessage.FormatRecipientHeader(oMessage.BCCRecipients, True, True)

                Dim body As String
                ' Subject and body are captured after GetMessage so they can be reapplied after
                ' the HTML image rewrite.
                Dim sSubject As String = oMessage.Subject

                body = oMessage.Body

                oMessage.CCRecipients = sCcRecipients
                oMessage.ToRecipients = sToRecipients
                oMessage.BCCRecipients = sBccRecipients

                Dim bResolved As Boolean
                ' ResolveRecipients fills ResolvedRecipients, which is used for the counts below,
                ' and UnResolvedRecipients, which is reported on failure.
                bResolved = oMessage.ResolveRecipients(True)


                Dim bOK As Boolean = True

                ' Sending needs both a successful resolution and at least one non-empty To, Cc or
                ' Bcc header. Otherwise the response carries ERROR_VALUE 2, the recipient policy
                ' and the unresolved list.
                If bResolved And Len(sToRecipients & sCcRecipients & sBccRecipients) > 0 Then
                    ' Get the number of items
                    Dim lRecipients As Long
                    Dim lMaxRecipients As Long
                    Dim bEnforceInboundLimit As Boolean
                    Dim bRestrictInboundMessage As Boolean
                    Dim lInboundMessageRestriction As Long

                    ' These values are read from the SMTP connector key, with defaults of 300, 0,
                    ' 0 and 100 when a value is missing. The two flags count as on only when the
                    ' stored value is exactly 1.
                    lMaxRecipients = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Maximum Inbound Recipients", 300, "")

                    bEnforceInboundLimit = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Enforce Inbound Recipient Limits", 0, "") = 1

                    bRestrictInboundMessage = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Restrict Inbound Message", 0, "") = 1

                    lInboundMessageRestriction = RegistryAccess.GetRegistryLong("SOFTWARE\cylatia\cylatia\connectors\smtp", "Inbound Message Restriction", 100, "")

                    ' Check the number of recipients first
                    bOK = True
                    ' The recipient count is the number of ";"-separated fields in
                    ' ResolvedRecipients. For example, with the limit at 300, 301 fields produce
                    ' ERROR_VALUE 1, but only when enforcement is switched on.
                    If bEnforceInboundLimit And modStrings.GetFieldCount(oMessage.ResolvedRecipients, ";") > lMaxRecipients Then
                        ' Failed to resolve
                        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") & vbCrLf)
                        Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                        Response.Write("<ERROR>" & vbCrLf)
                        Response.Write("<ERROR_VALUE>1</ERROR_VALUE>" & vbCrLf)
                        Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-MaximumRecipientsExceeded]")) & "</ERROR_DESCRIPTION>" & vbCrLf)
                        Response.Write("</ERROR>" & vbCrLf)
                        Response.Write("</BASEELEMENT>")
                        bOK = False
                    End If
                    ' QuotaCheck receives the same recipient count and the configured restriction.
                    ' A return of 0 means the message is refused.
                    If bRestrictInboundMessage Then
                        If QuotaCheck(gPostoffice, gUserName, _
                            "SMTP-Inbound-Message", _
                            modStrings.GetFieldCount(oMessage.ResolvedRecipients, ";"), lInboundMessageRestriction, Nothing) = 0 Then
                            ' Failed to resolve
                            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") & vbCrLf)
                            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                            Response.Write("<ERROR>" & vbCrLf)
                            Response.Write("<ERROR_VALUE>1</ERROR_VALUE>" & vbCrLf)
                            Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-MaximumRecipientsExceeded]")) & "</ERROR_DESCRIPTION>" & vbCrLf)
                            Response.Write("</ERROR>" & vbCrLf)
                            Response.Write("</BASEELEMENT>")
                            bOK = False
                        End If
                    End If

                    ' If we excede our restrictions, return without sending the messages
                    If (bOK) Then
                        ' The default display name is read from the system option for
                        ' "account/username". A chosen identity can replace it below.
                        oMessage.FromRecipientsAlias = SystemOption.GetSystemOption( _
                                2, Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "DisplayName", _
                                "", "", oSystemOptions)

                        oMessage.ClientIP = Request.ServerVariables("REMOTE_ADDR")

                        oMessage.SaveToSentItems = -1

                        Dim oIdentity As Identity = Nothing
                        ' An identity is looked up only when "IdentityID" is present and the
                        ' identities data deserializes with a nonzero result. Otherwise oIdentity
                        ' stays Nothing and the defaults apply.
                        Dim sRequestIdentityID As String = MyValue("IdentityID", Nothing, SessionValidation.ArgumentShape.Text)
                        If sRequestIdentityID IsNot Nothing Then
                            Dim oIdentityManager = New IdentitiesManager(gPostoffice, gUserName)
                            Dim oIdentityCollection As IdentityCollection = Nothing

                            If oIdentityManager.DeSerializeIdentitiesData(oIdentityCollection) <> 0 Then
                                oIdentity = oIdentityCollection.GetIdentityByID(sRequestIdentityID)
                            End If
                        End If

                        ' bDefaultIdentity is passed to SendMessage and is False only when an
                        ' identity was found.
                        Dim bDefaultIdentity As Boolean = True

                        ' Without an identity, ReplyTo and Priority come from the per-mailbox
                        ' options keyed "postoffice/user", and From is restored to the formatted
                        ' sender. With an identity, its email, reply-to address and non-empty
                        ' display name are used instead.
                        If oIdentity Is Nothing Then
                            oMessage.ReplyTo = SystemOption.GetSystemOption( _
                                    2, oMessage.Postoffice & "/" & oMessage.UserName, "WebMail-ReplyTo", "", "", oSystemOptions)

                            oMessage.Priority = SystemOption.GetSystemOption( _
                                    2, oMessage.Postoffice & "/" & oMessage.UserName, "Priority", "", "", oSystemOptions)

                            oMessage.FromRecipients = sFromRecipients
                        Else
                            bDefaultIdentity = False
                            oMessage.FromRecipients = oIdentity.GetEmail()
                            If Not String.IsNullOrEmpty(oIdentity.DisplayName) Then
                                oMessage.FromRecipientsAlias = oIdentity.DisplayName
                            End If
                            oMessage.ReplyTo = oIdentity.GetReplyToAddress
                        End If


                        ' HTML bodies get two passes. The first restores original image sources.
                        ' The second moves embedded data-URI images into attachments referenced by
                        ' cid.
                        If oMessage.HTMLFormattingEnabled Then

                            ' remove the 'originalsrc' attribute which is used when editing a message
                            ' and contains the internal image source
                            Dim htmlDoc = New HtmlAgilityPack.HtmlDocument()
                            Dim imagesInlined As Boolean = False

                            htmlDoc.LoadHtml(body)
                            Try
                                ' For each img that carries "originalsrc", that value replaces
                                ' "src" and the extra attribute is removed, so the sent HTML
                                ' carries no editing-only attribute.
                                Dim links = htmlDoc.DocumentNode.SelectNodes("//img[@originalsrc]")
                                Dim src As String = ""
                                If links IsNot Nothing Then
                                    For Each a In links
                                        src = a.Attributes("originalsrc").Value
                                        a.Attributes("src").Value = src
                                        a.Attributes("originalsrc").Remove()
                                    Next
                                End If

                                ' find all images in the message that have data embedded within the html
                                links = htmlDoc.DocumentNode.SelectNodes("//img[contains(@src,'data:image')]")
                                Dim srcAttribute As String = ""
                                Dim directives As String()
                                ' Splitting on these three characters breaks a data URI into its
                                ' parts. For example, "data:image/png;base64,AAAA" gives "data",
                                ' "image/png", "base64" and "AAAA". Base64 text contains none of
                                ' these characters, so the payload stays in one piece. A URI with
                                ' an extra parameter before "base64" has something else at index 2
                                ' and is left inline.
                                Dim seperators As Char() = {":"c, ";"c, ","c}
                                src = ""
                                If links IsNot Nothing Then
                                    For Each link In links
                                        srcAttribute = link.Attributes("src").Value
                                        directives = srcAttribute.Split(seperators)
                                        Dim mimeType As String = ""
                                        If directives(0) = "data" Then
                                            ' you have to read the next two lines to see if it is base64 and an image
                                            mimeType = directives(1)
                                            If directives(2) = "base64" Then
                                                ' A fresh GUID serves as the content ID. The src
                                                ' becomes "cid:" plus that GUID only when
                                                ' AddAttachment succeeds, so a failed attachment
                                                ' keeps the original data URI.
                                                src = StoreLibrary.getGUID()
                                                If oMessage.AddAttachment(Convert.FromBase64String(directives(3)), "", "", mimeType, src) Then
                                                    link.Attributes("src").Value = "cid:" & src
                                                    imagesInlined = True
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                ' The rewritten HTML replaces body only if both passes finish. Any
                                ' exception skips this assignment, so the body captured earlier is
                                ' sent.
                                body = htmlDoc.DocumentNode.OuterHtml
                            Catch
                            End Try

                        End If

                        ' The body and subject are written back, and the message is saved through
                        ' Compose_SaveMessageDetails with the HTML flag. Only after that do
                        ' AddRPost and SendMessage run.
                        oMessage.Body = body
                        oMessage.Subject = sSubject
                        oMessage.FlagStatus = 0
                        oMessage.ClientIP = Request.ServerVariables("REMOTE_ADDR")
                        ' The timezone offset is taken from the session value "offset".
                        oMessage.TimezoneOffset = Session("offset")
                        oMessage.Compose_SaveMessageDetails(True, bIsHTML)
                        oMessage.SaveToSentItems = -1

                        AddRPost(oMessage)
                        Dim iResult As Integer

                        ' Only a return of 1 counts as sent. Any other value produces ERROR_VALUE
                        ' 3 with the localized failure text.
                        iResult = oMessage.SendMessage(bDefaultIdentity)

                        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") & vbCrLf)
                        If iResult = 1 Then
                            Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)
                        Else
                            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                            Response.Write("<ERROR>" & vbCrLf)
                            Response.Write("<ERROR_VALUE>3</ERROR_VALUE>" & vbCrLf)
                            Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-Failedtosendmessage]")) & "</ERROR_DESCRIPTION>" & vbCrLf)
                            Response.Write("</ERROR>" & vbCrLf)
                        End If
                        Response.Write("</BASEELEMENT>")
                        Return
                    End If
                Else
                    ' This branch is reached when resolution failed or when all three recipient
                    ' headers were empty.
                    Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") & vbCrLf)
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                    Response.Write("<POLICY>" & WebRequest.CDATA(oMessage.GetRecipientPolicy) & "</POLICY>" & vbCrLf)
                    Response.Write("<ERROR>" & vbCrLf)
                    Response.Write("<ERROR_VALUE>2</ERROR_VALUE>" & vbCrLf)
                    Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FailedToResolveRecipients]")) & "</ERROR_DESCRIPTION>" & vbCrLf)
                    Response.Write("<UNRESOLVEDRECIPIENTS>" & WebRequest.CDATA(oMessage.UnResolvedRecipients) & "</UNRESOLVEDRECIPIENTS>" & vbCrLf)
                    Response.Write("</ERROR>" & vbCrLf)
                    Response.Write("</BASEELEMENT>")
                End If
                ' When a limit check failed, its error document has already been written, so the
                ' method simply returns here.
                Return
            Else
                ' Reached when SaveDraft returned 0 or the user may not send. Both cases produce
                ' ERROR_VALUE 1.
                Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT") & vbCrLf)
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                Response.Write("<ERROR>" & vbCrLf)
                Response.Write("<ERROR_VALUE>1</ERROR_VALUE>" & vbCrLf)
                Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-NotAuthorisedToSendEmailToAttendees]")) & "</ERROR_DESCRIPTION>" & vbCrLf)
                Response.Write("</ERROR>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
            End If

        Finally
            ' Runs on every exit, including the early Returns, so the shared SystemOption instance
            ' is always disposed.
            If oSystemOptions IsNot Nothing Then
                oSystemOptions.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Loads only the summary of the message with the given ID from the current RelativeFolderPath,
    ''' then returns its raw header text inside CDATA. An empty ID writes RETURNVALUE 0 without
    ''' touching the store.
    ''' </summary>
    Public Sub GetHeaders()
        Dim sMessageID As String = MyValue("ID", "", SessionValidation.ArgumentShape.MessageID)
        Response.Write(WebRequest.BaseElement.Header(Cmd, "HEADERS") & vbCrLf)
        If Len(sMessageID) > 0 Then
            Dim oMessage As New CylaTia.Messages.MailMessage
            oMessage.Postoffice = SelectedUser.Postoffice
            oMessage.UserName = SelectedUser.Mailbox
            oMessage.Password = gPassword
            oMessage.MessageID = sMessageID
            oMessage.RelativeFolderPath = RelativeFolderPath
            oMessage.MarkAsRead = 0
            oMessage.FlagStatus = 0
            oMessage.HTMLFormattingEnabled = False
            ' The session's cached root path is reused when present. On success the path the
            ' message resolved is stored back into the session for later requests.
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If
            ' GetMessageSummary decides the result. A false return gives RETURNVALUE 0 with no
            ' HEADERS element.
            If oMessage.GetMessageSummary() Then
                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)
                Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                Response.Write("<HEADERS>" & WebRequest.CDATA(oMessage.MessageHeader) & "</HEADERS>" & vbCrLf)
            Else
                oMessage = Nothing
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
            End If
            oMessage = Nothing
        Else
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
        End If
        Response.Write("</BASEELEMENT>")
    End Sub
End Class
End Namespace
