' Handles a web request that edits a stored calendar appointment and writes an XML result element
' straight to the response. AddOrUpdate checks access and gathers the posted fields into one
' VCalendarProps object. It then either rewrites a single occurrence inside the stored recurrence
' text or saves the whole appointment. After a successful save it copies the change into
' attendees' calendars, may send a PUBLISH request, and notifies connected clients. One StoreItem
' is reused for the owner's folder, each attendee folder and the mail step, so each use sets the
' folder fields, opens the folder and closes it before the next use. FormatISODateString splits an
' ISO date-time with an offset into a date and a signed minute count for the occurrence path.
Imports System.Web
Imports CylaTia.Administration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CylaTia.Messages
Imports CylaTia.Appointments
Imports ICSAppointment.iCalendar
Imports CylaTia.Storage


Namespace Mondo

Partial Class Request
    Inherits System.Web.UI.Page

    ' Returns 1 if the appointment was saved, 0 otherwise
    Private Function AddOrUpdate(ByVal Postoffice As String, _
                    ByVal Mailbox As String, _
                    ByVal Folder As String, _
                    ByVal ItemID As String, _
                    ByVal Action As String, _
                    ByVal Occurrence As String) As Integer

        Dim bEmailSent As Boolean, addedOnBehalf As Boolean
        Dim Cultures As System.Globalization.CultureInfo = Nothing
        ' Cultures is always en-US here, so every TryParseDate call below reads dates with US
        ' rules, whatever the user's culture.
        If Cultures Is Nothing Then Cultures = New System.Globalization.CultureInfo("en-US")

        Dim ErrorValue As Integer, ErrorCode As Integer
        Dim FolderDetails As ItemPathDetailsBase
        Dim strLastModified As String
        Dim oAppointmentItem As WMAppointmentItem
        Dim oAppointment As New WMAppointment()
        oAppointmentItem = New WMAppointmentItem()
        Dim StartTime As Date
        Dim oMailMessage As CylaTia.Messages.MailMessage
        Dim oStoreItem As StoreItem
        Dim oStoreUtilities As New StoreUtilities()
        Dim vCalendarProps As WebRequest.VCalendarProps
        Dim Result As Boolean
        Dim organizerMailboxAddress As String, sTo As String, Attendees As String, sCC As String, sBCC As String, strNotifyAttendees As String
        Dim Description As String = ""
        Dim strSendEmail As String, strFROM As String, MysqlDate As String

        ' The key used for the access check comes from ResourceID, or from URI when ResourceID is
        ' missing or empty; it is also the default folder name handed to GetFolder.
        Dim ResourceID As String = MyValue("ResourceID", Nothing, SessionValidation.ArgumentShape.Any)
        If String.IsNullOrEmpty(ResourceID) Then ResourceID = MyValue("URI", Nothing, SessionValidation.ArgumentShape.Any)

        ' FolderDetails names the mailbox that owns the target calendar; its Mailbox is compared
        ' with the selected user's mailbox below to detect on-behalf edits.
        FolderDetails = GetFolder(CStr(MyValue("Folder", ResourceID, SessionValidation.ArgumentShape.mailboxName)), SelectedUser.Mailbox, SelectedUser.Postoffice, "\Calendar")
        ' Without the F right the request stops here and writes a complete result element with
        ' RETURNVALUE 0 and a localized access-denied text, so nothing in the store is read or
        ' written.
        If Not oSecurity.HasAccess(ResourceID, "F") Then
            Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any)), "RESULT", ""))
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]", True)) & "</ERROR_DESCRIPTION>")
            Response.Write("</BASEELEMENT>")
            Return 0
        End If

        ' The user's time zone is used only for all-day series in the occurrence branch; when it
        ' is Nothing, that shift is skipped.
        Dim timeZone As InteropTimeZoneInfo = AppointmentItems.GetUserTimeZone(SelectedUser.Postoffice, SelectedUser.Mailbox)

        ' Set the properties for insert and update here.
        vCalendarProps = New WebRequest.VCalendarProps()

        MysqlDate = ""
        ErrorValue = 0

        Attendees = MyValue("Attendees", Nothing, SessionValidation.ArgumentShape.Any) ' Tokenize all the attendees and resolve the email addresses.

        vCalendarProps.sAttendees = GetEmailAddressArrayFromEmailAddressList(Attendees)
        vCalendarProps.sOptionalAttendees = MyValue("OptionalAttendees", Nothing, SessionValidation.ArgumentShape.Any)

        vCalendarProps.ItemID = ItemID
        vCalendarProps.UID = MyValue("AppointmentUID", Nothing, SessionValidation.ArgumentShape.Identifier)

        vCalendarProps.StartTime = MyValue("StartTime", Nothing, SessionValidation.ArgumentShape.Any)
        vCalendarProps.EndTime = MyValue("FinishTime", Nothing, SessionValidation.ArgumentShape.Any)

        vCalendarProps.Location = MyValue("Location", Nothing, SessionValidation.ArgumentShape.Any)
        vCalendarProps.ReminderSet = MyValue("ReminderSet", Nothing, SessionValidation.ArgumentShape.Any)
        vCalendarProps.sReminderMinutesBeforeStart = MyValue("ReminderMinutesBeforeStart", Nothing, SessionValidation.ArgumentShape.Any)

        vCalendarProps.sCDOImportance = MyValue("Importance", Nothing, SessionValidation.ArgumentShape.Any)
        vCalendarProps.sSensitivity = MyValue("Sensitivity", Nothing, SessionValidation.ArgumentShape.Any)
        vCalendarProps.sCDOAllDayEvent = MyValue("AllDayEvent", Nothing, SessionValidation.ArgumentShape.Any)
        vCalendarProps.sCDOBusyStatus = MyValue("BusyStatus", Nothing, SessionValidation.ArgumentShape.Any)

        vCalendarProps.SenderDisplayName = MyValue("SenderDisplayName", Nothing, SessionValidation.ArgumentShape.Any)
        vCalendarProps.Summary = MyValue("Description", Nothing, SessionValidation.ArgumentShape.Any)
        vCalendarProps.Description = MyValue("Notes", Nothing, SessionValidation.ArgumentShape.Any)

        ' SendEmail and NotifyAttendees are kept as raw strings; later they decide whether the
        ' meeting class is set and whether mail goes out.
        strSendEmail = MyValue("SendEmail", Nothing, SessionValidation.ArgumentShape.Any)
        strNotifyAttendees = MyValue("NotifyAttendees", Nothing, SessionValidation.ArgumentShape.Any)

        strFROM = MyValue("From", Nothing, SessionValidation.ArgumentShape.Any)
        vCalendarProps.OrganizerEMail = ""

        ' A missing From value falls back to the default sender, and that sender also stands in
        ' for a missing display name.
        If strFROM Is Nothing Then strFROM = GetDefaultSender(0, "", "")
        If vCalendarProps.SenderDisplayName Is Nothing Then vCalendarProps.SenderDisplayName = strFROM

        vCalendarProps.GMTOffset = 0
        ' A posted offset is negated before use, so 300 becomes -300; when the field is missing or
        ' empty (VB treats Nothing as equal to "") the session's offset is used unchanged.
        If MyValue("offset", Nothing, SessionValidation.ArgumentShape.Any) = "" Then
            vCalendarProps.GMTOffset = Session("offset")
        Else
            vCalendarProps.GMTOffset = MyValue("offset", Nothing, SessionValidation.ArgumentShape.Any) * -1
        End If

        ' This converted start is the one later passed to SendAppointmentRequest; the occurrence
        ' branch parses the raw start string again on its own.
        StartTime = GetGMTDateFromString(vCalendarProps.StartTime, 0, True)
        vCalendarProps.sLastModified = "0"

        oStoreItem = New StoreItem
        strLastModified = "0"
        organizerMailboxAddress = ""

        ' Check if the item is being set on behalf of the mailbox owner.
        addedOnBehalf = Not (FolderDetails.Mailbox.ToLowerInvariant() = SelectedUser.Mailbox.ToLowerInvariant())

        ' An edit is on behalf of another user when the folder's mailbox differs from the selected
        ' user's mailbox, ignoring case; the organizer is then that mailbox's default sender, or
        ' the From address when none is found.
        If addedOnBehalf Then

            vCalendarProps.OrganizerEMail = GetDefaultSender(0, SelectedUser.Postoffice, FolderDetails.Mailbox)

            If String.IsNullOrEmpty(vCalendarProps.OrganizerEMail) Then
                vCalendarProps.OrganizerEMail = strFROM
            End If

        Else
            vCalendarProps.OrganizerEMail = strFROM
        End If

        ' The item is looked up in the mailbox and folder passed by the caller, not in
        ' FolderDetails.
        oStoreItem.Folder = Folder
        oStoreItem.Postoffice = Postoffice
        oStoreItem.Mailbox = Mailbox
        oStoreItem.MessageClass = 2

        ' A nonzero OpenFolder result is treated as an open folder; on zero the whole edit block
        ' is skipped, ErrorCode stays 0 and the function returns 0.
        ErrorCode = oStoreItem.OpenFolder(1)

        If ErrorCode <> 0 Then

            Try
                ' An exception from SelectItem is only logged and leaves ErrorCode at the
                ' OpenFolder result; only a value of 1 is taken to mean the item was found.
                ErrorCode = oStoreItem.SelectItem(ItemID)
            Catch ex As Exception
                LogException(ex, "CylaTia", "")
            End Try

            If ErrorCode = 1 Then

                ' Update the item here.
                Select Case Action

                    ' An occurrence edit changes only the instance identified by Occurrence, and
                    ' the rest of the series in the stored vCalendar text is kept.
                    Case "occurrence"

                        ' Edit a single occurrence of a set of recurring appointments.
                        Dim instance As New AppointmentItem.AppointmentItemInstanceProps
                        ' recurrence_on_allDay is the stored series flag and decides how the
                        ' original start is shifted below; instance.AllDayEvent comes from the
                        ' posted field and counts "1" or "TRUE" in any casing as true.
                        Dim recurrence_on_allDay As Boolean = CType(oStoreItem.GetProperty(ItemID, "PR_BNP_AllDayEvent"), Boolean)

                        instance.AllDayEvent = (Not String.IsNullOrEmpty(vCalendarProps.sCDOAllDayEvent) AndAlso vCalendarProps.sCDOAllDayEvent = "1") Or (UCase(vCalendarProps.sCDOAllDayEvent) = "TRUE")

                        ' set the original date
                        If TryParseDate(instance.OriginalStartDate, Occurrence, Cultures) Then

                            ' A trailing Z marks the occurrence key as UTC; any other string that
                            ' parses is taken as local time.
                            If Occurrence.EndsWith("Z") Then
                                instance.OriginalStartDate = DateTime.SpecifyKind(instance.OriginalStartDate, DateTimeKind.Utc)
                            Else
                                instance.OriginalStartDate = DateTime.SpecifyKind(instance.OriginalStartDate, DateTimeKind.Local)
                            End If

                        Else
                            ' Calculate the offset for all day events (if recurrence on all day, use the time zone rules, else use time).
                            Dim sign As Integer = 0

                            ' When the generic parse fails, the string is read as ISO with an
                            ' offset; the return value is ignored, and sign receives the offset in
                            ' minutes, for example 120 for a +02:00 suffix.
                            FormatISODateString(Occurrence, instance.OriginalStartDate, sign)
                            ' For a series that is not all-day, a nonzero sign is subtracted to
                            ' give UTC, so 10:00 with +02:00 becomes 08:00 UTC; with sign 0 the
                            ' date keeps the kind that FormatISODateString gave it.
                            If recurrence_on_allDay Then

                                If Not timeZone Is Nothing Then

                                    Dim CurrentOffset As Integer

                                    ' use the UTC as the standard offset
                                    CurrentOffset = timeZone.GetUtcOffset(instance.OriginalStartDate, DateTimeKind.Utc).TotalMinutes
                                    ' For an all-day series the shift comes from the user's time
                                    ' zone rule at that date, not from the string: with a rule of
                                    ' +60 minutes, 00:00 becomes 23:00 of the previous day and is
                                    ' marked Local.
                                    instance.OriginalStartDate = DateTime.SpecifyKind(instance.OriginalStartDate.AddMinutes(-1 * CurrentOffset), DateTimeKind.Local)

                                End If

                            ElseIf sign <> 0 Then
                                ' all other events are converted to UTC
                                instance.OriginalStartDate = DateTime.SpecifyKind(instance.OriginalStartDate.AddMinutes(-1 * sign), DateTimeKind.Utc)
                            End If
                        End If

                        ' The start is read again here and becomes the instance's new start; if it
                        ' cannot be parsed the occurrence keeps its original start, and if it is
                        ' empty no start is assigned here.
                        vCalendarProps.StartTime = MyValue("StartTime", Nothing, SessionValidation.ArgumentShape.Any) 'ISO Format
                        If Not String.IsNullOrEmpty(vCalendarProps.StartTime) Then
                            If Not TryParseDate(instance.AppointmentStartDate, vCalendarProps.StartTime, Cultures) Then
                                instance.AppointmentStartDate = instance.OriginalStartDate
                            End If
                        End If

                        ' An end that cannot be parsed gives a 30-minute meeting; a missing end
                        ' keeps the series' stored duration, so moving a 45-minute occurrence
                        ' keeps it 45 minutes long.
                        If Not String.IsNullOrEmpty(vCalendarProps.EndTime) Then

                            If Not TryParseDate(instance.AppointmentEndDate, vCalendarProps.EndTime, Cultures) Then
                                instance.AppointmentEndDate = instance.AppointmentStartDate.AddMinutes(30)
                            End If

                        Else
                            Dim duration_minutes As Integer = GetAppointmentDuration(oStoreItem, ItemID)
                            instance.AppointmentEndDate = instance.AppointmentStartDate.AddMinutes(duration_minutes)
                        End If

                        instance.Location = vCalendarProps.Location
                        instance.Subject = vCalendarProps.Summary
                        instance.Body = vCalendarProps.Description

                        instance.ReminderMinutesBeforeStart = vCalendarProps.sReminderMinutesBeforeStart
                        instance.ReminderSet = vCalendarProps.ReminderSet

                        ' The occurrence change is applied to the stored vCalendar text, and
                        ' ResourceBody is written back to the same property. The modified date is
                        ' set to now in UTC, so the value read after Save reflects this edit.
                        Dim ResourceBody As String = oStoreItem.GetProperty(ItemID, "PR_BNP_vCalendar")
                        AppointmentItem.UpdateOccurrence(ResourceBody, instance, 0, recurrence_on_allDay, timeZone, True)

                        oStoreItem.SetProperty(ItemID, "PR_BNP_vCalendar", ResourceBody, -1)
                        oStoreItem.SetProperty(ItemID, "ME_ITEM_MODIFIEDDATE", DateTime.UtcNow, -1)

                    ' Any other Action value edits the appointment as a whole through the
                    ' props-based SaveMessage overload.
                    Case Else
                        ' Edit Single Appointment.
                        Dim dtStartTime As DateTime = oStoreItem.GetProperty(ItemID, "PR_START_DATE")

                        Dim duration_minutes As Integer = GetAppointmentDuration(oStoreItem, ItemID)

                        'update the start time here
                        dtStartTime = ApplyTimeZoneOffsetToDate(dtStartTime, "", CInt(GMT_Offset))
                        MysqlDate = dtStartTime.ToString("yyyy-MM-dd")

                        ' The organizer address is read only in this branch; after an occurrence
                        ' edit it stays empty and is still passed to the MailboxHasAddress checks
                        ' that gate attendee updates and mail.
                        organizerMailboxAddress = oStoreItem.GetProperty(ItemID, "PR_SENT_REPRESENTING_EMAIL_ADDRESS")
                        ' Posted attendees take precedence; when none were posted, the stored
                        ' attendee list is used, so the attendee loop and the mail step still
                        ' reach them.
                        If String.IsNullOrEmpty(vCalendarProps.sAttendees) Then vCalendarProps.sAttendees = oStoreItem.GetProperty(ItemID, "PR_ATTENDEES")

                        'set the uid of the event, the item id may change
                        oStoreItem.SetProperty(ItemID, "ME_ITEM_ID", ItemID, -1)

                        ' A SendEmail value of 1 turns the item into a meeting class before it is
                        ' saved.
                        If strSendEmail = "1" Then
                            oStoreItem.SetProperty(ItemID, "PR_CLASS", "APPOINTMENT.MEETING", -1)
                        End If

                        ' A missing all-day value falls back to the stored one. GMTOffset is
                        ' replaced with the page's GMT_Offset here, overriding the value taken
                        ' from the request above.
                        If (vCalendarProps.sCDOAllDayEvent Is Nothing) Then vCalendarProps.sCDOAllDayEvent = oStoreItem.GetProperty(ItemID, "PR_BNP_AllDayEvent")
                        vCalendarProps.ItemID = ItemID
                        vCalendarProps.GMTOffset = GMT_Offset
                        SaveMessage(oStoreItem, vCalendarProps, True)

                End Select

                ' Save the appointment
                ErrorCode = oStoreItem.Save(1)

                ' Only a Save result of 1 counts as success: the function result becomes 1 and the
                ' stored modified date is captured for the response; any other result leaves the
                ' function result at 0 and ErrorCode holding the Save code.
                If ErrorCode = 1 Then
                    strLastModified = oStoreItem.GetProperty(ItemID, "ME_ITEM_MODIFIEDDATE")
                    AddOrUpdate = 1
                End If
            Else
                ' The original appointment is missing.
                ErrorValue = 404
                ' A missing item reports 404 in ERROR_VALUE, while ErrorCode keeps the SelectItem
                ' result.
                AddOrUpdate = 0
            End If

            ' The folder is closed on both outcomes before the store item is reused for other
            ' mailboxes.
            oStoreItem.CloseFolder()
        End If

        Dim dtEndTime As Date
        Dim ParsedStartDate As Date = Nothing

        ' Attendee copies are updated only after a successful save, when creation is allowed and
        ' the logged-in account owns the organizer address.
        If ErrorCode = 1 And boolAllowCreation = True AndAlso CylaTia.Administration.Mailbox.MailboxHasAddress(CStr(Session("AUTH_ACCOUNT")), CStr(Session("AUTH_USERNAME")), organizerMailboxAddress) Then

            ' Add the appointment to all the specified attendees
            Dim iCount As Integer, AttendeeMailbox As String
            Dim sFailRecipient As String
            Dim AttendeeList() As String

            ' The list is split on semicolons; an empty or missing list yields one empty entry,
            ' which the length check below skips.
            AttendeeList = Split(vCalendarProps.sAttendees, ";")

            'open each attendee's calendar and update the appointment if it exists
            Try

                ' One Try covers the whole loop, so an exception for one attendee stops the
                ' updates for all later attendees and is only logged.
                For iCount = 0 To UBound(AttendeeList)

                    AttendeeMailbox = CleanEmail(Trim(AttendeeList(iCount)))

                    If AttendeeMailbox.Length > 0 Then

                        sFailRecipient = ""

                        ' Each attendee is looked up in the Calendar folder of a mailbox on the
                        ' selected user's post office; only existing copies with the same ItemID
                        ' are updated, and none are created.
                        oStoreItem.Folder = "Calendar"
                        oStoreItem.Postoffice = SelectedUser.Postoffice
                        oStoreItem.Mailbox = AttendeeMailbox
                        oStoreItem.MessageClass = 2

                        If (oStoreItem.OpenFolder(1) <> 0) Then

                            ' Verify that the item exists
                            If oStoreItem.SelectItem(ItemID) = 1 Then
                                oStoreItem.SetProperty(ItemID, "ME_ITEM_ID", ItemID, -1)
                                SaveMessage(oStoreItem, SelectedUser.Postoffice, AttendeeMailbox, _
                                    vCalendarProps.ItemID, vCalendarProps.Summary, vCalendarProps.Location, vCalendarProps.sAttendees, _
                                    vCalendarProps.sOptionalAttendees, vCalendarProps.StartTime, vCalendarProps.EndTime, _
                                    Nothing, vCalendarProps.sCDOAllDayEvent, Nothing, Nothing, Nothing, Nothing, sFailRecipient, _
                                    vCalendarProps.SenderDisplayName, vCalendarProps.OrganizerEMail, vCalendarProps.GMTOffset, vCalendarProps.UID, strFROM)

                            End If
                            oStoreItem.CloseFolder()

                        End If
                    End If
                Next

            Catch ex As Exception
                LogException(ex, "CylaTia", "")
            End Try

        End If

        bEmailSent = False ' True if attendees are to be notified

        ' When NotifyAttendees is missing or empty, a SendEmail value of 1 decides; once
        ' NotifyAttendees is given, only 1 enables mail, so a NotifyAttendees value of 0
        ' suppresses mail even when SendEmail is 1.
        If strNotifyAttendees = Nothing Then
            If strSendEmail = "1" Then
                bEmailSent = True
            End If
        ElseIf strNotifyAttendees = "1" Then
            bEmailSent = True
        End If

        ' The message object signs in as the selected user with the page's password and is used
        ' here only to resolve addresses.
        oMailMessage = New CylaTia.Messages.MailMessage
        oMailMessage.Postoffice = SelectedUser.Postoffice
        oMailMessage.UserName = SelectedUser.Mailbox
        oMailMessage.Password = gPassword

        'resolve the internal addresses
        sTo = vCalendarProps.sAttendees : sCC = "" : sBCC = ""
        ' The attendee list is resolved against internal addresses; when mail is requested and
        ' resolution fails, sBCC is reported later as UNRESOLVED.
        Result = oMailMessage.ResolveAddressList(sTo, sCC, sBCC, True, 1, True)

        ' Only send mail if the selected user is the sender
        If bEmailSent AndAlso CylaTia.Administration.Mailbox.MailboxHasAddress(CStr(Session("AUTH_ACCOUNT")), CStr(Session("AUTH_USERNAME")), organizerMailboxAddress) Then

            ' Mail is sent from the selected user's own calendar copy, which must exist in that
            ' user's Calendar folder.
            oStoreItem.Folder = "Calendar"
            oStoreItem.Postoffice = SelectedUser.Postoffice
            oStoreItem.Mailbox = SelectedUser.Mailbox
            oStoreItem.MessageClass = 2

            If (oStoreItem.OpenFolder(1) <> 0) Then

                If oStoreItem.SelectItem(ItemID) = 1 Then

                    dtEndTime = DateTime.MinValue
                    ' End times that contain a dash are read as ISO text and others as compact
                    ' vCalendar dates; an empty end is passed as DateTime.MinValue.
                    If Not String.IsNullOrEmpty(vCalendarProps.EndTime) Then
                        If vCalendarProps.EndTime.Contains("-") Then
                            dtEndTime = GetGMTDateFromString(vCalendarProps.EndTime, 0, True)
                        Else
                            dtEndTime = VCalDateToVBDate(vCalendarProps.EndTime)
                        End If
                    End If
                    ' ErrorValue is overwritten with the result of the PUBLISH request, so in this
                    ' case ERROR_VALUE reports the mail outcome.
                    ErrorValue = CInt(SendAppointmentRequest("PUBLISH", vCalendarProps.ItemID, vCalendarProps.sAttendees, strFROM, StartTime, dtEndTime, vCalendarProps.bAllDayEvent, vCalendarProps.Summary, vCalendarProps.Location, vCalendarProps.Description, GMT_Offset, vCalendarProps.ReminderSet, vCalendarProps.sReminderMinutesBeforeStart, "Appointment", vCalendarProps.OrganizerEMail, oStoreItem))

                End If

                oStoreItem.CloseFolder()
            End If

        End If

        ' From here on the response element is always written, whatever happened above.
        Response.Write(WebRequest.BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any)), "RESULT", ""))

        ' Client notification and the extra result fields are written only when ErrorCode is 1,
        ' that is, when the save succeeded.
        If ErrorCode = 1 Then

            Dim msg As String, oNotify As CylaTia.Connections.Notify
            Dim MessageBuffer As String, SendResult As Integer

            msg = "MOD"
            oNotify = New CylaTia.Connections.Notify()
            ' A MOD message naming the edited item is built for every connected client of the
            ' selected mailbox.
            MessageBuffer = oNotify.BuildGenericResponseHeader(msg, _
                "MSG", _
                SelectedUser.Postoffice, SelectedUser.Mailbox, _
                "Calendar", _
                "", _
                oNotify.FormatDelimitedMessageList(ItemID, ","))

            ' notify of the change
            SendResult = oNotify.SendToAllClients(SelectedUser.Postoffice, SelectedUser.Mailbox, RelativeFolderPath, "WEBMAIL", _
                                     MessageBuffer, MessageBuffer.Length)

            Response.Write("<MODIFIEDDATE>" & strLastModified & "</MODIFIEDDATE>" & vbCrLf)
            Response.Write("<UID>" & ItemID & "</UID>" & vbCrLf)

            ' STARTDATE is the posted start as yyyy-MM-dd, or the server's current date when the
            ' start cannot be parsed.
            If TryParseDate(ParsedStartDate, vCalendarProps.StartTime, Cultures) Then
                Description = ParsedStartDate.ToString("yyyy-MM-dd")
            Else
                Description = Now.ToString("yyyy-MM-dd")
            End If

            Response.Write("<STARTDATE>" & Description & "</STARTDATE>" & vbCrLf)

            If (bEmailSent And Not Result) Then Response.Write("<UNRESOLVED>" & WebRequest.CDATA(sBCC) & "</UNRESOLVED>" & vbCrLf)

        End If

        ' RETURNVALUE carries ErrorCode, not the function result: 1 on success, otherwise the
        ' SelectItem or Save code, or 0 when the folder did not open.
        Response.Write("<RETURNVALUE>" & ErrorCode & "</RETURNVALUE>")
        Response.Write("<ERROR_VALUE>" & ErrorValue & "</ERROR_VALUE>")
        Response.Write("</BASEELEMENT>")

    End Function

    ''' <summary>
    ''' Converts an ISO Date with a Time Zone offset to a date.
    ''' </summary>
    ''' <param name="isoDateString">The ISO date formatted as yyyy-MM-ddTHH:mm:ss+|-hh:mm</param>
    ''' <remarks></remarks>
    ''' <returns>Returns true if the parsing is successful, false otherwise.</returns>
    Private Function FormatISODateString(ByVal isoDateString As String, ByRef ISODate As DateTime, ByRef timeOffset As Integer) As Boolean

        ' Convert to a date and offset

        Dim Cultures As New System.Globalization.CultureInfo("en-US")
        ' When the string is 19 characters or shorter, no parse is attempted and the function
        ' returns False with ISODate and timeOffset left unchanged, so a bare date-time with no
        ' suffix is rejected.
        FormatISODateString = False

        Dim dateString As String
        dateString = ""
        Dim remainingOffsetString As String
        remainingOffsetString = ""

        Dim TryParseExactSuccess As Boolean
        TryParseExactSuccess = False

        ' A plus sign in a form-encoded value arrives as a space, so spaces are turned back into
        ' "+" before the offset is split off.
        isoDateString = isoDateString.Replace(" ", "+")

        If isoDateString.Length > "yyyy-MM-ddTHH:mm:ss".Length Then
            ' Try to get the date
            dateString = isoDateString.Substring(0, "yyyy-MM-ddTHH:mm:ss".Length)
            ' The first 19 characters are parsed exactly as the date-time; the rest, such as "Z"
            ' or "+02:00", is kept as the offset text.
            TryParseExactSuccess = DateTime.TryParseExact(dateString, "yyyy-MM-ddTHH:mm:ss", Cultures, System.Globalization.DateTimeStyles.None, ISODate)
            remainingOffsetString = isoDateString.Substring("yyyy-MM-ddTHH:mm:ss".Length)
        End If

        If TryParseExactSuccess Then
            timeOffset = 0
            ' A Z suffix marks UTC with offset 0; any other suffix gives a Local date, and its
            ' offset is returned separately in minutes.
            If isoDateString.EndsWith("Z") Then

                ISODate = DateTime.SpecifyKind(ISODate, DateTimeKind.Utc)

            Else

                ISODate = DateTime.SpecifyKind(ISODate, DateTimeKind.Local)

                Try
                    Dim offsetElements As String()

                    ' The text after the sign is split on ":" into hours and minutes: "-05:30"
                    ' gives 5*60+30 = 330, which is negated to -330, and "+02:00" gives 120.
                    offsetElements = remainingOffsetString.Substring(1).Split(New String() {":"}, StringSplitOptions.None)
                    timeOffset += 60 * CInt(offsetElements(0))
                    timeOffset += CInt(offsetElements(1))

                    ' A suffix that starts with neither + nor - yields offset 0, and any parse
                    ' failure, such as a missing minutes part, is caught and also gives 0.
                    If remainingOffsetString.StartsWith("-") Then
                        timeOffset = timeOffset * -1
                    ElseIf remainingOffsetString.StartsWith("+") Then
                        ' leave offset as is.
                    Else
                        ' no offset
                        timeOffset = 0
                    End If

                Catch ex As Exception
                    timeOffset = 0
                End Try

            End If

        End If

        ' The result depends only on the date part, so a bad offset still returns True with an
        ' offset of 0.
        Return TryParseExactSuccess
    End Function

End Class
End Namespace
