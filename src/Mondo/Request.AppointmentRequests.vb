' Implements the calendar commands of the web request page: sending meeting requests, read
' receipts and the handling of invitations received in the mailbox. Outgoing requests are built as
' a mail message in the selected user's Drafts folder, given a quoted-printable text/calendar part
' and sent; they return a numeric error code. The handlers for received invitations all load the
' message named by the "ID" argument from the current folder and take its first vCalendar (or, for
' attendee status, optionally an attachment). They then update, create, delete or answer the
' matching calendar item and write an XML RESULT element with a RETURNVALUE to the response.
' Accept and tentative-accept share the same lookup-by-UID, create-or-update, then
' reply-to-organiser sequence and differ only in folder class and response type.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Microsoft.VisualBasic
Imports CylaTia.Messages
Imports CylaTia.Administration
Imports CylaTia.Appointments
Imports System.Linq
Imports System.Xml.Linq
Imports CylaTia.Contacts
Imports System.Text.RegularExpressions
Imports System.Text
Imports CylaTia.Clients.Web
Imports Newtonsoft.Json.Linq
Imports ARPDev.Core.Helper

Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page

#Region "Calendar Management"

    ''' <summary>
    ''' Builds and sends a meeting request to sAttendees and returns 0 on success, 2 when the
    ''' session user may not send, 3 when SendMessage did not return 1, and 4 when recipients fail
    ''' to resolve at either check. The return value is this error code, not the raw send result.
    ''' oStoreItem is passed by reference into the vCalendar builder, so the caller's item can be
    ''' used or affected there.
    ''' </summary>
    Private Function SendAppointmentRequest(ByVal sMethod As String, ByVal sItemID As String, ByVal sAttendees As String, ByVal sInvitations As String, ByVal dStartTime As DateTime, ByVal dFinishTime As DateTime, ByVal bAllDayEvent As Boolean, ByVal sSummary As String, ByVal sLocation As String, ByVal sDescription As String, ByVal lGMTOffset As Long, Optional ByVal sReminderSet As String = "", Optional ByVal sReminderMinutesBeforeStart As String = "", Optional ByVal sMessageClass As String = "Appointment", Optional ByVal sOrganiser As String = "", Optional ByRef oStoreItem As StoreItem = Nothing) As Long
        Dim lSendResult As Long = 0
        Dim bResult As Boolean
        Dim iErrorCode As Integer = 0
        bResult = True
        Dim sTimeZone As String = ""
        ' The send permission and the time zone are taken from the session's post office and user,
        ' while the message itself is created under SelectedUser, so the two can differ when
        ' another mailbox is selected.
        If Options.CanSend(CStr(Session("POSTOFFICE")), CStr(Session("AUTH_USERNAME"))) Then
            ' With no organiser given, the invitations address stands in as organiser for both the
            ' vCalendar ORGANIZER and the body text.
            If String.IsNullOrEmpty(sOrganiser) Then
                sOrganiser = sInvitations
            End If
            Dim oMessage As New CylaTia.Messages.MailMessage()
            oMessage.Postoffice = SelectedUser.Postoffice
            oMessage.UserName = SelectedUser.Mailbox
            oMessage.Password = gPassword
            oMessage.MessageID = CylaTia.Messages.MailMessage.GetUniqueMessageID()
            oMessage.RelativeFolderPath = "/Drafts"
            oMessage.ComposeMode = True
            oMessage.ToRecipients = sAttendees
            ' The To header is formatted from the raw attendee list now, before resolution, and
            ' reapplied after the second save so the sent message carries this formatted form.
            Dim sToHeader As String = oMessage.FormatRecipientHeader(sAttendees, False, False)
            ' First resolution check happens before any vCalendar work; a failure here returns 4
            ' without building anything.
            If oMessage.ResolveRecipients(True) Then
                Dim oAppointment As CylaTia.Appointments.AppointmentItem
                Dim oProps As WebRequest.VCalendarProps
                Dim sDurationSummary, sHTMLBody, sFromHeader As String
                Dim sTextBody As String = ""
                sHTMLBody = ""
                oAppointment = New CylaTia.Appointments.AppointmentItem()
                sFromHeader = oMessage.FormatRecipientHeader(sInvitations, False, False)
                ' Only the PUBLISH method changes the subject; for example method "publish" and
                ' summary "Review" give the subject "Updated: Review". Other methods keep the
                ' summary as given.
                If sMethod.ToUpperInvariant() = "PUBLISH" Then
                    sSummary = "Updated: " & sSummary
                End If
                Dim sVCalendar As String
                ' The time zone is read per call from the session user's mailbox settings and fed
                ' to both the TimeZone name and the TZInfo lookup below.
                Using oMailbox As New Mailbox()
                    DirectCast(oMailbox, CylaTia.Administration.Mailbox).Postoffice = CStr(Session("POSTOFFICE"))
                    oMailbox.Mailbox = CStr(Session("AUTH_USERNAME"))
                    sTimeZone = oMailbox.GetTimeZone()
                End Using
                ' Encoded fields, attendee lists and the recurrence rule start empty and
                ' IsRecurring is 0, so the generated vCalendar describes a single non-recurring
                ' event; UID and ItemID both use sItemID so replies can be matched back to the
                ' item.
                oProps = New WebRequest.VCalendarProps()
                oProps.sEncodedLocation = ""
                oProps.sEncodedSummary = ""
                oProps.sEncodedDescription = ""
                oProps.sVAlarmTrigger = ""
                oProps.sAttendees = ""
                oProps.sAttendeesList = ""
                oProps.IsRecurring = 0
                oProps.sRRule = ""
                ' Last-modified is stamped in UTC with the "Z" suffix, independent of the local
                ' start and finish times and the GMT offset.
                oProps.sLastModified = Global.modCalendar.GetVCalTimeString(DateTime.UtcNow, True, "Z")
                oProps.TimeZone = sTimeZone
                oProps.TZInfo = CylaTia.Administration.modTimeZone.GetTimeZonebyID(sTimeZone)
                oProps.OrganizerEMail = sOrganiser
                oProps.Description = sDescription
                oProps.Location = sLocation
                oProps.Summary = sSummary
                oProps.GetUnicode = False
                oProps.ReminderSet = sReminderSet
                oProps.sReminderMinutesBeforeStart = sReminderMinutesBeforeStart
                oProps.ItemID = sItemID
                oProps.UID = sItemID
                oProps.Method = sMethod
                oProps.oLocalStartTime = dStartTime
                oProps.oLocalFinishTime = dFinishTime
                oProps.GMTOffset = lGMTOffset
                oProps.bAllDayEvent = bAllDayEvent
                ' The vCalendar is generated before the description is normalised below, so the
                ' calendar text keeps the original line endings.
                sVCalendar = WebRequest.GetAppointmentAsVCal(oProps, oStoreItem, False)
                ' The human-readable "When" text is derived from the finished vCalendar rather
                ' than from the raw start and finish times, so it reflects whatever the builder
                ' wrote.
                sDurationSummary = CylaTia.Appointments.AppointmentItem.GetVCALDurationSummary(sVCalendar, CStr(Session("POSTOFFICE")), CStr(Session("AUTH_USERNAME")))
                ' CRLF pairs become single LF so that the HTML body can turn each line break into
                ' exactly one br tag; a null description becomes empty to keep Replace and
                ' HtmlEncode from failing.
                If String.IsNullOrEmpty(oProps.Description) Then
                    oProps.Description = ""
                Else
                    oProps.Description = oProps.Description.Replace(vbCrLf, vbLf)
                End If

                Dim aVCalBytes As Byte()
                Dim sFinishTime, sStartTime As String
                ' The plain-text body uses the original description, and the "zzz" format yields
                ' the start time's offset, so a start at UTC plus one hour shows "(GMT +01:00)".
                ' Semicolons in the attendee list gain a following space for readability.
                sTextBody = "Meeting Organiser: " & sOrganiser & vbCrLf & "Attendees: " & sAttendees.Replace(";", "; ") & vbCrLf & "When: " & sDurationSummary & " (GMT " & oProps.oLocalStartTime.ToString("zzz") & ")" & vbCrLf & "Where: " & sLocation & vbCrLf & vbCrLf & "Notes: " & vbCrLf & "======" & vbCrLf & vbCrLf & sDescription & vbCrLf & vbCrLf
                ' Every user-supplied value is HTML-encoded before insertion; the description is
                ' encoded first and only then has LF replaced with br, so the inserted tags are
                ' not themselves encoded.
                sHTMLBody = "<html><body>Meeting Organiser: " & Server.HtmlEncode(sOrganiser) & vbCrLf & "<br />Attendees: " & Server.HtmlEncode(sAttendees.Replace(";", "; ")) & vbCrLf & "<br />When: " & Server.HtmlEncode(sDurationSummary) & " (GMT " & oProps.oLocalStartTime.ToString("zzz") & ")" & vbCrLf & "<br />Where: " & Server.HtmlEncode(sLocation) & vbCrLf & vbCrLf & "<br />Notes: " & vbCrLf & "<br />======<br /><br />" & vbCrLf & vbCrLf & Server.HtmlEncode(oProps.Description).Replace(vbLf, "<br />") & "</body></html>"
                oMessage.Subject = oProps.Summary
                oMessage.Body = sTextBody
                ' The message details are saved once with the plain-text body before the second
                ' resolution check; the body is later replaced by the HTML version and saved
                ' again.
                oMessage.Compose_SaveMessageDetails(True, False, 0)
                ' Second resolution check after the draft is saved; failing here also returns 4
                ' and nothing is sent.
                If oMessage.ResolveRecipients(True) Then
                    oMessage.FromRecipients = sFromHeader
                    oMessage.ToRecipients = sToHeader
                    oMessage.FlagStatus = "0"
                    ' Start and finish go into custom headers in a fixed dash-separated form, so a
                    ' local start at 14:05 ends in "-14-05"; readers of X-ME-StartTime and
                    ' X-ME-FinishTime depend on this layout.
                    sStartTime = oProps.oLocalStartTime.ToString("yyyy-MM-dd-HH-mm")
                    sFinishTime = oProps.oLocalFinishTime.ToString("yyyy-MM-dd-HH-mm")
                    oMessage.AddHeader("X-ME-Class", sMessageClass)
                    oMessage.AddHeader("X-ME-Invitations", sInvitations)
                    oMessage.AddHeader("X-ME-Attendees", sAttendees)
                    oMessage.AddHeader("X-ME-MSMail-Priority", "Normal")
                    oMessage.AddHeader("X-ME-AppointmentID", sItemID)
                    oMessage.AddHeader("X-ME-StartTime", sStartTime)
                    oMessage.AddHeader("X-ME-FinishTime", sFinishTime)
                    ' The HTML body replaces the text body and the details are saved again with
                    ' the second flag set, so the stored draft carries the HTML version.
                    oMessage.Body = sHTMLBody
                    oMessage.Compose_SaveMessageDetails(True, True, 0)
                    ' The vCalendar is turned into UTF-8 bytes and then quoted-printable text,
                    ' matching the transfer encoding declared for the part below.
                    aVCalBytes = Encoding.GetEncoding("UTF-8").GetBytes(sVCalendar)
                    sVCalendar = ARPDev.modQuotedPrintable.QuotedPrintableEncode(aVCalBytes, False)
                    ' Attaches the calendar as a text/calendar part named appointment.vcs with
                    ' method REQUEST, regardless of sMethod, which only affects the subject and
                    ' the vCalendar content.
                    oMessage.Compose_AddMessagePart(1, "text/calendar", sVCalendar, "", "appointment.vcs", "", "REQUEST", "quoted-printable")
                    lSendResult = oMessage.SendMessage(True)
                    ' Any send result other than 1 is reported as error 3; the raw send result is
                    ' not returned.
                    If lSendResult <> 1 Then
                        iErrorCode = 3
                    End If
                Else
                    iErrorCode = 4
                End If
            Else
                iErrorCode = 4
            End If
        Else
            iErrorCode = 2
        End If
        ' With all checks passing iErrorCode keeps its initial 0, which callers treat as success.
        Return iErrorCode
    End Function

    ''' <summary>
    ''' Resolves the appointment creation mode in three steps: a per-mailbox system option keyed by
    ''' "account/mailbox", then the WebMail option value for the account and mailbox, then the fixed
    ''' default "1". An empty string at each step moves on to the next.
    ''' </summary>
    Public Function GetAppointmentCreationMode(ByVal sMailbox As String) As Long
        Dim sMode As String
        sMode = CylaTia.Administration.SystemOption.GetSystemOption("2", CStr(Session("AUTH_ACCOUNT") & "/" & sMailbox), "WebMail-AppointmentCreationMode", "", "", Nothing)
        If Len(sMode) <= 0 Then
            sMode = CStr(CylaTia.Administration.Options.GetOptionValue("AppointmentCreationMode", CStr(Session("AUTH_ACCOUNT")), sMailbox, 0, "WebMail", -1, Nothing))
            If Len(sMode) <= 0 Then
                sMode = "1"
            End If
        End If
        ' The chosen text is converted with SafeStringToLong, so with no setting at either level
        ' the result is 1.
        Return ARPDev.modStrings.SafeStringToLong(sMode)
    End Function

    ''' <summary>
    ''' Sends a read receipt for the message given by the "ID" argument to its
    ''' Disposition-Notification-To address and returns the send result, or 0 when the recipients do
    ''' not resolve.
    ''' </summary>
    Private Function SendReadReceipt() As Integer
        Dim lResult As Long
        Dim oMessage As CylaTia.Messages.MailMessage
        ' When no "From" argument is supplied the user's default sender is used for the receipt's
        ' From header.
        Dim sFrom As String = CStr(MyValue("From", Nothing, SessionValidation.ArgumentShape.Unrestricted))
        If sFrom Is Nothing Then
            sFrom = GetDefaultSender(0, "", "")
        End If
        oMessage = New CylaTia.Messages.MailMessage()
        oMessage.Postoffice = SelectedUser.Postoffice
        oMessage.UserName = SelectedUser.Mailbox
        oMessage.Password = gPassword
        oMessage.MessageID = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.MessageId))
        oMessage.RelativeFolderPath = RelativeFolderPath
        ' Only the summary is loaded; subject, sender, To, CC and the notification address are
        ' copied into locals because the same message object is reset and reused for the receipt.
        oMessage.GetMessageSummary()
        Dim sBody, sFromHeader, sToHeader, sCC As String
        Dim sSubject As String = oMessage.Subject
        Dim sTo As String
        Dim sSender As String = oMessage.FromRecipientsEmail
        sTo = oMessage.ToRecipientsEmail
        sCC = oMessage.CCRecipientsEmail
        ' The receipt goes to the original message's Disposition-Notification-To value, not to its
        ' sender; the sender appears only in the body.
        sToHeader = oMessage.FormatRecipientHeader(oMessage.DispositionNotificationTo, False, False)
        sFromHeader = oMessage.FormatRecipientHeader(sFrom, False, False)
        ' After Reset the object gets a new unique message ID, so the receipt is a new message and
        ' does not overwrite the original.
        oMessage.Reset()
        oMessage.MessageID = CylaTia.Messages.MailMessage.GetUniqueMessageID()
        oMessage.Subject = "[Read]: " & sSubject
        ' The read time is the current UTC time in the server's default date format, labelled GMT.
        sBody = "The following message was read at: " & CStr(DateTime.UtcNow) & " (GMT)" & vbCrLf & vbCrLf
        sBody = sBody & "Subject: " & sSubject & vbCrLf
        sBody = sBody & "Sender: " & sSender & vbCrLf
        If sTo <> "" Then
            sBody = sBody & "To: " & sTo & vbCrLf
        End If
        ' To and CC lines are included only when non-empty; a CC line is followed by a blank line,
        ' which ends the body.
        If sCC <> "" Then
            sBody = sBody & "CC: " & sCC & vbCrLf & vbCrLf
        End If
        oMessage.Body = sBody
        oMessage.ToRecipients = sToHeader
        oMessage.FromRecipients = sFromHeader
        oMessage.ToRecipients = sToHeader
        oMessage.Compose_SaveMessageDetails(True, True, 0)
        oMessage.ContentClass = "Receipt"
        ' Resolution runs after the content class is set to "Receipt"; on failure nothing is sent
        ' and lResult stays 0. SaveToSentItems -1 asks for a copy in Sent Items.
        If oMessage.ResolveRecipients(False) Then
            oMessage.SaveToSentItems = -1
            lResult = oMessage.SendMessage(True)
        End If
        oMessage = Nothing
        ' The Long send result is narrowed to Integer for the caller.
        Return CInt(lResult)
    End Function

    ''' <summary>
    ''' Reports whether an address map in the account routes sAddress to sMailbox. The address is
    ''' normalised to the "[SMTP:...]" form, the map is looked up, and the mailbox name is pulled
    ''' from the destination with a regex and compared case-insensitively.
    ''' </summary>
    Private Function IsAddressMappedToMailbox(ByVal sAccount As String, ByVal sMailbox As String, ByVal sAddress As String) As Boolean
        Using oAddressMap As New CylaTia.Administration.AddressMap()
            oAddressMap.Account = sAccount
            ' Addresses not already wrapped gain the wrapper, so an address a becomes "[SMTP:a]";
            ' already wrapped input is passed through unchanged.
            If Left(sAddress, 6) <> "[SMTP:" Then
                oAddressMap.SourceAddress = "[SMTP:" & sAddress & "]"
            Else
                oAddressMap.SourceAddress = sAddress
            End If
            oAddressMap.Scope = ""
            oAddressMap.DestinationAddress = ""
            oAddressMap.Status = -1
            ' A lookup result other than 1 means no matching map, giving False.
            If oAddressMap.GetAddressMap() = 1 Then
                Dim oMatch As Match
                ' The first capture group is the text after a slash up to the closing bracket; for
                ' a destination "[SF:acct/mbox]" the group is "mbox".
                Dim oRegex As New Regex("[SF:[^/]*/([^\]]*)]")
                oMatch = oRegex.Match(oAddressMap.DestinationAddress)
                If oMatch.Success Then
                    Dim sMappedMailbox As String = oMatch.Groups(1).ToString()
                    ' Comparison is case-insensitive, so "MBox" and "mbox" count as the same
                    ' mailbox.
                    Return sMailbox.ToLowerInvariant() = sMappedMailbox.ToLowerInvariant()
                End If
            Else
                Return False
            End If
        End Using
        ' Reached when a map exists but its destination does not match the pattern, which also
        ' counts as not mapped.
        Return False
    End Function

    ''' <summary>
    ''' Applies an attendee's reply from the loaded message to the organiser's calendar item and
    ''' writes the XML result. The vCalendar comes from the named attachment when bFromAttachment is
    ''' set, otherwise from the message body.
    ''' </summary>
    Private Function UpdateAttendeeStatus(Optional ByVal bFromAttachment As Boolean = False, Optional ByVal sAttachmentFileName As String = "") As Integer
        Dim iReturn As Integer
        Dim oMessage As New CylaTia.Messages.MailMessage()
        oMessage.Postoffice = SelectedUser.Postoffice
        oMessage.UserName = SelectedUser.Mailbox
        oMessage.Password = gPassword
        oMessage.MessageID = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.MessageId))
        oMessage.RelativeFolderPath = RelativeFolderPath
        If oMessage.GetMessage(True, True, False, True, True, True, Common.GetBlockRemoteImages() = 1, "") Then
            Dim lResult As Long
            Dim sVCalendar As String = String.Empty
            ' The attachment path reads the named file from the same message and folder, using the
            ' session's post office root path only when one is set.
            If bFromAttachment Then
                Dim oAttachment As New CylaTia.Messages.Message.Attachment()
                oAttachment.Postoffice = SelectedUser.Postoffice
                oAttachment.UserName = SelectedUser.Mailbox
                oAttachment.MessageID = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.MessageId))
                oAttachment.RelativeFolderPath = RelativeFolderPath
                oAttachment.AttachmentFileName = sAttachmentFileName
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oAttachment.PostofficeRootPath = CStr(Session("POSTOFFICE_ROOT_PATH"))
                End If
                sVCalendar = oAttachment.GetAttachmentAsString()
            Else
                Dim oEncoding As Encoding = Nothing
                If Not String.IsNullOrEmpty(oMessage.CharSet) AndAlso oMessage.CharSet.ToLower().Contains("utf-8") Then
                    oEncoding = Encoding.UTF8
                End If
                ' Without an attachment the first vCalendar found in the message is used; an empty
                ' result leaves lResult at 0, which is reported as a missing appointment.
                sVCalendar = oMessage.GetFirstVCalendar()
            End If
            lResult = 0
            If Not String.IsNullOrEmpty(sVCalendar) Then
                ' The update is applied to the organiser's mailbox taken from the vCalendar; when
                ' none can be found the selected user's own mailbox is assumed.
                Dim sOrganiserMailbox As String = CylaTia.Appointments.AppointmentItem.GetOrganiserMailbox(sVCalendar, SelectedUser.Postoffice)
                If String.IsNullOrEmpty(sOrganiserMailbox) Then
                    sOrganiserMailbox = SelectedUser.Mailbox
                End If
                Dim oSecurity As Security
                Dim oAppointment As CylaTia.Appointments.AppointmentItem
                oSecurity = New Security() With {.CurrentPostoffice = SelectedUser.Postoffice, .CurrentUser = gUserName}
                ' The current user must hold "F" access on the organiser's folder URI; without it
                ' lResult stays 0 and the response reports the appointment as missing rather than
                ' as a permission failure.
                If oSecurity.HasAccess(Security.BuildURI(SelectedUser.Postoffice, sOrganiserMailbox, RelativeFolderPath), "F") Then
                    oAppointment = New CylaTia.Appointments.AppointmentItem()
                    oAppointment.Postoffice = SelectedUser.Postoffice
                    oAppointment.Mailbox = sOrganiserMailbox
                    oAppointment.RelativeFolderPath = RelativeFolderPath
                    ' The whole vCalendar string is applied with the session's GMT offset; its
                    ' numeric result is written back unchanged as RETURNVALUE.
                    lResult = oAppointment.UpdateAttendeeStatusByString(sVCalendar, 0, "", GMT_Offset)
                    oAppointment = Nothing
                Else
                    lResult = 0
                End If
            End If
            oMessage = Nothing
            Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", ""))
            Response.Write("<RETURNVALUE>" & CStr(lResult) & "</RETURNVALUE>" & vbCrLf)
            ' Any zero result, whether from an empty vCalendar, denied access or a failed update,
            ' adds the localised "appointment does not exist" error.
            If lResult = 0 Then
                Response.Write("<ERROR_VALUE>1</ERROR_VALUE>" & vbCrLf)
                Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AppointmentDoesNotExist!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
            End If
            Response.Write("</BASEELEMENT>")
        Else
            Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", ""))
            Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
            Response.Write("<ERROR_VALUE>1</ERROR_VALUE>" & vbCrLf)
            Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AppointmentDoesNotExist!]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End If
        Return iReturn
    End Function

    ''' <summary>
    ''' Updates the selected user's calendar item from the first vCalendar in the loaded message and
    ''' writes the result as XML.
    ''' </summary>
    Private Function UpdateAppointment(Optional ByVal bSendResponse As Boolean = True, Optional ByVal sAttachmentFileName As String = "") As Integer
        Dim lResult As Long = 0
        Dim iReturn As Integer
        Dim oMessage As New CylaTia.Messages.MailMessage()
        oMessage.Postoffice = SelectedUser.Postoffice
        oMessage.UserName = SelectedUser.Mailbox
        oMessage.Password = gPassword
        oMessage.MessageID = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.MessageId))
        oMessage.RelativeFolderPath = RelativeFolderPath
        If oMessage.GetMessage(True, True, False, True, True, True, Common.GetBlockRemoteImages() = 1, "") Then
            Dim oEncoding As Encoding = Nothing
            If Not String.IsNullOrEmpty(oMessage.CharSet) AndAlso oMessage.CharSet.ToLower().Contains("utf-8") Then
                oEncoding = Encoding.UTF8
            End If
            Dim sVCalendar As String = oMessage.GetFirstVCalendar()
            If Not String.IsNullOrEmpty(sVCalendar) Then
                Dim oAppointment As New CylaTia.Appointments.AppointmentItem()
                oAppointment.Postoffice = SelectedUser.Postoffice
                oAppointment.Mailbox = SelectedUser.Mailbox
                oAppointment.RelativeFolderPath = RelativeFolderPath
                ' Without a vCalendar lResult stays 0; otherwise the update result is used with
                ' the session's GMT offset.
                lResult = oAppointment.UpdateAppointmentByString(sVCalendar, Nothing, 0, "", GMT_Offset)
                oAppointment = Nothing
            End If
            ' A result of 2 from the update is reported to the client as 1, the same value written
            ' for the other success cases in this file.
            If lResult = 2 Then
                lResult = 1
            End If
            oMessage = Nothing
            Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", ""))
            Response.Write("<RETURNVALUE>" & CStr(lResult) & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        Else
            Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", ""))
            Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End If
        Return iReturn
    End Function

    ''' <summary>
    ''' Deletes the calendar item whose UID matches the first vCalendar in the loaded message. This
    ''' method writes XML only when the message cannot be loaded.
    ''' </summary>
    Private Function CancelAppointment(Optional ByVal bSendResponse As Boolean = True, Optional ByVal sAttachmentFileName As String = "") As Integer
        Dim iReturn As Integer
        Dim oMessage As New CylaTia.Messages.MailMessage()
        oMessage.Postoffice = SelectedUser.Postoffice
        oMessage.UserName = SelectedUser.Mailbox
        oMessage.Password = gPassword
        oMessage.MessageID = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.MessageId))
        oMessage.RelativeFolderPath = RelativeFolderPath
        If oMessage.GetMessage(True, True, False, True, True, True, Common.GetBlockRemoteImages() = 1, "") Then
            Dim sUID As String
            Dim oEncoding As Encoding = Nothing
            If Not String.IsNullOrEmpty(oMessage.CharSet) AndAlso oMessage.CharSet.ToLower().Contains("utf-8") Then
                oEncoding = Encoding.UTF8
            End If
            Dim sVCalendar As String = oMessage.GetFirstVCalendar()
            If Not String.IsNullOrEmpty(sVCalendar) Then
                Dim oAppointment As New CylaTia.Appointments.AppointmentItem()
                ' The UID is read from the vCalendar text; items are matched by UID, not by the
                ' message's own ID.
                sUID = CStr(CylaTia.Appointments.AppointmentItem.GetVCALPropVal(sVCalendar, "UID", 0, 0))
                ' Deletion targets the "Calendar" folder with this UID; every other argument is
                ' passed empty.
                DeleteAppointment("", "Calendar", sUID, "", "", "")
                oAppointment = Nothing
            End If
            oMessage = Nothing
        Else
            Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", ""))
            Response.Write("<RETURNVALUE>0</RETURNVALUE>")
            Response.Write("<ERROR_VALUE>1</ERROR_VALUE>")
            Response.Write("<ERROR_DESCRIPTION>Could not load message</ERROR_DESCRIPTION>")
            Response.Write("</BASEELEMENT>")
        End If
        Return iReturn
    End Function

    ''' <summary>
    ''' Accepts an invitation: finds the calendar item with the same UID, creates or updates it with
    ''' folder class 2, and, when bSendResponse is set, sends a response vCalendar of type 0 to the
    ''' organiser. RETURNVALUE is the send result when a reply is sent, otherwise the store result.
    ''' </summary>
    Private Function AcceptAppointment(Optional ByVal bSendResponse As Boolean = True, Optional ByVal sAttachmentFileName As String = "") As Integer
        Dim iResult As Integer = 0
        Dim iReturn As Integer
        ' The appointment object is bound to the selected user's mailbox and current folder before
        ' the message is loaded, and both create and update go through it.
        Dim oAppointment As New CylaTia.Appointments.AppointmentItem()
        oAppointment.Postoffice = SelectedUser.Postoffice
        oAppointment.Mailbox = SelectedUser.Mailbox
        oAppointment.RelativeFolderPath = RelativeFolderPath
        Dim oMessage As New CylaTia.Messages.MailMessage()
        oMessage.Postoffice = SelectedUser.Postoffice
        oMessage.UserName = SelectedUser.Mailbox
        oMessage.Password = gPassword
        oMessage.MessageID = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.MessageId))
        oMessage.RelativeFolderPath = RelativeFolderPath
        If oMessage.GetMessage(True, True, False, True, True, True, Common.GetBlockRemoteImages() = 1, "") Then
            Dim oEncoding As Encoding
            Dim lFolderClass As Long
            Dim oStoreItem As StoreItem
            Dim sUID, sItemID As String
            Dim sRecipient As String = oMessage.FromRecipientsEmail
            oEncoding = Nothing
            If Not String.IsNullOrEmpty(oMessage.CharSet) AndAlso oMessage.CharSet.ToLower().Contains("utf-8") Then
                oEncoding = Encoding.UTF8
            End If
            Dim sVCalendar As String = oMessage.GetFirstVCalendar()
            ' A message with no vCalendar ends the command early with RETURNVALUE 0.
            If String.IsNullOrEmpty(sVCalendar) Then
                Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", ""))
                Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
                Return iResult
            End If
            ' The UID links the invitation to any existing item, so a repeated invitation updates
            ' that item instead of creating a second one.
            sUID = CStr(CylaTia.Appointments.AppointmentItem.GetVCALPropVal(sVCalendar, "UID", 0, 0))
            oStoreItem = New StoreItem()
            oStoreItem.Postoffice = SelectedUser.Postoffice
            oStoreItem.Mailbox = SelectedUser.Mailbox
            ' The lookup searches the Calendar folder with message class 2, regardless of the
            ' folder the invitation was read from.
            oStoreItem.Folder = "Calendar"
            oStoreItem.MessageClass = 2
            sItemID = ""
            ' Folder class 2 is passed to both create and update; the tentative handler passes 1
            ' at the same step.
            lFolderClass = 2
            ' When the folder cannot be opened nothing is stored or sent and RETURNVALUE is 0.
            If oStoreItem.OpenFolder(1) <> 0 Then
                If oStoreItem.SelectItemByField("APPOINTMENTUID", sUID) = 1 Then
                    sItemID = CStr(oStoreItem.GetProperty("", "ME_ITEM_ID"))
                End If
                ' An empty item ID means no item with this UID was found, so a new appointment is
                ' created; otherwise the found item is updated in place.
                If sItemID = "" Then
                    iResult = CInt(oAppointment.CreateAppointmentFromString(sVCalendar, CInt(lFolderClass), 0, "", GMT_Offset))
                Else
                    iResult = CInt(oAppointment.UpdateAppointmentByString(sVCalendar, lFolderClass, 0, sItemID, GMT_Offset))
                    ' An update result of 2 is reported as 1, as in UpdateAppointment.
                    If iResult = 2 Then
                        iResult = 1
                    End If
                End If
                ' The reply is sent from the user's default sender address; the accepted summary
                ' is read as UTF-8 text from the vCalendar.
                If bSendResponse Then
                    Dim iPos As Integer = 0
                    Dim sFrom As String = GetDefaultSender(0, "", "")
                    Dim sOrganiser, sResponseVCal, sResponseSubject As String
                    Dim sSummary As String = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(sVCalendar, "SUMMARY", "")
                    sResponseSubject = "Accepted: " & sSummary
                    sOrganiser = CStr(CylaTia.Appointments.AppointmentItem.GetVCALPropVal(sVCalendar, "ORGANIZER", 0, 0))
                    ' The reply address is the text after "MAILTO:" in ORGANIZER, matched
                    ' case-insensitively, so "mailto:a" gives "a"; with no such prefix the
                    ' original message's sender is used.
                    iPos = InStr(sOrganiser, "MAILTO:", CompareMethod.Text)
                    If iPos > 0 Then
                        sRecipient = Mid(sOrganiser, iPos + Len("MAILTO:"))
                    Else
                        sRecipient = oMessage.FromRecipientsEmail
                    End If
                    ' Response type 0 marks acceptance; the store item still open on the found or
                    ' created item is passed to the builder.
                    sResponseVCal = CylaTia.Appointments.AppointmentItem.GetResponseVCal(sVCalendar, 0, sFrom, sSummary, oStoreItem)
                    ' The send result replaces the store result, so a failed send reports failure
                    ' even when the calendar item was saved.
                    iResult = SendVCAL(sResponseVCal, sFrom, sRecipient, 0)
                End If
                oStoreItem.CloseFolder()
            End If
            oMessage = Nothing
            ' The XML result is written here once the folder step has run or been skipped.
            Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", ""))
            Response.Write("<RETURNVALUE>" & CStr(iResult) & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        Else
            Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", ""))
            Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End If
        Return iReturn
    End Function

    ''' <summary>
    ''' Same flow as AcceptAppointment but records the item with folder class 1 and replies with
    ''' response type 1. A message without a vCalendar still reaches the normal XML output, with
    ''' RETURNVALUE 0.
    ''' </summary>
    Private Function AcceptAppointmentTentatively(Optional ByVal bSendResponse As Boolean = True, Optional ByVal sAttachmentFileName As String = "") As Integer
        Dim iReturn As Integer
        Dim oMessage As New CylaTia.Messages.MailMessage()
        oMessage.Postoffice = SelectedUser.Postoffice
        oMessage.UserName = SelectedUser.Mailbox
        oMessage.Password = gPassword
        oMessage.MessageID = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.MessageId))
        oMessage.RelativeFolderPath = RelativeFolderPath
        If oMessage.GetMessage(True, True, False, True, True, True, Common.GetBlockRemoteImages() = 1, "") Then
            Dim lResult As Long = 0
            Dim oEncoding As Encoding = Nothing
            If Not String.IsNullOrEmpty(oMessage.CharSet) AndAlso oMessage.CharSet.ToLower().Contains("utf-8") Then
                oEncoding = Encoding.UTF8
            End If
            Dim sRecipient As String
            Dim sVCalendar As String = oMessage.GetFirstVCalendar()
            If Not String.IsNullOrEmpty(sVCalendar) Then
                Dim lFolderClass As Long
                Dim oAppointment As New CylaTia.Appointments.AppointmentItem()
                oAppointment.Postoffice = SelectedUser.Postoffice
                oAppointment.Mailbox = SelectedUser.Mailbox
                oAppointment.RelativeFolderPath = RelativeFolderPath
                Dim oStoreItem As StoreItem
                Dim sUID As String = CStr(CylaTia.Appointments.AppointmentItem.GetVCALPropVal(sVCalendar, "UID", 0, 0))
                oStoreItem = New StoreItem()
                oStoreItem.Postoffice = SelectedUser.Postoffice
                oStoreItem.Mailbox = SelectedUser.Mailbox
                oStoreItem.Folder = "Calendar"
                oStoreItem.MessageClass = 2
                Dim sItemID As String = ""
                ' Folder class 1 is what distinguishes a tentative acceptance in the stored item
                ' from the class 2 used by a full acceptance.
                lFolderClass = 1
                ' When the folder cannot be opened no item is created or updated and no reply is
                ' sent, leaving RETURNVALUE at 0.
                If oStoreItem.OpenFolder(1) <> 0 Then
                    If oStoreItem.SelectItemByField("APPOINTMENTUID", sUID) = 1 Then
                        sItemID = CStr(oStoreItem.GetProperty("", "ME_ITEM_ID"))
                    End If
                    If sItemID = "" Then
                        lResult = oAppointment.CreateAppointmentFromString(sVCalendar, CInt(lFolderClass), 0, "", GMT_Offset)
                    Else
                        lResult = oAppointment.UpdateAppointmentByString(sVCalendar, lFolderClass, 0, sItemID, GMT_Offset)
                        If lResult = 2 Then
                            lResult = 1
                        End If
                    End If
                    If bSendResponse Then
                        Dim iPos As Integer = 0
                        Dim sFrom As String = GetDefaultSender(0, "", "")
                        Dim sOrganiser, sResponseVCal, sResponseSubject As String
                        Dim sSummary As String = CylaTia.Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(sVCalendar, "SUMMARY", "")
                        sResponseSubject = "Tentative: " & sSummary
                        sOrganiser = CStr(CylaTia.Appointments.AppointmentItem.GetVCALPropVal(sVCalendar, "ORGANIZER", 0, 0))
                        iPos = InStr(sOrganiser, "MAILTO:", CompareMethod.Text)
                        If iPos > 0 Then
                            sRecipient = Mid(sOrganiser, iPos + Len("MAILTO:"))
                        Else
                            sRecipient = oMessage.FromRecipientsEmail
                        End If
                        sResponseVCal = CylaTia.Appointments.AppointmentItem.GetResponseVCal(sVCalendar, 1, sFrom, sSummary, oStoreItem)
                        ' The reply uses response type 1, and its send result becomes RETURNVALUE
                        ' in place of the store result.
                        lResult = SendVCAL(sResponseVCal, sFrom, sRecipient, 1)
                    End If
                    oStoreItem.CloseFolder()
                End If
            End If
            oMessage = Nothing
            ' Written for both the stored and the skipped cases, since lResult starts at 0 and is
            ' only set on the paths above.
            Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", ""))
            Response.Write("<RETURNVALUE>" & CStr(lResult) & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        Else
            Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", ""))
            Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End If
        Return iReturn
    End Function

#End Region

End Class
End Namespace
