''' <summary>Appointments, meeting requests and free/busy, through the request handler and the appointment page.</summary>
Public Class CalendarTests

    ''' <summary>
    ''' Posts a LIST-EVENTS request with the session's validation token and a date range, asks for
    ''' JSON, and returns the raw body; callers search it for quoted ISO start times or title fields
    ''' rather than parsing it.
    ''' </summary>
    Private Shared Function Events(ByVal oBrowser As Browser, ByVal sFrom As String, ByVal sTo As String) As String
        Dim oRequest As New HttpRequestMessage(HttpMethod.Post, Browser.BaseUrl & Browser.Handler) With {.Content = New FormUrlEncodedContent(New Dictionary(Of String, String) From {
            {"Cmd", "LIST-EVENTS"}, {"ME_VALIDATIONTOKEN", oBrowser.ValidationToken}, {"start", sFrom}, {"end", sTo}})}
        oRequest.Headers.Accept.ParseAdd("application/json")
        Return oBrowser.Send(oRequest)
    End Function

    ''' <summary>
    ''' Returns the file name, not the full path, of the most recently written .MAI message in the
    ''' mailbox's Inbox; tests call it right after an action that sends mail, so the newest file is
    ''' that action's message.
    ''' </summary>
    Private Shared Function NewestMessage(ByVal sMailbox As String) As String
        Dim sNewest As String = Nothing
        Dim dNewest As Date
        ' A missing Inbox folder makes GetFiles throw; an empty one leaves sNewest as Nothing, and
        ' Path.GetFileName then returns Nothing.
        For Each sFile As String In IO.Directory.GetFiles(IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", sMailbox, "Inbox"), "*.MAI")
            Dim dWritten As Date = IO.File.GetLastWriteTimeUtc(sFile)
            ' Files with the same write time are ordered by ordinal file name, the larger one
            ' winning, so the pick does not depend on the order GetFiles returns them in.
            If sNewest Is Nothing OrElse dWritten > dNewest OrElse (dWritten = dNewest AndAlso String.CompareOrdinal(sFile, sNewest) > 0) Then
                sNewest = sFile
                dNewest = dWritten
            End If
        Next
        Return IO.Path.GetFileName(sNewest)
    End Function

    ''' <summary>
    ''' Walks one mailbox's calendar through a plain, an all-day and a recurring appointment; each
    ''' step uses IDs from earlier steps, so the order of the commands matters.
    ''' </summary>
    <Fact>
    Public Sub AppointmentsAreAddedEditedReadAndDeleted()
        Using oBrowser = Browser.SignedIn()
            ' The UID element of the ADD reply is the ID that every later GET, EDIT and DELETE of
            ' this appointment uses.
            Dim sID = Browser.Element(oBrowser.Command("ADD-APPOINTMENT", "StartTime", "2027-01-04-10-00", "FinishTime", "2027-01-04-11-00", "Description", "Standup", "Location", "Room 1",
                                                       "SenderDisplayName", "Smith & Co"), "UID")
            Dim sAppointment = oBrowser.Command("GET-APPOINTMENT", "ID", sID)
            Assert.Equal("2027-01-04-10-00", Browser.Element(sAppointment, "STARTTIME"))
            Assert.Equal("Room 1", Browser.Element(sAppointment, "LOCATION"))
            ' The ampersand sent in the display name comes back as &amp;, so Element returns the
            ' text as escaped in the reply.
            Assert.Equal("Smith &amp; Co", Browser.Element(sAppointment, "SENDERNAME"))
            ' RETURNVALUE is 1 on success and 0 on failure throughout these tests.
            Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-APPOINTMENT", "ID", sID, "StartTime", "2027-01-04-14-00", "FinishTime", "2027-01-04-15-30", "Description", "Planning", "Location", "Room 2"), "RETURNVALUE"))
            Assert.Equal("Planning", Browser.Element(oBrowser.Command("GET-APPOINTMENT", "ID", sID), "DESCRIPTION"))
            ' All-day appointments take date-only start and finish values, here both on the same
            ' day.
            Dim sAllDay = Browser.Element(oBrowser.Command("ADD-APPOINTMENT", "StartTime", "2027-01-05", "FinishTime", "2027-01-05", "Description", "Holiday", "AllDayEvent", "1"), "UID")
            Assert.Equal("1", Browser.Element(oBrowser.Command("GET-APPOINTMENT", "ID", sAllDay), "ALLDAYEVENT"))
            ' A weekly series of four occurrences starting 2027-01-11 at 09:00 gives 11 Jan, 18
            ' Jan, 25 Jan and 1 Feb; the next steps delete one occurrence, move another and then
            ' check the feed.
            Dim sSeries = Browser.Element(oBrowser.Command("ADD-APPOINTMENT", "StartTime", "2027-01-11-09-00", "FinishTime", "2027-01-11-09-30", "Description", "Weekly", "IsRecurring", "true",
                                                           "RecurrenceType", "1", "RecurrenceInterval", "1", "Occurrences", "4", "DayOfWeekMask", "2", "PatternStartDate", "2027-01-11"), "UID")
            ' InstanceScope occurrence with InstanceDate picks one occurrence by its original
            ' start, so removing 18 Jan leaves the rest of the series.
            Assert.Equal("1", Browser.Element(oBrowser.Command("DELETE-APPOINTMENT", "ID", sSeries, "InstanceScope", "occurrence", "InstanceDate", "2027-01-18 09:00"), "RETURNVALUE"))
            ' The 25 Jan occurrence is moved to 13:00 and gets its own notes and reminder; it is
            ' then read back by its original 09:00 InstanceDate.
            Assert.Equal("1", Browser.Element(oBrowser.Command("EDIT-APPOINTMENT", "ID", sSeries, "InstanceScope", "occurrence", "InstanceDate", "2027-01-25 09:00", "StartTime", "2027-01-25 13:00", "FinishTime", "2027-01-25 14:00", "Description", "Weekly moved",
                                                           "Notes", "Bring slides", "ReminderSet", "1", "ReminderMinutesBeforeStart", "30"), "RETURNVALUE"))
            Dim sMoved = oBrowser.Command("GET-APPOINTMENT", "ID", sSeries, "InstanceScope", "occurrence", "InstanceDate", "2027-01-25 09:00")
            Assert.Equal("2027-01-25-13-00", Browser.Element(sMoved, "STARTTIME"))
            Assert.Equal("Bring slides", Browser.Element(sMoved, "NOTES"))
            Assert.Equal("30", Browser.Element(sMoved, "REMINDERMINUTESBEFORESTART"))
            ' An InstanceDate that cannot be parsed makes the delete fail with 0 and leaves the
            ' series untouched.
            Assert.Equal("0", Browser.Element(oBrowser.Command("DELETE-APPOINTMENT", "ID", sSeries, "InstanceScope", "occurrence", "InstanceDate", "not a date"), "RETURNVALUE"))
            ' Worked example of the series in the feed: 11 Jan and 1 Feb stay at 09:00, 18 Jan is
            ' gone, 25 Jan shows its moved 13:00 start, and 8 Feb would be a fifth occurrence, so
            ' it is absent.
            Dim sFeed = Events(oBrowser, "2027-01-01", "2027-02-28")
            Assert.Contains("""2027-01-11T09:00:00""", sFeed)
            Assert.DoesNotContain("""2027-01-18T09:00:00""", sFeed)
            Assert.Contains("""2027-01-25T13:00:00""", sFeed)
            Assert.Contains("""2027-02-01T09:00:00""", sFeed)
            Assert.DoesNotContain("""2027-02-08T09:00:00""", sFeed)
            ' An occurrence edit on a non-recurring appointment, with the compact date form, is
            ' checked only for a reply in result form; its return value is not asserted.
            Assert.StartsWith("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""EDIT-APPOINTMENT""", oBrowser.Command("EDIT-APPOINTMENT", "ID", sID, "InstanceScope", "occurrence",
                                                                                                             "InstanceDate", "20270104T100000", "StartTime", "2027-01-04 13:00"))
            Assert.Equal("1", Browser.Element(oBrowser.Command("DELETE-APPOINTMENT", "ID", sID), "RETURNVALUE"))
            ' Deleting an ID that no longer exists returns 0.
            Assert.Equal("0", Browser.Element(oBrowser.Command("DELETE-APPOINTMENT", "ID", sID), "RETURNVALUE"))
        End Using
    End Sub

    ''' <summary>
    ''' Checks listing, reminders, iCalendar export and the events feed with times relative to now,
    ''' so the reminder window is hit whatever time the test runs.
    ''' </summary>
    <Fact>
    Public Sub AppointmentListsExportsAndReminders()
        Using oBrowser = Browser.SignedIn("bob@example.com", "Builder22")
            ' The start is 10 minutes ahead and the reminder 15 minutes before it, so the reminder
            ' time is already 5 minutes past and CHECK-APPOINTMENT-REMINDER must report it.
            Dim dSoon = Date.UtcNow.AddMinutes(10)
            Dim sID = Browser.Element(oBrowser.Command("ADD-APPOINTMENT", "StartTime", dSoon.ToString("yyyy-MM-dd-HH-mm"), "FinishTime", dSoon.AddHours(1).ToString("yyyy-MM-dd-HH-mm"), "Description", "Dentist",
                                                       "ReminderSet", "1", "ReminderMinutesBeforeStart", "15"), "UID")
            Assert.Contains("<SUBJECT><![CDATA[Dentist]]></SUBJECT>", oBrowser.Command("LIST-APPOINTMENTS"))
            Dim dLastWeek = dSoon.AddDays(-7)
            ' A series started a week back with interval 7 has its next occurrence at dSoon, so
            ' its reminder falls due through a recurrence rather than through its first start.
            Dim sWeekly = Browser.Element(oBrowser.Command("ADD-APPOINTMENT", "StartTime", dLastWeek.ToString("yyyy-MM-dd-HH-mm"), "FinishTime", dLastWeek.AddHours(1).ToString("yyyy-MM-dd-HH-mm"), "Description", "Weekly sync",
                                                           "IsRecurring", "true", "RecurrenceType", "0", "RecurrenceInterval", "7", "NoEndDate", "true", "ReminderSet", "1", "ReminderMinutesBeforeStart", "15"), "UID")
            Dim sReminders = oBrowser.Command("CHECK-APPOINTMENT-REMINDER")
            Assert.Contains("<REMINDER ID=""" & sID & """>", sReminders)
            Assert.Contains("<REMINDER ID=""" & sWeekly & """>", sReminders)
            oBrowser.Command("DELETE-APPOINTMENT", "ID", sWeekly)
            Dim dTomorrow = dSoon.AddDays(1)
            ' This series starts tomorrow, outside the reminder window; a reminder falls due only
            ' after the next step moves its first occurrence to dSoon.
            Dim sDaily = Browser.Element(oBrowser.Command("ADD-APPOINTMENT", "StartTime", dTomorrow.ToString("yyyy-MM-dd-HH-mm"), "FinishTime", dTomorrow.AddHours(1).ToString("yyyy-MM-dd-HH-mm"), "Description", "Daily",
                                                          "IsRecurring", "true", "RecurrenceType", "0", "RecurrenceInterval", "1", "NoEndDate", "true", "ReminderSet", "1", "ReminderMinutesBeforeStart", "15"), "UID")
            ' The occurrence is addressed by its original start in "yyyy-MM-dd HH:mm" form, unlike
            ' the dash-separated form that ADD takes.
            oBrowser.Command("EDIT-APPOINTMENT", "ID", sDaily, "InstanceScope", "occurrence", "InstanceDate", dTomorrow.ToString("yyyy-MM-dd HH:mm"),
                             "StartTime", dSoon.ToString("yyyy-MM-dd HH:mm"), "FinishTime", dSoon.AddHours(1).ToString("yyyy-MM-dd HH:mm"), "Description", "Daily moved")
            Assert.Contains("<REMINDER ID=""" & sDaily & """>", oBrowser.Command("CHECK-APPOINTMENT-REMINDER"))
            oBrowser.Command("DELETE-APPOINTMENT", "ID", sDaily)
            Dim sExport = oBrowser.Command("EXPORT-APPOINTMENT", "ID", sID)
            Assert.StartsWith("BEGIN:VCALENDAR", sExport)
            Assert.Contains("SUMMARY:Dentist", sExport)
            ' TRIGGER:-PT15M is the iCalendar form of the 15 minute reminder set on the
            ' appointment.
            Assert.Contains("TRIGGER:-PT15M", sExport)
            Assert.Contains("UID:" & sID, oBrowser.Command("GET-CALENDAR"))
            ' The range runs from dSoon's date to two days later, which covers both the
            ' appointment's start and its one-hour end.
            Assert.Contains("""title"":""Dentist""", Events(oBrowser, dSoon.ToString("yyyy-MM-dd"), dSoon.AddDays(2).ToString("yyyy-MM-dd")))
        End Using
    End Sub

    ''' <summary>
    ''' Follows one meeting from invitation to cancellation between two mailboxes; each session
    ''' sends mail that the next session finds with NewestMessage, so the steps must run in this
    ''' order.
    ''' </summary>
    <Fact>
    Public Sub MeetingRequestsAreAnsweredAndCancelled()
        Dim sMeeting As String
        Using oAlice = Browser.SignedIn()
            ' Attendees plus SendEmail makes the ADD mail an invitation to bob's Inbox; the UID is
            ' kept for the organiser's later commands.
            sMeeting = Browser.Element(oAlice.Command("ADD-APPOINTMENT", "StartTime", "2027-02-03-15-00", "FinishTime", "2027-02-03-16-00", "Description", "Review", "Attendees", "bob@example.com", "SendEmail", "1"), "UID")
        End Using
        Using oBob = Browser.SignedIn("bob@example.com", "Builder22")
            Dim sInvitation = NewestMessage("bob")
            ' The invitation is read through its attached appointment.vcs; METHOD REQUEST marks it
            ' as an invitation.
            Dim sAttached = oBob.Command("GET-ATTACHED-APPOINTMENT", "MessageID", sInvitation, "Folder", "\Inbox", "Filename", "appointment.vcs")
            Assert.Equal("REQUEST", Browser.Element(sAttached, "METHOD"))
            Assert.Equal("Review", Browser.Element(sAttached, "SUBJECT"))
            ' Accepting takes the message file name as ID, puts the meeting in bob's calendar and
            ' sends a reply to alice, which the next session reads.
            Assert.Equal("1", Browser.Element(oBob.Command("APPOINTMENT-ACCEPT", "ID", sInvitation, "Folder", "\Inbox"), "RETURNVALUE"))
            Assert.Contains("<SUBJECT><![CDATA[Review]]></SUBJECT>", oBob.Command("LIST-APPOINTMENTS"))
        End Using
        Using oAlice = Browser.SignedIn()
            ' Processing the reply in alice's Inbox records bob's status, which is then read back
            ' as ACCEPTED.
            Assert.Equal("1", Browser.Element(oAlice.Command("APPOINTMENT-UPDATE-ATTENDEE-STATUS", "ID", NewestMessage("alice"), "Folder", "\Inbox"), "RETURNVALUE"))
            Assert.Matches("<ATTENDEE ID=""bob@example.com""><PARTSTAT>ACCEPTED</PARTSTAT>", oAlice.Command("GET-ATTENDEES-RESPONSE-STATUS", "ID", sMeeting))
            ' Changing the finish time and sending again mails an update to bob.
            oAlice.Command("EDIT-APPOINTMENT", "ID", sMeeting, "StartTime", "2027-02-03-15-00", "FinishTime", "2027-02-03-16-30", "Description", "Review moved", "Attendees", "bob@example.com", "SendEmail", "1")
        End Using
        Using oBob = Browser.SignedIn("bob@example.com", "Builder22")
            Assert.Equal("1", Browser.Element(oBob.Command("APPOINTMENT-UPDATE", "ID", NewestMessage("bob"), "Folder", "\Inbox"), "RETURNVALUE"))
            Assert.Contains("Review moved]]></SUBJECT>", oBob.Command("LIST-APPOINTMENTS"))
            ' One 60 minute slot from 15:00 to 16:00 overlaps the accepted meeting, so the
            ' free/busy string is the single character 2.
            Assert.Equal("2", Browser.Element(oBob.Command("GET-FREEBUSY", "StartDate", "2027-02-03-15-00", "EndDate", "2027-02-03-16-00", "Interval", "60", "Attendees", "bob@example.com"), "FREEBUSY"))
        End Using
        Using oAlice = Browser.SignedIn()
            ' Deleting the meeting as organiser sends the cancellation that bob processes next.
            Assert.Equal("1", Browser.Element(oAlice.Command("DELETE-APPOINTMENT", "ID", sMeeting), "RETURNVALUE"))
        End Using
        Using oBob = Browser.SignedIn("bob@example.com", "Builder22")
            Assert.Equal("1", Browser.Element(oBob.Command("APPOINTMENT-CANCEL", "ID", NewestMessage("bob"), "Folder", "\Inbox"), "RETURNVALUE"))
            Assert.DoesNotContain("Review moved]]></SUBJECT>", oBob.Command("LIST-APPOINTMENTS"))
        End Using
    End Sub

    ''' <summary>
    ''' Sends three invitations, answers each in a different way, then checks bob's free/busy and
    ''' the decline mail alice received.
    ''' </summary>
    <Fact>
    Public Sub MeetingRequestsAreDeclinedAndTentativelyAccepted()
        Dim aInvitations As New List(Of String)
        Using oAlice = Browser.SignedIn()
            For Each sHour As String In {"10", "12", "14"}
                oAlice.Command("ADD-APPOINTMENT", "StartTime", "2027-05-03-" & sHour & "-00", "FinishTime", "2027-05-03-" & sHour & "-30", "Description", "Talk " & sHour, "Attendees", "bob@example.com", "SendEmail", "1")
                ' NewestMessage runs right after each ADD, so entries 0, 1 and 2 are the
                ' invitations for the 10:00, 12:00 and 14:00 talks.
                aInvitations.Add(NewestMessage("bob"))
            Next
        End Using
        Using oBob = Browser.SignedIn("bob@example.com", "Builder22")
            Assert.Equal("1", Browser.Element(oBob.Command("APPOINTMENT-TENTATIVE", "ID", aInvitations(0), "Folder", "\Inbox"), "RETURNVALUE"))
            Assert.Equal("1", Browser.Element(oBob.Command("APPOINTMENT-DECLINE", "ID", aInvitations(1), "Folder", "\Inbox"), "RETURNVALUE"))
            ' Declining through the attachment needs the right attachment file name: wrong.vcs
            ' fails with 0, and the retry with appointment.vcs succeeds.
            Assert.Equal("0", Browser.Element(oBob.Command("APPOINTMENT-ATTACHED-DECLINE", "ID", aInvitations(2), "Folder", "\Inbox", "Filename", "wrong.vcs"), "RETURNVALUE"))
            Assert.Equal("1", Browser.Element(oBob.Command("APPOINTMENT-ATTACHED-DECLINE", "ID", aInvitations(2), "Folder", "\Inbox", "Filename", "appointment.vcs"), "RETURNVALUE"))
            ' Worked example: 10:00 to 15:00 in 30 minute slots gives ten characters; only the
            ' first, 10:00 to 10:30, holds the tentative talk and shows 1, while the declined
            ' 12:00 and 14:00 talks leave their slots at 0.
            Assert.Equal("1000000000", Browser.Element(oBob.Command("GET-FREEBUSY", "StartDate", "2027-05-03-10-00", "EndDate", "2027-05-03-15-00", "Interval", "30", "Attendees", "bob@example.com"), "FREEBUSY"))
        End Using
        Dim bDeclined As Boolean = False
        ' The decline reply is found by reading alice's raw message files; =3D in the expected
        ' text is the quoted-printable form of the equals sign.
        For Each sFile As String In IO.Directory.GetFiles(IO.Path.Combine(Browser.StoreRoot, "Postoffices", "example.com", "MAILROOT", "alice", "Inbox"), "*.MAI")
            Dim sReply As String = IO.File.ReadAllText(sFile)
            If sReply.Contains("Subject: Talk 12") AndAlso sReply.Contains("ATTENDEE;PARTSTAT=3DDECLINED:mailto:bob@example.com") Then bDeclined = True
        Next
        Assert.True(bDeclined)
    End Sub

    ''' <summary>
    ''' Asks for one day's free/busy around a two-hour appointment, then checks a half hour inside
    ''' it for each attendee.
    ''' </summary>
    <Fact>
    Public Sub FreeBusyAnswersFromTheCalendar()
        Using oBrowser = Browser.SignedIn()
            oBrowser.Command("ADD-APPOINTMENT", "StartTime", "2027-03-01-10-00", "FinishTime", "2027-03-01-12-00", "Description", "Busy morning")
            ' Worked example: 08:00 to 16:00 in 60 minute slots gives eight characters; the 10:00
            ' and 11:00 slots fall inside the 10:00 to 12:00 appointment and show 2, the rest 0.
            Assert.Equal("00220000", Browser.Element(oBrowser.Command("GET-FREEBUSY", "StartDate", "2027-03-01-08-00", "EndDate", "2027-03-01-16-00", "Interval", "60", "Attendees", "alice@example.com"), "FREEBUSY"))
            ' Attendees are separated by semicolons; the (?s) pattern spans line breaks and
            ' expects alice, who holds the busy appointment, with status 1 and bob with 0.
            Dim sCheck = oBrowser.Command("CHECK-FREEBUSY", "ID", "1", "StartDate", "2027-03-01-11-00", "EndDate", "2027-03-01-11-30", "Attendees", "alice@example.com;bob@example.com")
            Assert.Matches("(?s)alice@example.com.*<STATUS>1</STATUS>.*bob@example.com.*<STATUS>0</STATUS>", sCheck)
        End Using
    End Sub

    ''' <summary>
    ''' Opens the appointment page for a new appointment, for one of alice's own appointments by ID
    ''' and for another mailbox's shared calendar.
    ''' </summary>
    <Fact>
    Public Sub AppointmentPageOpensForNewOwnAndSharedCalendars()
        Using oBrowser = Browser.SignedIn()
            ' Writes section 9 of AddressMap.ini with a wildcard source address mapped to alice's
            ' folder; the new-appointment page must not offer that wildcard as a sender.
            For Each aField As String() In {New String() {"Source", "[SMTP:a*@example.com]"}, New String() {"Destination", "[SF:example.com/alice]"},
                                            New String() {"Status", "1"}, New String() {"Account", "example.com"}}
                Browser.SetStoreValue("AddressMap.ini", "9", aField(0), aField(1))
            Next
            Dim sNew As String
            Try
                sNew = oBrowser.OpenPage("Forms/CAL/Compose.aspx", "Mode=Add&Date=2027-04-01")
            Finally
                ' Account is reset in Finally, so it is cleared even when opening the page throws.
                Browser.SetStoreValue("AddressMap.ini", "9", "Account", Nothing)
            End Try
            Assert.Contains("<title>New appointment</title>", sNew)
            Assert.Contains("<option value=""alice@example.com"">", sNew)
            Assert.DoesNotContain("a*@example.com", sNew)
            ' The new appointment is expected to have access 'F', while bob's shared calendar
            ' below has access ''.
            Assert.Contains("access: 'F'", sNew)
            Assert.Contains("id: 'A1B2'", oBrowser.OpenPage("Forms/CAL/Compose.aspx", "Mode=Read&ID=A1B2"))
            Assert.Contains("access: ''", oBrowser.OpenPage("Forms/CAL/Compose.aspx", "Mode=Read&ResourceID=SF:example.com/bob/Calendar"))
        End Using
    End Sub

End Class
