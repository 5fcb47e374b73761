Imports CylaTia.Administration
Imports CylaTia.Messages
Imports System.Data.SqlClient
Imports ARPDev.modStrings
Imports System.Web.UI.Page
Imports CylaTia.Diagnostics
Imports System.Xml
Imports MAPI
Imports CylaTia.Clients.Web
Imports System.Net.Mail

Imports HtmlAgilityPack
Imports System.Security.Permissions

Imports MEActivate = CylaTia.Administration.MEActivate
Imports PriraTo.RegistryAccess
Imports System.Web.UI.WebControls
Imports CylaTia.Enterprise
Imports CylaTia.Enterprise.AntiSpam
Imports CylaTia.Messages.VanillaFilter
Imports System.Runtime.InteropServices
Imports CylaTia.Administration.ExchangeNameSpace
Imports CylaTia.Clients.WebMail.Mondo.Modules
Imports System.Diagnostics.CodeAnalysis
Imports System.Web.UI
Imports CylaTia.Appointments
Imports CylaTia.Clients.WebMail.Mondo.CalendarPreferences
Imports System.Threading
Imports System.Globalization
Imports System.Web
Imports CylaTia.Library.Helper
Imports Newtonsoft.Json
Imports CylaTia.Clients.WebMail.Mondo.JsonCalendar
Imports CylaTia.Administration.ExchangeOutlookAdmin
Imports System.Web.Script.Serialization
Imports CylaTia.Clients.WebMail.Mondo.JsonFolder
Imports System.Linq.Expressions
Imports CylaTia.Appointments.ICalendarWrapper

Imports CylaTia.Appointments.AppointmentItem
Imports Newtonsoft.Json.Linq
Imports System.Security.AccessControl
Imports Gma.QrCodeNet.Encoding
Imports CylaTia.CompanySearch
Imports CylaTia.Clients.WebMail.Mondo.UserProfile
Imports CylaTia.Enterprise.VanillaFilters.VanillaFilterItems
Imports System.Xml.Serialization
Imports System.Web.Security.AntiXss

Namespace Mondo
    Partial Public Class Request
        Inherits System.Web.UI.Page

        ''' <summary>
        ''' Writes the RESULT XML for one calendar item to the response and returns 1 when the item
        ''' was found, or 0 when the folder could not be opened or the item is missing; in the 0
        ''' case nothing at all is written, so the caller must produce any error output. With Scope
        ''' "occurrence", start, end and details are rebuilt for the single instance named by
        ''' instancedate. Otherwise the recurrence data is printed from the master item.
        ''' </summary>
        Private Function Appointment(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Folder As String, ByVal itemID As String, Optional ByVal strCulture As String = "", Optional ByVal Scope As String = "", Optional ByVal instancedate As String = "", Optional ByVal TimeZone As InteropTimeZoneInfo = Nothing) As Integer
            Dim s As StoreItem = New StoreItem
            Dim wmAppointment As WMAppointmentItem = New WMAppointmentItem
            Dim LCID As Long
            Dim iResult As Integer
            Dim strStartOfWeek As String = ""
            Dim objCultureInfo As CultureInfo
            Dim instanceDateParsedFromString As Date

            ' Falls back to the culture derived from gLanguage when the caller passes none.
            If String.IsNullOrEmpty(strCulture) Then
                strCulture = ConvertLanguageToCulture(gLanguage)
            End If


            s.Postoffice = Postoffice
            s.Mailbox = Mailbox
            s.Folder = Folder
            ' MessageClass 2 is also set by AttendeesDetails, which opens the "Calendar" folder.
            s.MessageClass = 2

            objCultureInfo = Nothing

            If objCultureInfo Is Nothing Then
                objCultureInfo = New CultureInfo("en-US")
            End If

            ' Any nonzero result from OpenFolder counts as success; SelectItem must then return
            ' exactly 1 for the item to be treated as present.
            LCID = s.OpenFolder(1)

            If Not LCID = 0 Then
                LCID = s.SelectItem(itemID)
                If LCID = 1 Then
                    ' If the item exists
                    Dim itemType As Long

                    Dim ai As CylaTia.Appointments.AppointmentItem.AppointmentItemProps = New CylaTia.Appointments.AppointmentItem.AppointmentItemProps
                    Dim ClassName As String

                    ai.ID = itemID
                    ' The raw stored start is read first so that the offset for the time zone can
                    ' be taken at the appointment's own date, which picks up daylight saving.
                    ai.AppointmentStartDate = s.GetProperty("", "PR_START_DATE")

                    ' Timezones; we expect client and OFFSET values should have been aligned in parent call.
                    If (Not TimeZone Is Nothing) Then
                        ' The sign is flipped so that GMT_Offset holds minutes west of UTC: a zone
                        ' at UTC+2 gives an offset of 120 and a GMT_Offset of -120.
                        GMT_Offset = (-1) * TimeZone.GetUtcOffset(ai.AppointmentStartDate, DateTimeKind.Utc).TotalMinutes
                    Else
                        If MyValue("offset", Nothing, SessionValidation.ArgumentShape.Any) = "" Then
                            ' With no offset in the request, the session value is used as it
                            ' stands; a request value is negated instead, so a request offset of
                            ' 60 becomes -60.
                            GMT_Offset = CLng(Session("offset"))
                        Else
                            GMT_Offset = CLng(MyValue("offset", Nothing, SessionValidation.ArgumentShape.Any) * -1)
                        End If
                    End If


                    ' GMT_Offset and TimeZone are passed together so the item's properties are
                    ' loaded already shifted into the client's time.
                    AppointmentItems.GetAppointmentItemProps(ai, s, GMT_Offset, TimeZone)

                    Dim strCmd As String = CType(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any), String)
                    Dim targetInstance As String = CType(MyValue("TargetInstance", Nothing, SessionValidation.ArgumentShape.Any), String)

                    ' Opens the result element. Cmd is echoed as METHOD and the item id as ITEMID,
                    ' both attribute-encoded; targetinstance is added only when the request
                    ' supplies TargetInstance. Every element written below sits inside it until
                    ' the closing tag near the end.
                    Response.Write(String.Concat(String.Concat(String.Concat(String.Concat("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""", HttpUtility.HtmlAttributeEncode(strCmd)), """ ITEMID="""), HttpUtility.HtmlAttributeEncode(itemID)), """") & IIf(String.IsNullOrEmpty(targetInstance), "", " targetinstance=""" + HttpUtility.HtmlAttributeEncode(targetInstance) + """") & ">")

                    Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
                    Response.Write("<ID>" & WebRequest.CDATA(itemID) & "</ID>")

                    Dim lMeetingAttendeeCount As Integer

                    If Not String.IsNullOrEmpty(Scope) Then
                        If Scope.ToLowerInvariant = "occurrence" Then
                            Response.Write("<SCOPE>Occurrence</SCOPE>")
                            ' lMeetingAttendeeCount actually holds the master's duration in
                            ' minutes, taken before any occurrence override changes start or end.
                            ' For example, a 10:00–11:30 master gives 90, so an occurrence at
                            ' 14:00 later ends at 15:30.
                            lMeetingAttendeeCount = DateDiff(DateInterval.Minute, ai.AppointmentStartDate, ai.AppointmentEndDate)

                            ' Set/Restore instance date; GetAppointmentItemProps will likely introduce it if missing.
                            ai.InstanceDate = Nothing

                            ' The instance date is parsed with the en-US culture first;
                            ' ParseDateString is the fallback when that fails.
                            If Not TryParseDate(instanceDateParsedFromString, instancedate, objCultureInfo) Then
                                Dim offset As Integer = 0
                                If ParseDateString(instancedate, instanceDateParsedFromString, offset) Then
                                    If offset = 0 Then

                                    End If
                                End If
                            End If

                            ' Verify alldayevent is normalized as seen clientside
                            If ai.AllDayEvent Then
                                ' All-day occurrences are cut back to local midnight so that they
                                ' compare equal to the midnight original starts of modified
                                ' occurrences.
                                instanceDateParsedFromString = New DateTime(instanceDateParsedFromString.Year, instanceDateParsedFromString.Month, instanceDateParsedFromString.Day, 0, 0, 0, DateTimeKind.Local)
                            End If

                            ' Check modified occurrences for this specific item.
                            If Not ai.ModifiedOccurrences Is Nothing Then
                                ' Only the first modified occurrence whose original start matches
                                ' the requested instance is applied; Exit For stops the search.
                                For Each instance As AppointmentItem.AppointmentItemInstanceProps In ai.ModifiedOccurrences
                                    Dim _utcOffsetSigned As Integer = 0
                                    ' Timezones; we expect client and OFFSET values should have been aligned in parent call.
                                    If instance.OriginalStartDate.Kind = DateTimeKind.Utc Then
                                        If Not TimeZone Is Nothing Then
                                            ' UTC original starts are moved into client time. Here
                                            ' the sign is positive east of UTC, the reverse of
                                            ' GMT_Offset, so at UTC+2 a value of 08:00 UTC becomes
                                            ' 10:00.
                                            _utcOffsetSigned = TimeZone.GetUtcOffset(instance.OriginalStartDate, DateTimeKind.Utc).TotalMinutes
                                        Else
                                            ' Negating GMT_Offset undoes the sign flip made when
                                            ' it was set, which gives the same east-positive
                                            ' convention as the time zone branch.
                                            _utcOffsetSigned = GMT_Offset * (-1)
                                        End If
                                    End If

                                    Dim OriginalStart As Date
                                    If instance.OriginalStartDate.Kind = DateTimeKind.Utc Then
                                        OriginalStart = instance.OriginalStartDate.AddMinutes(_utcOffsetSigned)
                                    Else
                                        OriginalStart = instance.OriginalStartDate
                                    End If

                                    ' The match must be exact to the tick. DateTime.Compare
                                    ' ignores Kind, so the UTC-shifted value and the Local
                                    ' instance date are compared by clock value only.
                                    If DateTime.Compare(OriginalStart, instanceDateParsedFromString) = 0 Then
                                        ' Inject changes from the instance here
                                        If Not String.IsNullOrEmpty(instance.Subject) Then
                                            ai.Subject = instance.Subject
                                        End If

                                        ' Setting InstanceDate here marks that a match was found,
                                        ' which stops the default handling below from running.
                                        ai.InstanceDate = instanceDateParsedFromString

                                        If instance.HasAppointmentStartDate Then ' as opposed to defaulted value
                                            ai.AppointmentStartDate = instance.AppointmentStartDate
                                        Else
                                            ' With no start stored on the occurrence, the
                                            ' requested instance date is used. It is also written
                                            ' back into the instance so the time zone shift
                                            ' further down sees a value.
                                            ai.AppointmentStartDate = instanceDateParsedFromString
                                            instance.AppointmentStartDate = instanceDateParsedFromString
                                        End If

                                        If instance.HasAppointmentEndDate Then
                                            ai.AppointmentEndDate = instance.AppointmentEndDate
                                        Else
                                            ' With no end stored, the end is rebuilt from the
                                            ' master duration. Writing it back keeps the
                                            ' instance's start and end consistent for the shift
                                            ' below.
                                            ai.AppointmentEndDate = instanceDateParsedFromString.AddMinutes(lMeetingAttendeeCount)
                                            instance.AppointmentEndDate = ai.AppointmentEndDate
                                        End If

                                        If Not String.IsNullOrEmpty(instance.Location) Then
                                            ai.Location = instance.Location
                                        End If

                                        If Not String.IsNullOrEmpty(instance.Body) Then
                                            ai.Body = instance.Body
                                        End If

                                        'Timezones; we expect client and OFFSET values should have been aligned in parent call.
                                        If (Not TimeZone Is Nothing) Then
                                            ' These lines replace the start and end set just above
                                            ' with the occurrence's own values plus the zone
                                            ' offset at each date, so defaulted values are shifted
                                            ' as well.
                                            ai.AppointmentStartDate = instance.AppointmentStartDate.AddMinutes(TimeZone.GetUtcOffset(instance.AppointmentStartDate, DateTimeKind.Utc).TotalMinutes)
                                            ai.AppointmentEndDate = instance.AppointmentEndDate.AddMinutes(TimeZone.GetUtcOffset(instance.AppointmentEndDate, DateTimeKind.Utc).TotalMinutes)
                                        Else
                                            ' All-day occurrences skip the GMT_Offset shift so
                                            ' they stay on midnight boundaries.
                                            If Not instance.AllDayEvent Then
                                                ai.AppointmentStartDate = instance.AppointmentStartDate.AddMinutes(GMT_Offset)
                                                ai.AppointmentEndDate = instance.AppointmentEndDate.AddMinutes(GMT_Offset)
                                            End If
                                        End If

                                        ai.AllDayEvent = instance.AllDayEvent

                                        ' The master's reminder is kept unless the occurrence
                                        ' itself sets one.
                                        If instance.ReminderSet Then
                                            ai.ReminderSet = True
                                            ai.ReminderMinutesBeforeStart = instance.ReminderMinutesBeforeStart
                                        End If

                                        Exit For
                                    End If
                                Next
                            End If

                            ' No matching modified occurrence: the instance keeps the master's
                            ' subject and details, and takes the requested date with the master's
                            ' duration.
                            If ai.InstanceDate = Nothing Then
                                ' If no modified occurences are found, don't assume by Subject, but by InstanceDate
                                ai.InstanceDate = instanceDateParsedFromString
                                ai.AppointmentEndDate = instanceDateParsedFromString.AddMinutes(lMeetingAttendeeCount)
                                ai.AppointmentStartDate = instanceDateParsedFromString
                                ai.AppointmentEndDate = ai.AppointmentEndDate
                            End If

                            ' The ORIGINALSTART, STARTTIME and FINISHTIME texts all use the
                            ' yyyy-MM-dd-HH-mm pattern with 24-hour hours, so a 2:05 PM time ends
                            ' in "-14-05".
                            Response.Write("<ORIGINALSTART>" & WebRequest.CDATA(ai.InstanceDate.ToString("yyyy-MM-dd-HH-mm", CultureInfo.CreateSpecificCulture(strStartOfWeek))) & "</ORIGINALSTART>")

                        Else
                            ' Return appointment data
                            PrintRecurrenceFromObject(ai, s, GMT_Offset)
                        End If
                    Else
                        ' Return appointment data
                        PrintRecurrenceFromObject(ai, s, GMT_Offset)
                    End If

                    ' Write to xml
                    Response.Write("<STARTTIME>" & WebRequest.CDATA(ai.AppointmentStartDate.ToString("yyyy-MM-dd-HH-mm", CultureInfo.CreateSpecificCulture(strStartOfWeek))) & "</STARTTIME>")
                    ' Stored all-day ends fall at the midnight after the last day. Subtracting one
                    ' day reports the event as ending on that last day itself.
                    If ai.AllDayEvent Then
                        ' Adjust the end-date to show that the event actually ends on the previous day
                        Dim AllDayEnd As Date
                        AllDayEnd = ai.AppointmentEndDate.AddDays(-1)
                        Response.Write("<FINISHTIME>" & WebRequest.CDATA(AllDayEnd.ToString("yyyy-MM-dd-HH-mm", CultureInfo.CreateSpecificCulture(strStartOfWeek))) & "</FINISHTIME>")
                    Else
                        Response.Write("<FINISHTIME>" & WebRequest.CDATA(ai.AppointmentEndDate.ToString("yyyy-MM-dd-HH-mm", CultureInfo.CreateSpecificCulture(strStartOfWeek))) & "</FINISHTIME>")
                    End If


                    Response.Write("<DESCRIPTION>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(ai.Subject)) & "</DESCRIPTION>")
                    Response.Write("<ATTENDEES>" & WebRequest.CDATA(CType(s.GetProperty(itemID, "PR_ATTENDEES"), String)) & "</ATTENDEES>")
                    Response.Write("<LOCATION>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(ai.Location)) & "</LOCATION>")
                    Response.Write("<STATUS>" & WebRequest.CDATA(("(Confirmed)")) & "</STATUS>")
                    ' The body loaded with the item props is used when present, with tags stripped
                    ' if it is HTML. Only when it is empty is the raw PR_BODY property read
                    ' instead.
                    If Not String.IsNullOrEmpty(ai.Body) Then
                        If ai.BodyIsHTML Then
                            ai.Body = StripTags(ai.Body, True)
                        End If
                    Else
                        ai.Body = CType(s.GetProperty(itemID, "PR_BODY"), String)
                    End If

                    Response.Write("<NOTES>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(ai.Body)) & "</NOTES>")
                    Response.Write("<ALLDAYEVENT>" & IIf(ai.AllDayEvent, "1", "0") & "</ALLDAYEVENT>")
                    Response.Write("<BUSYSTATUS>" & s.GetProperty(itemID, "PR_BNP_BusyStatus") & "</BUSYSTATUS>")
                    Response.Write("<IMPORTANCE>" & s.GetProperty(itemID, "PR_BNP_Importance") & "</IMPORTANCE>")
                    Response.Write("<SENSITIVITY>" & s.GetProperty(itemID, "PR_SENSITIVITY") & "</SENSITIVITY>")
                    Response.Write("<REMINDERSET>" & IIf(ai.ReminderSet, "1", "0") & "</REMINDERSET>")
                    Response.Write("<REMINDERMINUTESBEFORESTART>" & Math.Abs(ai.ReminderMinutesBeforeStart) & "</REMINDERMINUTESBEFORESTART>") ' ABS : M12 - reminder minutes before start is being saved as negative

                    ' Sender name and address are XML-escaped inline rather than wrapped with
                    ' CDATA like the other text fields.
                    Response.Write("<SENDERNAME>" & System.Security.SecurityElement.Escape(s.GetProperty(itemID, "PR_SENT_REPRESENTING_NAME")) & "</SENDERNAME>")

                    ' Sender/owner detection; code copied from calendar appointment detection routines.
                    Dim strAppointmentOrganizerEmail As String = s.GetProperty(itemID, "PR_SENT_REPRESENTING_EMAIL_ADDRESS")
                    Dim IsOrganiser As Long = 0
                    Response.Write("<SENDER_EMAIL_ADDRESS>" & System.Security.SecurityElement.Escape(strAppointmentOrganizerEmail) & "</SENDER_EMAIL_ADDRESS>")
                    ' The user counts as organiser when the organizer address belongs to the
                    ' authenticated account's mailbox. ISORGANISER is written as 1 or 0.
                    If CylaTia.Administration.Mailbox.MailboxHasAddress(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), strAppointmentOrganizerEmail) Then
                        IsOrganiser = 1
                    End If
                    Response.Write("<ISORGANISER>" & IsOrganiser & "</ISORGANISER>")
                    ClassName = CType(s.GetProperty(itemID, "PR_CLASS"), String)

                    ' The class comparison ignores case, and any class other than
                    ' APPOINTMENT.MEETING is reported as 0.
                    If ClassName.ToUpper = "APPOINTMENT.MEETING" Then
                        itemType = 1
                    Else
                        itemType = 0
                    End If
                    Response.Write("<ISMEETING>" & itemType & "</ISMEETING>")
                    ' Attendee details are written only when the request asks for them with
                    ' exactly "1". AttendeesDetails opens the store again by itself to do this.
                    If MyValue("ReturnAttendeesDetails", Nothing, SessionValidation.ArgumentShape.Any) = "1" Then
                        Response.Write("<ATTENDEESDETAILS>")
                        AttendeesDetails(itemID)
                        Response.Write("</ATTENDEESDETAILS>")
                    End If

                    ' Closes the element opened at the start; only the found-item path writes any
                    ' XML.
                    Response.Write("</BASEELEMENT>")
                Else
                    LCID = 0
                End If
                ' The folder is closed only when OpenFolder succeeded, whether or not the item was
                ' found.
                s.CloseFolder()
            End If

            s = Nothing

            ' The result is always 0 or 1, because any SelectItem result other than 1 is reset to
            ' 0 above.
            iResult = LCID

            Return iResult
        End Function
        ''' <summary>
        ''' Reads a message attachment as text and writes its calendar METHOD and appointment
        ''' properties inside a RESULT element. It returns 1 in every case; an empty attachment is
        ''' signalled only by RETURNVALUE 0.
        ''' </summary>
        Private Function Attachment(ByVal ItemID As String, ByVal RelativeFolderPath As String, ByVal FileName As String) As Integer
            Dim objAttachment As CylaTia.Messages.Message.Attachment = New CylaTia.Messages.Message.Attachment
            Dim AttachmentAsString As String

            ' The mailbox comes from SelectedUser rather than from parameters, so callers must
            ' have set SelectedUser before calling.
            objAttachment.Postoffice = SelectedUser.Postoffice
            objAttachment.UserName = SelectedUser.Mailbox

            objAttachment.MessageID = ItemID
            objAttachment.RelativeFolderPath = RelativeFolderPath
            objAttachment.AttachmentFileName = FileName

            ' The root path is overridden only when the session holds a non-empty value.
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                objAttachment.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If

            AttachmentAsString = objAttachment.GetAttachmentAsString()

            ' The header is written before the attachment is checked, so the closing tag at the
            ' end is needed on both paths.
            Response.Write(WebRequest.BaseElement.Header(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any), "RESULT", WebRequest.WriteAttribute("ITEMID", ItemID)))
            If Len(AttachmentAsString) > 0 Then
                Dim AppointmentItem As AppointmentItem = New AppointmentItem
                ' METHOD and ATTENDEE are read as single values from the vCalendar text of the
                ' attachment.
                Dim AttachmentMethod As String = GetVCALPropVal(AttachmentAsString, "METHOD", 0, 0)
                Dim Attendee As String = AppointmentItem.GetVCALPropVal(AttachmentAsString, "ATTENDEE", 0, 0)

                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
                Response.Write("<RELATIVEFOLDERPATH>" & WebRequest.CDATA(RelativeFolderPath) & "</RELATIVEFOLDERPATH>")
                Response.Write("<FILENAME>" & WebRequest.CDATA(FileName) & "</FILENAME>")

                Response.Write("<METHOD>" & WebRequest.CDATA(AttachmentMethod) & "</METHOD>")
                ' The attendee is included only for REPLY methods, compared without regard to
                ' case.
                If UCase(AttachmentMethod) = "REPLY" Then
                    Response.Write("<ATTENDEE>" & WebRequest.CDATA(Attendee) & "</ATTENDEE>")
                End If

                ' The appointment fields come as ready-made XML built with the page-level
                ' GMT_Offset; this method does not set that value, so it holds whatever earlier
                ' code left there.
                Response.Write(AppointmentItem.GetAppointmentPropsFromString(AttachmentAsString, GMT_Offset))
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            End If
            Response.Write("</BASEELEMENT>")


            Return 1
        End Function

        ''' <summary>
        ''' Writes ATTENDEE elements for a calendar item: first the organizer as OWNER, then each
        ''' valid mailto attendee from the stored vCalendar. It returns 0 only when the Calendar
        ''' folder cannot be opened. A missing item or an invalid organizer address writes nothing
        ''' and still returns 1.
        ''' </summary>
        Private Function AttendeesDetails(ByVal itemID As String) As Integer
            Dim LCID As Long
            Dim s As StoreItem = New StoreItem

            s.Postoffice = SelectedUser.Postoffice
            s.Mailbox = SelectedUser.Mailbox
            ' The Calendar folder of SelectedUser is always used, whatever folder or mailbox the
            ' calling Appointment was given.
            s.Folder = "Calendar"
            s.MessageClass = 2

            LCID = s.OpenFolder(1)

            If Not LCID = 0 Then
                LCID = s.SelectItem(itemID)
                If LCID = 1 Then
                    ' add the default recipient 
                    Dim vCal As String
                    Dim Email As String

                    vCal = s.GetProperty(itemID, "PR_BNP_vCalendar")
                    Email = s.GetProperty(itemID, "PR_SENT_REPRESENTING_EMAIL_ADDRESS")
                    Dim Name As String = s.GetProperty(itemID, "PR_SENT_REPRESENTING_NAME")

                    ' Attendees from the vCalendar are listed only when the organizer's address is
                    ' valid, so an item without a valid sender yields an empty list.
                    If CylaTia.Administration.modConfig.IsValidEmail(Email) Then
                        Response.Write("<ATTENDEE ID=""" & HttpUtility.HtmlAttributeEncode(Email) & """>")
                        Response.Write("<PARTSTAT>NONE</PARTSTAT>")
                        Response.Write("<ROLE>OWNER</ROLE>")
                        Response.Write("<RSVP>FALSE</RSVP>")
                        Response.Write("<CN>" & WebRequest.CDATA(Name) & "</CN>")
                        Response.Write("</ATTENDEE>")

                        If Len(vCal) > 0 Then

                            Dim AppointmentItem As AppointmentItem = New AppointmentItem

                            ' The result is treated as an array and walked from index 0 to UBound,
                            ' so each attendee line is handled in its stored order.
                            Dim Attendees = AppointmentItem.GetVCALPropVal(vCal, "ATTENDEE", 1, 0)
                            If Not IsNothing(Attendees) Then
                                Dim i As Integer = 0
                                Dim j As Integer = 0
                                For i = j To UBound(Attendees)
                                    Dim v As String = Attendees(i)
                                    ' Lines without a valid mailto address are skipped, not
                                    ' reported.
                                    Dim emailAddress As String = GetVCalMailtoValue(v)

                                    If CylaTia.Administration.modConfig.IsValidEmail(emailAddress) Then
                                        Dim sPartStat As String = GetVCalMultipartPropVal(v, "PARTSTAT")
                                        Dim sRole As String = GetVCalMultipartPropVal(v, "ROLE")
                                        Dim sRsvp As String = GetVCalMultipartPropVal(v, "RSVP")
                                        Dim sCn As String = String.Empty
                                        sCn = GetVCalMultipartPropVal(v, "CN")
                                        ' Ampersands are removed from the address before it is
                                        ' used as the ID attribute. PARTSTAT, ROLE and RSVP are
                                        ' escaped as XML text, and CN is wrapped via CDATA.
                                        Response.Write("<ATTENDEE ID=""" & HttpUtility.HtmlAttributeEncode(Replace(emailAddress, "&", "")) & """>")
                                        Response.Write("<PARTSTAT>" & System.Security.SecurityElement.Escape(sPartStat) & "</PARTSTAT>")
                                        Response.Write("<ROLE>" & System.Security.SecurityElement.Escape(sRole) & "</ROLE>")
                                        Response.Write("<RSVP>" & System.Security.SecurityElement.Escape(sRsvp) & "</RSVP>")
                                        Response.Write("<CN>" & WebRequest.CDATA(sCn) & "</CN>")
                                        Response.Write("</ATTENDEE>")
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
                ' The folder is closed only after a successful open. The early return in the Else
                ' branch needs no close.
                s.CloseFolder()

            Else
                Return 0
            End If

            Return 1

        End Function

        ''' <summary>
        ''' Writes a TASKS element for one task in the user's /Tasks folder. It returns 0 with a
        ''' GET-TASK error element when the folder cannot be opened. Otherwise it returns 1 even if
        ''' the item is missing; that case is marked by RETURNVALUE 0.
        ''' </summary>
        Private Function TaskDetail(ByVal itemID As String) As Integer
            Dim LCID As Long
            Dim s As StoreItem = New StoreItem
            Dim CultureString As String = ""
            Dim strMethod As String = "GET-TASK"

            s.Postoffice = SelectedUser.Postoffice
            s.Mailbox = SelectedUser.Mailbox
            s.Folder = "/Tasks"
            s.MessageClass = 3
            LCID = s.OpenFolder(1)

            If (LCID = 0) Then
                ' The error element has no ITEMID attribute and carries SOURCE 0, unlike the
                ' normal output.
                Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""GET-TASK"">")
                Response.Write("<SOURCE>0</SOURCE>")
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("</BASEELEMENT>")

                Return 0
            End If

            Try
                ' The culture comes from the mailbox's own setting. Any exception is swallowed,
                ' which leaves CultureString empty so that the gLanguage fallback below applies.
                Using _m As Mailbox = New Mailbox
                    _m.Postoffice = SelectedUser.Postoffice
                    _m.Mailbox = SelectedUser.Mailbox


                    CultureString = _m.GetCulture()
                End Using
            Catch ex As Exception

            End Try
            If String.IsNullOrEmpty(CultureString) Then
                CultureString = ConvertLanguageToCulture(gLanguage)
            End If


            LCID = s.SelectItem(itemID)

            Dim targetInstance As String = CType(MyValue("TargetInstance", Nothing, SessionValidation.ArgumentShape.Any), String)

            ' METHOD is always GET-TASK here, unlike Appointment, which echoes the request's Cmd.
            Response.Write(String.Concat(String.Concat(String.Concat("<BASEELEMENT SCHEMA=""TASKS"" METHOD=""" & strMethod, """ ITEMID="""), HttpUtility.HtmlAttributeEncode(itemID)), """") & IIf(String.IsNullOrEmpty(targetInstance), "", " targetinstance=""" + HttpUtility.HtmlAttributeEncode(targetInstance) + """") & ">")

            If Not LCID = 1 Then
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Else

                Dim ti As TaskItems = New TaskItems
                Dim tti As TaskItems.TaskItemProps = New TaskItems.TaskItemProps
                Dim lOffset As Long

                tti.ID = itemID

                ' lOffset uses the same west-positive sign as GMT_Offset.
                lOffset = 0
                Dim timeZone As InteropTimeZoneInfo = Nothing

                timeZone = AppointmentItems.GetUserTimeZone(s.Postoffice, s.Mailbox)

                If (Not timeZone Is Nothing) Then
                    ' Only the standard offset is used, not the offset at the task's dates, so
                    ' daylight saving is ignored: a UTC-5 zone gives 300 all year.
                    lOffset = (-1) * timeZone.StandardUtcOffset.TotalMinutes
                Else
                    If MyValue("offset", Nothing, SessionValidation.ArgumentShape.Any) = "" Then
                        ' This fallback sets the page-level GMT_Offset with the same sign rules as
                        ' in Appointment, and lOffset copies it.
                        GMT_Offset = CLng(Session("offset"))
                    Else
                        GMT_Offset = CLng(MyValue("offset", Nothing, SessionValidation.ArgumentShape.Any) * -1)
                    End If
                    lOffset = GMT_Offset
                End If

                ti.GetTaskItemProps(tti, s, lOffset)
                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
                Response.Write("<ID>" & WebRequest.CDATA(itemID) & "</ID>")
                Response.Write("<SUBJECT>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(s.GetProperty(itemID, "PR_SUBJECT"), String))) & "</SUBJECT>")
                ' Each date is written twice: a date-only value for display and a yyyy-MM-dd-HH-mm
                ' value, with 24-hour hours, for exact time.
                Response.Write("<STARTDATE>" & WebRequest.CDATA(tti.StartDate.ToString("yyyy-MM-dd", CultureInfo.CreateSpecificCulture(CultureString))) & "</STARTDATE>")
                Response.Write("<STARTDATEVAL>" & WebRequest.CDATA(tti.StartDate.ToString("yyyy-MM-dd-HH-mm", CultureInfo.CreateSpecificCulture(CultureString))) & "</STARTDATEVAL>")
                Response.Write("<DUEDATE>" & WebRequest.CDATA(tti.DueDate.ToString("yyyy-MM-dd", CultureInfo.CreateSpecificCulture(CultureString))) & "</DUEDATE>")
                Response.Write("<DUEDATEVAL>" & WebRequest.CDATA(tti.DueDate.ToString("yyyy-MM-dd-HH-mm", CultureInfo.CreateSpecificCulture(CultureString))) & "</DUEDATEVAL>")
                Response.Write("<IMPORTANCE>" & WebRequest.CDATA(CType(s.GetProperty(itemID, "PR_IMPORTANCE"), String)) & "</IMPORTANCE>")
                Response.Write("<STATUS>" & WebRequest.CDATA(CType(s.GetProperty(itemID, "PR_BNP_Status"), String)) & "</STATUS>")
                Response.Write("<PERCCOMP>" & WebRequest.CDATA(CType(s.GetProperty(itemID, "PR_BNP_PercentComplete"), String)) & "</PERCCOMP>")
                Response.Write("<TOTALWORK>" & WebRequest.CDATA(CType(s.GetProperty(itemID, "PR_BNP_TotalWork"), String)) & "</TOTALWORK>")
                Response.Write("<ACTUALWORK>" & WebRequest.CDATA(CType(s.GetProperty(itemID, "PR_BNP_ActualWork"), String)) & "</ACTUALWORK>")
                Response.Write("<MILEAGE>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(s.GetProperty(itemID, "PR_BNP_Mileage"), String))) & "</MILEAGE>")

                Response.Write("<READ>" & WebRequest.CDATA(CType(s.GetProperty(itemID, "PR_ME_ReadStatus"), String)) & "</READ>")
                Response.Write("<SENSITIVITY>" & s.GetProperty(itemID, "PR_SENSITIVITY") & "</SENSITIVITY>")
                Response.Write("<NOTES>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(tti.Body)) & "</NOTES>")
                Response.Write("<REMINDERSET>" & IIf(tti.ReminderSet, "1", "0") & "</REMINDERSET>")
                ' The existing ABS note applies to this value too, so the client always gets a
                ' non-negative count.
                Response.Write("<REMINDERMINUTESBEFORESTART>" & Math.Abs(tti.ReminderMinutesBeforeStart) & "</REMINDERMINUTESBEFORESTART>") 'ABS : M12 - reminder minutes before start is being saved as negative


                ' Recurrence output uses the page-level GMT_Offset, not lOffset; when a user time
                ' zone was found, this method leaves GMT_Offset unchanged.
                PrintRecurrenceFromObject(tti, s, GMT_Offset)

            End If

            ' The closing tag and folder close run both for a found item and for a missing one;
            ' only the early return above skips them.
            Response.Write("</BASEELEMENT>")
            s.CloseFolder()
            s = Nothing

            Return 1
        End Function


    End Class
End Namespace
