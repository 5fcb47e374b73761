' Handles draft and calendar saves for the web client request page. It either builds a mail
' message from request values, saves it through the message library and answers in XML, or fills a
' calendar store item from appointment properties. SaveDraft guards its work with the draft lock
' helpers, so each path that takes the lock must release it through Draft_UnLock before returning.
' The three SaveMessage overloads form a chain. The two parameter-list versions create the store
' item and copy their arguments into a VCalendarProps, then call the props-based version to write
' each property, save the item and read back its modified date. ComposeNewMessage is the simplest
' path, and when its save succeeds it also pushes a change notice to connected clients.
Imports CylaTia.Administration.Attributes
Imports System.Linq
Imports CylaTia.Common
Imports CylaTia.Administration.Common
Imports System.Web

Imports System.Security.AccessControl
Imports Newtonsoft.Json.Linq


Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page


#Region "[COMPOSE]"
    ''' <summary>
    ''' Saves the posted subject and body as a message in the selected user's folder and writes the
    ''' result to the response as a BASEELEMENT XML block. On success the block holds RETURNVALUE 1
    ''' and the message UID; otherwise it holds an ERROR block.
    ''' </summary>
    Private Function ComposeNewMessage(ByVal schema As String) As Integer
        ' Stays 0 unless the session is valid and the save returns 1, so an unvalidated session
        ' always gets the error block.
        Dim iReturn As Integer = 0

        Dim oMsg As New CylaTia.Messages.MailMessage

        ' MOD when the client supplied an ID to overwrite; switched to ADD below when a new ID has
        ' to be generated, and then passed as the method of the change notice.
        Dim szMethod = "MOD"

        If (Session("valid") = True) Then
            oMsg.MessageID = MyValue("ID", "", SessionValidation.ArgumentShape.ItemID)

            ' An empty or missing ID means a new message, e.g. a request with no ID field gets a
            ' fresh unique ID and the method ADD.
            If String.IsNullOrEmpty(oMsg.MessageID) Then
                oMsg.MessageID = CylaTia.Messages.MailMessage.GetUniqueMessageID
                szMethod = "ADD"
            End If

            oMsg.RelativeFolderPath = MyValue("Folder", "", SessionValidation.ArgumentShape.FolderPath)

            oMsg.Postoffice = Me.SelectedUser.Postoffice
            oMsg.UserName = Me.SelectedUser.Mailbox
            ' Subject and body arrive URL-encoded and are decoded once before saving.
            oMsg.Subject = Server.UrlDecode(MyValue("Subject", Nothing, SessionValidation.ArgumentShape.Unrestricted))
            oMsg.Body = Server.UrlDecode(MyValue("MsgBody", Nothing, SessionValidation.ArgumentShape.Unrestricted))

            ' save existing message (does not remove)

            iReturn = oMsg.Compose_SaveMessageDetails(True, True, 0)
        End If

        Response.Write("<BASEELEMENT SCHEMA=""" & schema & """ METHOD=""" & Cmd & """>" & vbCrLf)

        ' Only a return of 1 counts as success; any other value from the save produces error value
        ' 3.
        If iReturn = 1 Then
            Dim oNotify As New CylaTia.Connections.Notify()

            ' The notice names the method, the item type MSG, the user's post office, mailbox and
            ' folder, and the message ID formatted as a comma-delimited list of one entry.
            Dim ReturnArgs As String = oNotify.BuildGenericResponseHeader(szMethod, "MSG", Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, oMsg.RelativeFolderPath, "", oNotify.FormatDelimitedMessageList(oMsg.MessageID, ","))

            ' Pushes the notice to the connected WEBMAIL clients of this mailbox, so other open
            ' sessions learn of the change.
            Dim inNotificationID As Integer = oNotify.SendToAllClients(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, Me.RelativeFolderPath, "WEBMAIL", ReturnArgs, ReturnArgs.Length)

            Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbCrLf)
            Response.Write("<UID>" & oMsg.MessageID & "</UID>" & vbCrLf)

            ' The modified date is reported as the fixed string "0" on this path.
            Dim sLastModifiedDate As String = "0"

            Response.Write("<MODIFIEDDATE>" & sLastModifiedDate & "</MODIFIEDDATE>" & vbCrLf)
        Else
            Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
            Response.Write("<ERROR>" & vbCrLf)
            Response.Write("<ERROR_VALUE>3</ERROR_VALUE>" & vbCrLf)
            ' The failure text comes from the language token table and is wrapped as CDATA so
            ' markup in the translation cannot break the XML.
            Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-Failedtosendmessage]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
            Response.Write("</ERROR>" & vbCrLf)
        End If

        Response.Write("</BASEELEMENT>")

    End Function
#End Region

#Region "[DRAFT/COMPOSE]"

    ''' <summary>
    ''' Fills OutGoingMessage from request values, or from the original message when ForwardHeader
    ''' is given, saves it as a draft and returns the save result. Returns 0 when the draft is
    ''' locked during an autosave, when the lock is not obtained, when the message is Nothing, or
    ''' when the posted sender is rejected. The object is changed in place, so the caller sees the
    ''' final body and headers.
    ''' </summary>
    Private Function SaveDraft(ByRef OutGoingMessage As CylaTia.Messages.MailMessage, Optional ByVal ForwardHeader As String = "") As Integer
        Dim bHTML As Boolean

        Dim utilities As New StoreUtilities()

        SaveDraft = 0

        ' An autosave is signalled by the CS value "AutoSave"; any other value is a normal save
        ' that goes on to wait for the lock.
        Dim bIsAutoSave As Boolean = (MyValue("CS", "", SessionValidation.ArgumentShape.Keyword) = "AutoSave")

        If bIsAutoSave Then
            If Draft_IsLocked() Then
                ' if this is an autosave, return immediately, we do not want to tie up the thread.
                ' nothing is saved, so 0 is returned as when the lock cannot be taken.
                Return 0
            End If
        End If

        ' The result of Draft_WaitAndGetLock decides everything below: when it is False, nothing
        ' runs and the initial 0 is returned without calling Draft_UnLock.
        Dim bGotLock As Boolean = Draft_WaitAndGetLock()
        If (bGotLock) Then
            ' only one routine may access here at a time to prevent multiple instances saving a copy of the same draft.
            ' someone has the lock, so we have to wait, then try to insert a new draft, if the mail arrived in the meantime
            ' then it will be inserted separately.  Otherwise, it will be updated.  If this routine is being called
            ' from a routine that is already holding the lock, the it will incorrectly bypass, and cause a problem.
            If IsNothing(OutGoingMessage) Then
                ' A missing message still reaches the Draft_UnLock at the end of the block, so the
                ' lock is released.
                SaveDraft = 0
            Else
                Dim MessageBody As String

                ' get the character set straight from their preferences
                Dim sCharSet As String = String.Empty
                ' The Using block disposes the mailbox object once the charset is read; the
                ' charset is applied to the message just before saving.
                Using oMailbox As New Mailbox
                    oMailbox.Postoffice = Me.SelectedUser.Postoffice
                    oMailbox.Mailbox = Me.SelectedUser.Mailbox
                    sCharSet = oMailbox.GetCharset

                End Using

                OutGoingMessage.RelativeFolderPath = MyValue("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath)
                OutGoingMessage.Postoffice = SelectedUser.Postoffice
                OutGoingMessage.UserName = SelectedUser.Mailbox
                ' A root path cached in the session by an earlier save is reused; it is written
                ' back to the session after the save.
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    OutGoingMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If

                ' do they want to create a HTML or text email?
                If (Not (String.IsNullOrEmpty(ForwardHeader))) Then
                    ' For replies and forwards the format follows the client's compatibility
                    ' string: any value containing HTML, in any case, gives an HTML reply.
                    bHTML = (InStr(UCase(GetClientCompatibilityItem()), "HTML") <> 0)
                Else
                    ' For new messages only the exact value "1" enables HTML; a missing or
                    ' different value gives plain text.
                    bHTML = (MyValue("HTMLFormat", Nothing, SessionValidation.ArgumentShape.Unrestricted) = "1")
                End If

                OutGoingMessage.HTMLFormattingEnabled = bHTML

                ' The client-supplied ID is passed through GetValidItemFileName with the .MAI
                ' extension before use; an empty result leads to a new unique ID.
                OutGoingMessage.MessageID = StoreLibrary.GetValidItemFileName(MyValue("ID", Nothing, SessionValidation.ArgumentShape.ItemID), ".MAI")

                If String.IsNullOrEmpty(OutGoingMessage.MessageID) Then
                    ' generate a new message ID if one does not exist
                    OutGoingMessage.MessageID = CylaTia.Messages.MailMessage.GetUniqueMessageID
                Else
                    If Not (String.IsNullOrEmpty(ForwardHeader)) Then
                        ' this is a forward or reply, add the message body from the previous mail
                        OutGoingMessage.ComposeMode = Not (bHTML) ' create  a text or HTML based on the  previous mail

                        ' get the original header and body so it can be appended as per style
                        If OutGoingMessage.GetMessage(True, False, False, True, True, True, GetBlockRemoteImages() = 1, "") Then
                            OutGoingMessage.SetProperty("ANSWERED", "1", 0)

                            OutGoingMessage.MessageID = CylaTia.Messages.MailMessage.GetUniqueMessageID

                            ' otherwise it will try to overwrite the original message as a draft
                            OutGoingMessage.HeaderContentType = ""
                            OutGoingMessage.HeaderContentTypeMethod = ""

                        End If

                    End If
                End If

                ' this is a new message, decode any information
                If String.IsNullOrEmpty(ForwardHeader) Then
                    ' check for an identity id, if present, try to resolve it
                    Dim Identity_identityID As String = MyValue("IdentityID", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                    Dim objIdentity As Identity = Nothing

                    ' An identity is looked up only when an IdentityID was posted and the
                    ' identities data deserializes with a nonzero result. An ID that is not found
                    ' leaves objIdentity as Nothing and falls through to the posted sender.
                    If Identity_identityID IsNot Nothing Then
                        Dim identities As IdentityCollection
                        Dim oIdentitiesMan As New IdentitiesManager(gPostoffice, gUserName)
                        identities = Nothing
                        If oIdentitiesMan.DeSerializeIdentitiesData(identities) <> 0 Then
                            objIdentity = identities.GetIdentityByID(Identity_identityID)
                        End If
                    End If

                    If objIdentity Is Nothing Then
                        OutGoingMessage.FromRecipients = MyValue("FromRecipients", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                        ' There are three outcomes. No posted sender gives the default sender; a
                        ' sender that CanUseIdentity rejects ends the save with 0 after releasing
                        ' the lock; an allowed sender is kept as posted.
                        If String.IsNullOrEmpty(OutGoingMessage.FromRecipients) Then
                            OutGoingMessage.FromRecipients = GetDefaultSender(0, "", "")
                        ElseIf Not (CanUseIdentity(gPostoffice, gUserName, OutGoingMessage.FromRecipients)) Then
                            OutGoingMessage.FromRecipients = String.Empty
                            ' This early return must release the lock itself, because it skips the
                            ' Draft_UnLock at the end of the block.
                            Draft_UnLock()
                            Return 0
                        End If
                    Else
                        OutGoingMessage.FromRecipients = objIdentity.GetEmail()

                    End If


                    ' no from details, an alias will be determined by the library later
                    OutGoingMessage.FromRecipientsAlias = String.Empty
                    OutGoingMessage.FromRecipientsEmail = String.Empty

                    ' Each recipient list is passed through StripHeaderItemValue before being
                    ' stored on the message.
                    OutGoingMessage.ToRecipients = StripHeaderItemValue(MyValue("ToRecipients", Nothing, SessionValidation.ArgumentShape.Unrestricted))
                    OutGoingMessage.CCRecipients = StripHeaderItemValue(MyValue("CCRecipients", Nothing, SessionValidation.ArgumentShape.Unrestricted))
                    OutGoingMessage.BCCRecipients = StripHeaderItemValue(MyValue("BCCRecipients", Nothing, SessionValidation.ArgumentShape.Unrestricted))

                    OutGoingMessage.Subject = MyValue("Subject", Nothing, SessionValidation.ArgumentShape.Unrestricted)

                    MessageBody = MyValue("MsgBody", Nothing, SessionValidation.ArgumentShape.HtmlContent)

                    ' Only the first 200 characters are searched for <BODY>. When it is found, the
                    ' text between <BODY> and </BODY> becomes the saved body; otherwise the posted
                    ' body is kept whole.
                    If InStr(1, Left(MessageBody, 200), "<BODY>") <> 0 Then
                        OutGoingMessage.Body = StoreUtilities.GetSubString(MessageBody, "<BODY>", "</BODY>")
                    Else
                        OutGoingMessage.Body = MessageBody
                    End If
                Else
                    ' this is a forward or reply to a message.  need to resolve the values required

                    ' get the original sender
                    Dim szToAddress As String = OutGoingMessage.StripAddressList(Server.HtmlDecode(OutGoingMessage.ToRecipients))
                    Dim szCCAddress As String = OutGoingMessage.StripAddressList(Server.HtmlDecode(OutGoingMessage.CCRecipients))

                    ' The signature is fetched in text or HTML form to match the reply, and its
                    ' line breaks become <BR> when the reply is HTML.
                    Dim strSignatureContent As String = Compose.GetAutoSignatureContent(Not (bHTML), Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), Server)

                    If bHTML Then
                        strSignatureContent = Replace(strSignatureContent, vbCrLf, "<BR>")
                    End If

                    ' The body is assembled in this order: forward header, signature, a separator
                    ' (<BR> or CRLF), the reply prefix built from the original sender, recipients
                    ' and date, then the original body.
                    MessageBody = ForwardHeader & strSignatureContent

                    ' build the prefix to add to the mail
                    Dim szBodyType = "HTML"

                    If bHTML Then
                        ' the mail is HTML
                        MessageBody = MessageBody & "<BR>"
                        szBodyType = "HTML"
                    Else
                        ' the mail is text
                        MessageBody = MessageBody & vbCrLf
                        szBodyType = "TEXT"
                    End If

                    ' adds any changes to formatting etc - this is because a text message may be converted into an HTML message for a reply and vice versa.
                    MessageBody = MessageBody & OutGoingMessage.GetReplyPrefix(szBodyType, OutGoingMessage.FromRecipients, szToAddress, szCCAddress, OutGoingMessage.MessageDate) & OutGoingMessage.Body

                    ' Once the prefix is built, the sender becomes the user's default and the
                    ' reply goes only to the original ReplyTo address, with CC and BCC emptied.
                    OutGoingMessage.FromRecipients = GetDefaultSender(0, "", "")

                    ' no from details, an alias will be determined by the library later
                    OutGoingMessage.FromRecipientsAlias = String.Empty
                    OutGoingMessage.FromRecipientsEmail = String.Empty

                    ' we reply only to the original sender
                    OutGoingMessage.ToRecipients = OutGoingMessage.ReplyTo
                    OutGoingMessage.CCRecipients = String.Empty
                    OutGoingMessage.BCCRecipients = String.Empty

                    ' Subjects that already start with RE:, in any case, are left alone. A leading
                    ' FW: is dropped before the prefix is added, e.g. "Fw:Budget" becomes "RE:
                    ' Budget" and "Hello" becomes "RE: Hello".
                    If Not (OutGoingMessage.Subject.StartsWith("RE:", System.StringComparison.InvariantCultureIgnoreCase)) Then
                        If OutGoingMessage.Subject.StartsWith("FW:", System.StringComparison.InvariantCultureIgnoreCase) Then
                            ' Remove FW:
                            OutGoingMessage.Subject = OutGoingMessage.Subject.Substring(3)

                        End If

                        OutGoingMessage.Subject = "RE: " & OutGoingMessage.Subject
                    End If
                End If

                ' Drafts are saved unflagged, with the session's timezone offset and language and
                ' the mailbox charset read above.
                OutGoingMessage.FlagStatus = 0

                OutGoingMessage.TimezoneOffset = Session("offset")

                OutGoingMessage.CharSet = sCharSet

                OutGoingMessage.CurrentLanguage = Session("lang")
                OutGoingMessage.CurrentBase = "Mondo"
                Session("POSTOFFICE_ROOT_PATH") = OutGoingMessage.PostofficeRootPath

                ' The save result is the method's return value; the steps after it adjust the
                ' object without saving again in this method.
                SaveDraft = OutGoingMessage.Compose_SaveMessageDetails(True, bHTML, 0)


                ' place the new message body in the original message object.
                OutGoingMessage.Body = MessageBody
                ' this fixes the BASE64 storage problems we had with drafts.  
                ' The message object contains the issue, we just preserve the attachments etc.
                Session("POSTOFFICE_ROOT_PATH") = OutGoingMessage.PostofficeRootPath

                ' Extra headers are collected here and added in one AddHeaders call, only when at
                ' least one was chosen.
                Dim extraHeaders As Dictionary(Of String, String) = New Dictionary(Of String, String)

                ' Importance
                Dim Importance As String = MyValue("Priority", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                ' Priorities 1, 2 and 5 each add both X-Priority and X-MSMail-Priority headers; 3
                ' and any other value, such as 4, add none.
                If (Len(Importance) > 0) Then
                    Select Case Importance
                        Case "1" ' high
                            extraHeaders.Add("X-Priority", "1")
                            extraHeaders.Add("X-MSMail-Priority", "High")
                        Case "2" ' normal
                            extraHeaders.Add("X-Priority", "2")
                            extraHeaders.Add("X-MSMail-Priority", "Normal")
                        Case "3" ' normal - do nothing
                        Case "5" ' low
                            extraHeaders.Add("X-Priority", "5")
                            extraHeaders.Add("X-MSMail-Priority", "Low")
                    End Select
                End If

                'allow read notify
                Dim msgNotify As String
                msgNotify = MyValue("Notify", Nothing, SessionValidation.ArgumentShape.Unrestricted)
                ' Any casing of "true" requests a read receipt to the sender chosen above.
                ' Otherwise an existing receipt header is removed, so unticking the option on a
                ' later save clears it.
                If UCase(msgNotify) = "TRUE" Then
                    extraHeaders.Add("Disposition-Notification-To", "<" & OutGoingMessage.FromRecipients & ">")
                Else
                    OutGoingMessage.RemoveHeader("Disposition-Notification-To")
                End If

                If (extraHeaders.Count > 0) Then
                    OutGoingMessage.AddHeaders(extraHeaders)
                End If

            End If

            ' Reached on every path that took the lock except the rejected-sender return, which
            ' unlocks on its own.
            Draft_UnLock()
        End If


    End Function

    ''' <summary>
    ''' Writes appointment fields from objProps onto the item named by objProps.ItemID, converting
    ''' times into the user's zone, and optionally stores a generated vCalendar. It does not save
    ''' the item, leaving Save to the caller, and always returns 1.
    ''' </summary>
    Private Function SaveMessage(ByRef oStoreItem As StoreItem, ByVal objProps As WebRequest.VCalendarProps, Optional ByVal bCreateiCalendar As Boolean = False) As Long

        Dim sStartDate As Date = Nothing
        Dim sEndDate As Date = Nothing
        Dim nAllDayEvent As Integer

        Dim objGMTProps As New WebRequest.VCalendarProps

        ' The changes below to timezone, offset and the all-day flag are made on objGMTProps, the
        ' object returned by Clone, rather than on objProps.
        objGMTProps = objProps.Clone()

        ' we need to set timezone here to current logged on user
        Using oMB As Mailbox = New Mailbox()
            oMB.Postoffice = Session("POSTOFFICE")
            oMB.Mailbox = Session("AUTH_USERNAME")
            objGMTProps.TimeZone = oMB.GetTimeZone()
        End Using

        ' this is coming from the client.  If we can't decode it, default to current server
        oStoreItem.SetProperty(objGMTProps.ItemID, "PR_START_DATE_TIMEZONE_NAME", objGMTProps.TimeZone, -1)

        Dim p_ClientTimeZone_info As Administration.InteropTimeZoneInfo = Administration.modTimeZone.GetTimeZonebyID(objGMTProps.TimeZone)

        ' An unknown zone ID is logged and replaced with the server's current zone. If that is
        ' also missing or has an empty display name, the GMTOffset carried in the props is used
        ' unchanged.
        If p_ClientTimeZone_info Is Nothing Then
            Administration.LogErrorString("Could not match system timezone " & objGMTProps.TimeZone & " for user " & Session("AUTH_USERNAME") & "@" & Session("POSTOFFICE"), "CylaTia")
            p_ClientTimeZone_info = Administration.modTimeZone.GetCurrentTimeZone()
        End If

        Dim useClientTimeZoneInfo As Boolean = True

        If p_ClientTimeZone_info Is Nothing Then
            useClientTimeZoneInfo = False
        ElseIf p_ClientTimeZone_info.DisplayName.Length <= 0 Then
            useClientTimeZoneInfo = False
        End If

        ' Duration in minutes used when no end time is posted, e.g. a duration of 30 gives an end
        ' 30 minutes after the start.
        Dim gUserOffset As Integer = GetAppointmentDuration(oStoreItem, objGMTProps.ItemID)

        ' Either "1" or "true" in any case marks an all-day event.
        If objGMTProps.sCDOAllDayEvent = "1" Or UCase(objGMTProps.sCDOAllDayEvent) = "TRUE" Then
            ' for All Day events we pass the date session as is, WITHOUT timezone conversion.
            sStartDate = modTime.GetDateFromString(objGMTProps.StartTime)
            sEndDate = modTime.GetDateFromString(objGMTProps.EndTime)

            ' An end on or before the start is moved to one day after the start, so a same-day
            ' all-day event spans a full day.
            If sEndDate <= sStartDate Then
                sEndDate = sStartDate.AddDays(1)
            End If


            nAllDayEvent = 1
            objGMTProps.bAllDayEvent = True
        Else


            If Not String.IsNullOrEmpty(objGMTProps.StartTime) Then
                Dim oDate As Date = modTime.GetGMTDateFromString(objGMTProps.StartTime, 0, True)

                If useClientTimeZoneInfo Then
                    ' The offset is the negated UTC offset of the zone at the start time. For
                    ' example, a zone at UTC+60 minutes gives GMTOffset -60 and moves the parsed
                    ' start 60 minutes earlier; the end is shifted by the same offset.
                    objGMTProps.GMTOffset = -(p_ClientTimeZone_info.GetUtcOffset(oDate, System.DateTimeKind.Local).TotalMinutes)
                End If

                ' GMT is negative, we add to GMT to display in local logged in user time
                sStartDate = oDate.AddMinutes(objGMTProps.GMTOffset)
            End If

            If Not String.IsNullOrEmpty(objGMTProps.EndTime) Then
                Dim oDate As Date = modTime.GetGMTDateFromString(objGMTProps.EndTime, 0, True)
                sEndDate = oDate.AddMinutes(objGMTProps.GMTOffset)
            Else
                sEndDate = sStartDate.AddMinutes(gUserOffset)
            End If

            nAllDayEvent = 0
            objGMTProps.bAllDayEvent = False
        End If

        ' Each property is written only when its value is not Nothing, so fields the caller left
        ' unset are not touched on the item.
        If Not objGMTProps.UID Is Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_BNP_AppointmentUID", objGMTProps.UID, -1)
        End If
        If Not objGMTProps.Summary Is Nothing Then
            ' Free-text fields shown in headers are MIME-encoded as UTF-8 before storing.
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_SUBJECT", ARPDev.TransferEncoding.EncodeMIMEHeader(objGMTProps.Summary, "UTF-8", False, False), -1)
        End If
        If Not objGMTProps.Description Is Nothing Then
            Dim szBodyText As String = Global.modCalendar.EncodeDataString(objGMTProps.Description.Trim, "UTF-8", True)
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_BODY", szBodyText, -1)

        End If
        If Not objGMTProps.sCDOAllDayEvent Is Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_BNP_AllDayEvent", objGMTProps.sCDOAllDayEvent, -1)
        End If
        If Not objGMTProps.Location Is Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_LOCATION", ARPDev.TransferEncoding.EncodeMIMEHeader(objGMTProps.Location, "UTF-8", False, False), -1)
        End If
        If Not objGMTProps.SenderDisplayName Is Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_SENT_REPRESENTING_NAME", ARPDev.TransferEncoding.EncodeMIMEHeader(objGMTProps.SenderDisplayName, "UTF-8", False, False), -1)
        End If

        If Not objGMTProps.OrganizerEMail Is Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_SENT_REPRESENTING_EMAIL_ADDRESS", objGMTProps.OrganizerEMail, -1)
        End If
        If Not objGMTProps.sOptionalAttendees Is Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_OPTIONALATTENDEES", objGMTProps.sOptionalAttendees, -1)
        End If
        If Not objGMTProps.sAttendees Is Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_ATTENDEES", objGMTProps.sAttendees, -1)
        End If

        ' A Date compared with Nothing is compared with its default value, so dates left unset
        ' above are skipped.
        If sStartDate <> Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_START_DATE", sStartDate, -1)
        End If

        If sEndDate <> Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_END_DATE", sEndDate, -1)
        End If


        If Not objGMTProps.sCDOBusyStatus Is Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_BNP_BusyStatus", objGMTProps.sCDOBusyStatus, -1)
        End If
        If Not objGMTProps.sSensitivity Is Nothing Then
            ' Numeric fields arrive as strings and are stored as Long values after
            ' SafeStringToLong.
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_SENSITIVITY", ARPDev.modStrings.SafeStringToLong(objGMTProps.sSensitivity), -1)
        End If

        If Not objGMTProps.ReminderSet Is Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_BNP_ReminderSet", ARPDev.modStrings.SafeStringToLong(objGMTProps.ReminderSet), -1)
        End If
        If Not objGMTProps.sReminderMinutesBeforeStart Is Nothing Then
            oStoreItem.SetProperty(objGMTProps.ItemID, "PR_BNP_ReminderMinutesBeforeStart", ARPDev.modStrings.SafeStringToLong(objGMTProps.sReminderMinutesBeforeStart), -1)
        End If

        ' Recurrence is given the unshifted GMT start, together with the offset and the all-day
        ' flag, rather than the converted start.
        SetRecurrencePropertiesIfPresentInFormObject(objGMTProps.ItemID, oStoreItem, modTime.GetGMTDateFromString(objGMTProps.StartTime, 0, True), objGMTProps.GMTOffset, nAllDayEvent)

        ' The vCalendar is built only when a start time exists. Its start and finish stay in GMT,
        ' and the finish falls back to the start plus the duration.
        If bCreateiCalendar Then
            If Not String.IsNullOrEmpty(objGMTProps.StartTime) Then
                Dim sGMTStartDate As Date = modTime.GetGMTDateFromString(objGMTProps.StartTime, 0, True)

                Dim sGMTFinishDate As Date = Nothing
                If String.IsNullOrEmpty(objGMTProps.EndTime) Then
                    sGMTFinishDate = sGMTStartDate.AddMinutes(gUserOffset)
                Else
                    sGMTFinishDate = modTime.GetGMTDateFromString(objGMTProps.EndTime, 0, True)
                End If

                ' create the vCalendar and persist it.
                objGMTProps.sLastModified = Global.modCalendar.GetVCalTimeString(System.DateTime.UtcNow, True, "Z")
                objGMTProps.TZInfo = Administration.modTimeZone.GetTimeZonebyID(objGMTProps.TimeZone)
                ' The method is always REQUEST, and the last-modified stamp is the current UTC
                ' time in vCalendar form.
                objGMTProps.Method = "REQUEST"
                objGMTProps.oLocalStartTime = sGMTStartDate
                objGMTProps.oLocalFinishTime = sGMTFinishDate
                Dim vCalendarData As String = WebRequest.GetAppointmentAsVCal(objGMTProps, oStoreItem, False)

                oStoreItem.SetProperty(objGMTProps.ItemID, "PR_BNP_vCalendar", vCalendarData, -1)
            End If
        End If


        Return 1
    End Function


    ''' <summary>
    ''' Creates a new item with the given ID, stores its class and appointment fields, saves it and
    ''' returns the Save result, where 1 means success. Returns 0 when creation fails or anything
    ''' throws; an exception is logged.
    ''' </summary>
    Private Function SaveMessage( _
        ByRef oStoreItem As StoreItem, _
        ByVal sFrom As String, _
        ByVal userName As String, _
        ByVal itemID As String, _
        ByVal sSummary As String, _
        ByVal sDescription As String, _
        ByVal sLocation As String, _
        ByVal sAttendees As String, _
        ByVal bAllDayEvent As Boolean, _
        ByVal sOptionalAttendees As String, _
        ByVal sStartDate As String, _
        ByVal sEndDate As String, _
        ByVal sCDOAllDayEvent As String, _
        ByVal sBusyStatus As String, _
        ByVal sSensitivity As String, _
        ByVal sReminderSet As String, _
        ByVal sReminderMinutesBeforeStart As String, _
        ByVal sOrganizer As String, _
        ByVal sOrganizerEmail As String, _
        ByRef sModifiedDate As String, _
        ByVal GMTOffset As Long, _
        ByVal sUid As String, _
        Optional ByVal bCreateiCalendar As Boolean = False _
        , Optional ByVal sMethod As String = "" _
        ) As Long

        Dim oOK As Long

        ' An empty method is replaced with the organizer email.
        If sMethod = "" Then
            sMethod = sOrganizerEmail
        End If

        Dim props As New WebRequest.VCalendarProps

        props.ItemID = itemID

        Try

            If oStoreItem.CreateItem(itemID) = 1 Then
                oStoreItem.SetProperty(itemID, "ME_ITEM_ID", itemID, -1)

                ' The class depends only on bAllDayEvent: True stores APPOINTMENT.MEETING and
                ' False stores APPOINTMENT.PERSONAL.
                If bAllDayEvent = True Then
                    oStoreItem.SetProperty(itemID, "PR_CLASS", "APPOINTMENT.MEETING", -1)
                Else
                    oStoreItem.SetProperty(itemID, "PR_CLASS", "APPOINTMENT.PERSONAL", -1)
                End If

                props.UID = sUid
                props.Summary = sSummary
                props.Description = sDescription
                props.Location = sLocation
                props.sAttendees = sAttendees
                props.sOptionalAttendees = sOptionalAttendees
                props.StartTime = sStartDate
                props.EndTime = sEndDate
                props.sCDOAllDayEvent = sCDOAllDayEvent
                props.sCDOBusyStatus = sBusyStatus
                props.sSensitivity = sSensitivity
                props.ReminderSet = sReminderSet
                props.sReminderMinutesBeforeStart = sReminderMinutesBeforeStart
                props.SenderDisplayName = sOrganizer
                props.OrganizerEMail = sOrganizerEmail
                props.SenderDisplayName = sOrganizer
                props.GMTOffset = GMTOffset
                ' Always requests a vCalendar, then saves; the modified date is read back into
                ' sModifiedDate only after a save result of 1.
                SaveMessage(oStoreItem, props, True)

                oOK = oStoreItem.Save(1)

                If oOK = 1 Then
                    sModifiedDate = oStoreItem.GetProperty(itemID, "ME_ITEM_MODIFIEDDATE")
                End If
            End If
        Catch ex As Exception
            Administration.LogException(ex, "CylaTia", "")
            oOK = 0
        End Try

        Return oOK

    End Function
    ''' <summary>
    ''' Follows the same flow as the overload above, but most fields are optional and typed as
    ''' Object, and it sets no PR_CLASS and builds no vCalendar. Optional fields left as Nothing are
    ''' skipped by the props-based writer.
    ''' </summary>
    Private Function SaveMessage( _
        ByRef oStoreItem As StoreItem, _
        ByVal sFrom As String, _
        ByVal userName As String, _
        ByVal itemID As String, _
        ByVal sSummary As String, _
        ByVal sLocation As String, _
        ByVal sAttendees As String, _
        ByVal sOptionalAttendees As String, _
        ByVal sStartDate As String, _
        ByVal sEndDate As String, _
        Optional ByVal sDescription As String = Nothing, _
        Optional ByVal sCDOAllDayEvent As Object = Nothing, _
        Optional ByVal sBusyStatus As Object = Nothing, _
        Optional ByVal sSensitivity As Object = Nothing, _
        Optional ByVal sReminderSet As Object = Nothing, _
        Optional ByVal sReminderMinutesBeforeStart As Object = Nothing, _
        Optional ByRef sModifiedDate As String = "", _
    Optional ByVal sOrganizer As Object = Nothing, _
    Optional ByVal sOrganizerEmail As Object = Nothing, _
    Optional ByVal GMTOffset As Object = Nothing, _
    Optional ByVal sUid As Object = Nothing _
, Optional ByVal sMethod As String = "" _
) As Long

        Dim oOK As Long

        Dim props As New WebRequest.VCalendarProps

        props.ItemID = itemID

        props.UID = sUid
        props.Summary = sSummary
        props.Description = sDescription
        props.Location = sLocation
        props.sAttendees = sAttendees
        props.sOptionalAttendees = sOptionalAttendees
        props.StartTime = sStartDate
        props.EndTime = sEndDate
        props.sCDOAllDayEvent = sCDOAllDayEvent
        props.sCDOBusyStatus = sBusyStatus
        props.sSensitivity = sSensitivity
        props.ReminderSet = sReminderSet
        props.sReminderMinutesBeforeStart = sReminderMinutesBeforeStart
        props.SenderDisplayName = sOrganizer
        props.OrganizerEMail = sOrganizerEmail
        props.SenderDisplayName = sOrganizer
        props.GMTOffset = GMTOffset

        ' Starts at 0, so a failed CreateItem or an exception before Save returns 0.
        oOK = 0

        Try

            If oStoreItem.CreateItem(itemID) = 1 Then
                oStoreItem.SetProperty(itemID, "ME_ITEM_ID", itemID, -1)
                SaveMessage(oStoreItem, props, False)

                oOK = oStoreItem.Save(1)

                If oOK = 1 Then
                    sModifiedDate = oStoreItem.GetProperty(itemID, "ME_ITEM_MODIFIEDDATE")
                End If
            End If
        Catch ex As Exception
            Administration.LogException(ex, "CylaTia", "")
        End Try

        Return oOK
    End Function


    ''' <summary>
    ''' Maps an email address to a mailbox in the current post office by delegating to AddressMap.
    ''' </summary>
    Private Function ResolveAddress(ByVal address As String) As String
        Return Administration.AddressMap.ResolveMailboxFromEmailAddress(address, gPostoffice)
    End Function

#End Region

End Class
End Namespace
