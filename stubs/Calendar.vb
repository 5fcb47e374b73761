' Stand-in for the host's calendar (CylaTia.Appointments): appointments are the items of a
' mailbox's calendar folder (see StoreItem) with their start and end (PR_START_DATE,
' PR_END_DATE, UTC), subject, location, attendees, recurrence pattern (PR_BNP_...) and their
' iCalendar text (PR_BNP_vCalendar).
Imports System.Data
Imports System.Globalization
Imports CylaTia.HostStandIn
Imports CylaTia.Store

Namespace CylaTia.Appointments

    Partial Public Class AppointmentItem
        ''' <summary>
        ''' The offset (minutes) the mailbox's calendar index keeps its times in, from its
        ''' IndexTimeZoneOffset option: True with iOffset set, False when the index keeps UTC.
        ''' </summary>
        Public Shared Function GetIndexTimeZoneOffset(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByRef iOffset As Integer) As Boolean
            Dim sValue As String = CylaTia.Administration.SystemOption.GetSystemOption(2, sPostoffice & "/" & sMailbox, "IndexTimeZoneOffset", "")
            If Not IsNumeric(sValue) Then Return False
            iOffset = CInt(sValue)
            Return True
        End Function

        ''' <summary>One changed occurrence of a recurring appointment.</summary>
        Public Class AppointmentItemInstanceProps
            Public Property OriginalStartDate As Date
            Public Property AppointmentStartDate As Date
            Public Property AppointmentEndDate As Date
            Public Property AllDayEvent As Boolean
            Public Property Subject As String
            Public Property Location As String
            Public Property Body As String
            ''' <summary>As the client posted them: "1" or "True" when set.</summary>
            Public Property ReminderSet As Object
            Public Property ReminderMinutesBeforeStart As Object

            Public ReadOnly Property HasAppointmentStartDate As Boolean
                Get
                    Return AppointmentStartDate <> Nothing
                End Get
            End Property

            Public ReadOnly Property HasAppointmentEndDate As Boolean
                Get
                    Return AppointmentEndDate <> Nothing
                End Get
            End Property
        End Class

        ''' <summary>An appointment's fields in the user's time, with its recurrence pattern.</summary>
        Public Class AppointmentItemProps
            Public Property ID As String
            Public Property Subject As String = ""
            Public Property Location As String = ""
            Public Property Body As String = ""
            Public Property AllDayEvent As Boolean
            Public Property AppointmentStartDate As Date
            Public Property AppointmentEndDate As Date
            Public Property InstanceDate As Date
            Public Property ReminderSet As Boolean
            Public Property ReminderMinutesBeforeStart As Integer
            Public Property IsRecurring As Boolean
            Public Property RecurrenceType As Integer
            Public Property RecurrenceInterval As Integer
            Public Property RecurrenceState As Integer
            Public Property RecurrenceInstance As Integer
            Public Property Occurrences As Integer
            Public Property NoEndDate As Boolean
            Public Property PatternStartDate As Date
            Public Property PatternEndDate As Date
            Public Property RecurrenceDayOfMonth As Integer
            Public Property RecurrenceDayOfWeekMask As Integer
            Public Property RecurrenceMonthOfYear As Integer
            Public Property ModifiedOccurrences As New List(Of AppointmentItemInstanceProps)

            Public ReadOnly Property BodyIsHTML As Boolean
                Get
                    Return Body.TrimStart().StartsWith("<")
                End Get
            End Property

            ''' <summary>0 a single appointment, 1 the master of a series.</summary>
            Public ReadOnly Property InstanceType As Integer
                Get
                    Return If(IsRecurring, 1, 0)
                End Get
            End Property

            Public ReadOnly Property ParentIsAllDayEvent As Boolean
                Get
                    Return AllDayEvent
                End Get
            End Property
        End Class
    End Class

End Namespace

Namespace CylaTia.Appointments

    Partial Public Class AppointmentItems
        Friend Shared Function P(ByVal oStore As StoreItem, ByVal sID As String, ByVal sName As String) As String
            Return CStr(If(oStore.GetProperty(sID, sName), ""))
        End Function

        Friend Shared Function D(ByVal oStore As StoreItem, ByVal sID As String, ByVal sName As String) As Date
            Dim dValue As Date
            Return If(Date.TryParse(P(oStore, sID, sName), CultureInfo.InvariantCulture, DateTimeStyles.None, dValue), dValue, Nothing)
        End Function

        ''' <summary>How many days the offset (minutes) moves the date: -1, 0 or 1.</summary>
        Private Shared Function DayShift(ByVal dDate As Date, ByVal iOffset As Integer) As Integer
            Return (dDate.AddMinutes(iOffset).Date - dDate.Date).Days
        End Function

        ''' <summary>The weekday mask (1 Sunday ... 64 Saturday) of a pattern, moved with its first date by the offset to UTC.</summary>
        Public Shared Function AdjustDOWMask(ByVal lMask As Long, ByVal dDate As Date, ByVal iOffset As Integer) As Long
            Dim iShift As Integer = (DayShift(dDate, iOffset) + 7) Mod 7
            Return ((lMask << iShift) Or (lMask >> (7 - iShift))) And 127
        End Function

        ''' <summary>The day of the month of a pattern, moved with its first date by the offset to UTC.</summary>
        Public Shared Function AdjustRecurrenceDayOfMonth(ByVal lDay As Long, ByVal dDate As Date, ByVal iOffset As Integer) As Long
            Return ((lDay - 1 + DayShift(dDate, iOffset) + 31) Mod 31) + 1
        End Function

        ''' <summary>The month of a yearly pattern, moved when the day of the month moves over a month's edge.</summary>
        Public Shared Function AdjustRecurrenceMonthOfYear(ByVal lMonth As Long, ByVal lDay As Long, ByVal dDate As Date, ByVal iOffset As Integer) As Long
            Dim lMoved As Long = lDay + DayShift(dDate, iOffset)
            If lMoved < 1 Then Return If(lMonth = 1, 12, lMonth - 1)
            If lMoved > Date.DaysInMonth(dDate.Year, CInt(Math.Max(1, Math.Min(12, lMonth)))) Then Return If(lMonth = 12, 1, lMonth + 1)
            Return lMonth
        End Function

        ''' <summary>
        ''' The busy status (0 free, 1 tentative, 2 busy, 3 away) of each occurrence of the calendar of
        ''' Postoffice and Mailbox over the range.
        ''' </summary>
        Private Shared Function Busy(ByVal dStart As Date, ByVal dEnd As Date, ByVal sExceptID As String) As List(Of Tuple(Of Date, Date, Integer))
            Dim oStore As New StoreItem With {.Postoffice = CStr(Postoffice), .Mailbox = Mailbox, .Folder = "\Calendar", .MessageClass = 2}
            oStore.OpenFolder(1)
            Dim aBusy As New List(Of Tuple(Of Date, Date, Integer))
            For Each oOccurrence As AppointmentItem.AppointmentItemProps In _
                New FreeBusy().GetAppointmentOccurrencesForRange(CStr(Postoffice), Mailbox, dStart, dEnd, 0, "\Calendar")
                If oOccurrence.ID = sExceptID Then Continue For
                Dim sStatus As String = P(oStore, oOccurrence.ID, "PR_BNP_BusyStatus")
                aBusy.Add(Tuple.Create(oOccurrence.AppointmentStartDate, oOccurrence.AppointmentEndDate, If(sStatus = "", 2, CInt(Val(sStatus)))))
            Next
            Return aBusy
        End Function

        ''' <summary>The calendar's free/busy over the range, a digit per interval (minutes): the highest busy status of what overlaps it.</summary>
        Public Shared Function GetFreeBusyMask(ByVal dStart As Date, ByVal dEnd As Date, ByVal lInterval As Long, ByVal iFlags As Integer) As String
            Dim aBusy = Busy(dStart, dEnd, Nothing)
            Dim oMask As New Text.StringBuilder
            Dim dSlot As Date = dStart
            While dSlot < dEnd AndAlso lInterval > 0
                Dim dSlotEnd As Date = dSlot.AddMinutes(lInterval)
                Dim iStatus As Integer = 0
                For Each oBusy As Tuple(Of Date, Date, Integer) In aBusy
                    If oBusy.Item1 < dSlotEnd AndAlso oBusy.Item2 > dSlot AndAlso oBusy.Item3 > iStatus Then iStatus = oBusy.Item3
                Next
                oMask.Append(iStatus)
                dSlot = dSlotEnd
            End While
            Return oMask.ToString()
        End Function

        ''' <summary>1 when something other than the appointment sID keeps the calendar busy (status 2 or 3) in the range, else 0.</summary>
        Public Shared Function CheckFreeBusy(ByVal dStart As Date, ByVal dEnd As Date, ByVal lInterval As Long, ByVal iFlags As Integer, _
            ByVal sID As String) As Long
            For Each oBusy As Tuple(Of Date, Date, Integer) In Busy(dStart, dEnd, sID)
                If oBusy.Item3 >= 2 Then Return 1
            Next
            Return 0
        End Function

        ''' <summary>The mailbox's time zone (its TimeZone option); Nothing when it has none.</summary>
        Public Shared Function GetUserTimeZone(ByVal sPostoffice As Object, ByVal sMailbox As Object) As CylaTia.Administration.InteropTimeZoneInfo
            Return CylaTia.Administration.modTimeZone.GetTimeZonebyID(CylaTia.Administration.SystemOption.GetSystemOption(2, sPostoffice & "/" & _
                sMailbox, "TimeZone", ""))
        End Function

        ''' <summary>The columns of an appointment list.</summary>
        Public Sub AddColumnsMessagesTable(ByVal oTable As DataTable)
            For Each sColumn As String In {"MessageID", "ModifiedDate", "Subject", "Location", "UID"}
                oTable.Columns.Add(sColumn, GetType(String))
            Next
            oTable.Columns.Add("StartDate", GetType(Date))
            oTable.Columns.Add("EndDate", GetType(Date))
            oTable.Columns.Add("AllDayEvent", GetType(Boolean))
            oTable.Columns.Add("IsRecurring", GetType(Boolean))
        End Sub

        ''' <summary>Fills the view's table with the appointments of the mailbox's calendar (UTC times): how many.</summary>
        Public Function ListAppointmentsEx(ByVal oView As DataView, ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal iFlags As Integer, _
            ByVal iStatus As Integer, ByVal dFrom As Date, ByVal iMode As Integer, ByVal dStart As Date, ByVal dEnd As Date) As Long
            Dim oStore As New StoreItem With {.Postoffice = CStr(sPostoffice), .Mailbox = CStr(sMailbox), .Folder = "\Calendar", .MessageClass = 2}
            For Each sID As String In oStore.Items().Keys
                oView.Table.Rows.Add(sID, P(oStore, sID, "ME_MODIFIED_DATE"), P(oStore, sID, "PR_SUBJECT"), P(oStore, sID, "PR_LOCATION"), _
                    P(oStore, sID, "PR_BNP_AppointmentUID"),
                                     D(oStore, sID, "PR_START_DATE"), D(oStore, sID, "PR_END_DATE"), _
                                     P(oStore, sID, "PR_BNP_AllDayEvent") = "1" OrElse P(oStore, sID, "PR_BNP_AllDayEvent").ToUpperInvariant() = "TRUE",
                                     P(oStore, sID, "PR_BNP_IsRecurring") = "True")
            Next
            Return oView.Count
        End Function

        ''' <summary>The calendar folder's appointments as one iCalendar: the VEVENTs of their stored iCalendar text.</summary>
        Public Shared Function GetVCalendar(ByVal sPostoffice As Object, ByVal sMailbox As Object, ByVal sFolder As String, _
            ByVal eFlags As StoreItem.StoreFlags) As String
            Dim oStore As New StoreItem With {.Postoffice = CStr(sPostoffice), .Mailbox = CStr(sMailbox), .Folder = sFolder, .MessageClass = 2}
            Dim oText As New Text.StringBuilder("BEGIN:VCALENDAR" & vbCrLf & "VERSION:2.0" & vbCrLf & "PRODID:-//CylaTia//WebMail//EN" & vbCrLf)
            For Each sID As String In oStore.Items().Keys
                For Each oEvent As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(P(oStore, sID, "PR_BNP_vCalendar"), _
                    "BEGIN:VEVENT.*?END:VEVENT\r?\n", Text.RegularExpressions.RegexOptions.Singleline)
                    oText.Append(oEvent.Value)
                Next
            Next
            Return oText.Append("END:VCALENDAR" & vbCrLf).ToString()
        End Function

        ''' <summary>
        ''' Reads the appointment oProps.ID of the opened calendar: its fields, times in the time zone (else
        ''' moved back by the offset, minutes) and its recurrence.
        ''' </summary>
        Public Shared Sub GetAppointmentItemProps(ByVal oProps As AppointmentItem.AppointmentItemProps, ByVal oStore As StoreItem, _
            ByVal lOffset As Long, ByVal oTimeZone As CylaTia.Administration.InteropTimeZoneInfo)
            Dim sID As String = oProps.ID
            oProps.Subject = ARPDev.TransferEncoding.DecodeMIMEHeader(P(oStore, sID, "PR_SUBJECT"), "UTF-8")
            oProps.Location = ARPDev.TransferEncoding.DecodeMIMEHeader(P(oStore, sID, "PR_LOCATION"), "UTF-8")
            oProps.Body = P(oStore, sID, "PR_BODY").Replace("\n", vbCrLf).Replace("\,", ",").Replace("\;", ";").Replace("\\", "\")
            oProps.AllDayEvent = P(oStore, sID, "PR_BNP_AllDayEvent") = "1" OrElse P(oStore, sID, "PR_BNP_AllDayEvent").ToUpperInvariant() = "TRUE"
            oProps.AppointmentStartDate = If(oProps.AllDayEvent, D(oStore, sID, "PR_START_DATE"), _
                LocalTime(D(oStore, sID, "PR_START_DATE"), oTimeZone, lOffset))
            oProps.AppointmentEndDate = If(oProps.AllDayEvent, D(oStore, sID, "PR_END_DATE"), LocalTime(D(oStore, sID, "PR_END_DATE"), oTimeZone, lOffset))
            oProps.ReminderSet = P(oStore, sID, "PR_BNP_ReminderSet") = "1"
            oProps.ReminderMinutesBeforeStart = CInt(Val(P(oStore, sID, "PR_BNP_ReminderMinutesBeforeStart")))
            oProps.IsRecurring = P(oStore, sID, "PR_BNP_IsRecurring") = "True"
            oProps.RecurrenceType = CInt(Val(P(oStore, sID, "PR_BNP_RecurrenceType")))
            oProps.RecurrenceInterval = CInt(Val(P(oStore, sID, "PR_BNP_RecurrenceInterval")))
            oProps.RecurrenceState = CInt(Val(P(oStore, sID, "PR_BNP_RecurrenceState")))
            oProps.RecurrenceInstance = CInt(Val(P(oStore, sID, "PR_BNP_RecurrenceInstance")))
            oProps.Occurrences = CInt(Val(P(oStore, sID, "PR_BNP_Occurrences")))
            oProps.NoEndDate = P(oStore, sID, "PR_BNP_NoEndDate") = "True"
            oProps.PatternStartDate = D(oStore, sID, "PR_BNP_PatternStartDate")
            oProps.PatternEndDate = D(oStore, sID, "PR_BNP_PatternEndDate")
            oProps.RecurrenceDayOfMonth = CInt(Val(P(oStore, sID, "PR_BNP_RecurrenceDayOfMonth")))
            oProps.RecurrenceDayOfWeekMask = CInt(Val(P(oStore, sID, "PR_BNP_RecurrenceDayOfWeekMask")))
            oProps.RecurrenceMonthOfYear = CInt(Val(P(oStore, sID, "PR_BNP_RecurrenceMonthOfYear")))
            oProps.ModifiedOccurrences.Clear()
            For Each oChanged As Text.RegularExpressions.Match In ChangedOccurrences(P(oStore, sID, "PR_BNP_vCalendar"))
                Dim sTrigger As String = CStr(AppointmentItem.GetVCALPropVal(oChanged.Value, "TRIGGER", 0, 0))
                oProps.ModifiedOccurrences.Add(New AppointmentItem.AppointmentItemInstanceProps With {
                    .OriginalStartDate = Date.SpecifyKind(AppointmentItem.EventTime(oChanged.Value, "RECURRENCE-ID"), DateTimeKind.Utc),
                    .AppointmentStartDate = AppointmentItem.EventTime(oChanged.Value, "DTSTART"), _
                    .AppointmentEndDate = AppointmentItem.EventTime(oChanged.Value, "DTEND"),
                    .AllDayEvent = oProps.AllDayEvent, .Subject = AppointmentItem.GetVCALPropertyValueAsUTF8(oChanged.Value, "SUMMARY", ""),
                    .Location = AppointmentItem.GetVCALPropertyValueAsUTF8(oChanged.Value, "LOCATION", ""), _
                    .Body = AppointmentItem.GetVCALPropertyValueAsUTF8(oChanged.Value, "DESCRIPTION", ""),
                    .ReminderSet = If(sTrigger = "", "0", "1"), _
                    .ReminderMinutesBeforeStart = CInt(Val(Text.RegularExpressions.Regex.Match(sTrigger, "\d+").Value))})
            Next
        End Sub

        ''' <summary>The UTC time in the time zone, else moved back by the offset (minutes); an empty date stays empty.</summary>
        Private Shared Function LocalTime(ByVal dUtc As Date, ByVal oTimeZone As CylaTia.Administration.InteropTimeZoneInfo, ByVal lOffset As Long) As Date
            If dUtc = Nothing Then Return dUtc
            If oTimeZone IsNot Nothing Then Return dUtc.AddMinutes(oTimeZone.GetUtcOffset(dUtc, DateTimeKind.Utc).TotalMinutes)
            Return dUtc.AddMinutes(-lOffset)
        End Function

        ''' <summary>The events of the iCalendar text that change one occurrence of its series (those with a RECURRENCE-ID).</summary>
        Friend Shared Function ChangedOccurrences(ByVal sCalendar As String) As Text.RegularExpressions.MatchCollection
            Return Text.RegularExpressions.Regex.Matches(sCalendar, "BEGIN:VEVENT(?:(?!END:VEVENT).)*?RECURRENCE-ID.*?END:VEVENT", _
                Text.RegularExpressions.RegexOptions.Singleline)
        End Function
    End Class

End Namespace

Namespace CylaTia.Messages

    Partial Public Class MailMessages
        ''' <summary>A date as the list shows it: the culture's short date and time.</summary>
        Public Shared Function WebPrep_ReceivedDate(ByVal oDate As Object, ByVal sLanguage As String, ByVal oCulture As Object) As String
            If oDate Is Nothing OrElse IsDBNull(oDate) Then Return ""
            Return CDate(oDate).ToString("g", CultureInfo.CreateSpecificCulture(ARPDev.modTime.ConvertLanguageToCulture(sLanguage)))
        End Function

        Public Function WebPrep_DateTime(ByVal oDate As Object, ByVal sCulture As String) As String
            Return WebPrep_Date(oDate, sCulture)
        End Function
    End Class

End Namespace

Namespace CylaTia.Appointments

    ''' <summary>The appointments of a calendar over a range of time, each occurrence of a series on its own.</summary>
    Public Class FreeBusy

        ''' <summary>
        ''' The starts (UTC) of the series' occurrences that begin before dTo, following its
        ''' pattern: RecurrenceType 0 daily, 1 weekly (DayOfWeekMask: 1 Sunday ... 64 Saturday),
        ''' 2 or 3 monthly, 5 or 6 yearly, every RecurrenceInterval; ending after Occurrences, at
        ''' PatternEndDate, or never. Occurrences deleted (EXDATE) or changed (an event of their
        ''' RECURRENCE-ID) in the item's iCalendar text are left out.
        ''' </summary>
        Friend Shared Function OccurrenceStarts(ByVal oStore As StoreItem, ByVal sID As String, ByVal dTo As Date) As List(Of Date)
            Dim dStart As Date = AppointmentItems.D(oStore, sID, "PR_START_DATE")
            Dim oStarts As New List(Of Date)
            If AppointmentItems.P(oStore, sID, "PR_BNP_IsRecurring") <> "True" Then
                oStarts.Add(dStart)
                Return oStarts
            End If
            Dim iType As Integer = CInt(Val(AppointmentItems.P(oStore, sID, "PR_BNP_RecurrenceType")))
            Dim iInterval As Integer = Math.Max(1, CInt(Val(AppointmentItems.P(oStore, sID, "PR_BNP_RecurrenceInterval"))))
            Dim iCount As Integer = CInt(Val(AppointmentItems.P(oStore, sID, "PR_BNP_Occurrences")))
            Dim dEnd As Date = If(AppointmentItems.P(oStore, sID, "PR_BNP_NoEndDate") = "True", Date.MaxValue, _
                AppointmentItems.D(oStore, sID, "PR_BNP_PatternEndDate"))
            If dEnd = Nothing OrElse iCount > 0 Then dEnd = Date.MaxValue
            Dim iMask As Integer = CInt(Val(AppointmentItems.P(oStore, sID, "PR_BNP_RecurrenceDayOfWeekMask")))
            If iMask = 0 Then iMask = 1 << CInt(dStart.DayOfWeek)
            Dim sCalendar As String = AppointmentItems.P(oStore, sID, "PR_BNP_vCalendar")
            Dim aDeleted As New List(Of String)
            For Each oMatch As Text.RegularExpressions.Match In _
                Text.RegularExpressions.Regex.Matches(sCalendar, "^(?:EXDATE|RECURRENCE-ID)[^:]*:(\S+)", Text.RegularExpressions.RegexOptions.Multiline)
                aDeleted.Add(ARPDev.modTime.VCalDateToVBDate(oMatch.Groups(1).Value).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
            Next
            Dim iStep As Integer = 0
            While oStarts.Count < 1000
                Dim aCandidates As New List(Of Date)
                Select Case iType
                    Case 1
                        Dim dWeek As Date = dStart.AddDays(-CInt(dStart.DayOfWeek) + 7 * iInterval * iStep)
                        For iDay As Integer = 0 To 6
                            If (iMask And (1 << iDay)) <> 0 Then aCandidates.Add(dWeek.AddDays(iDay))
                        Next
                    Case 2, 3
                        aCandidates.Add(dStart.AddMonths(iInterval * iStep))
                    Case 5, 6
                        aCandidates.Add(dStart.AddYears(iInterval * iStep))
                    Case Else
                        aCandidates.Add(dStart.AddDays(iInterval * iStep))
                End Select
                For Each dCandidate As Date In aCandidates
                    If dCandidate < dStart Then Continue For
                    If dCandidate > dEnd OrElse dCandidate >= dTo OrElse (iCount > 0 AndAlso oStarts.Count + aDeleted.Count >= iCount) Then Return oStarts
                    If Not aDeleted.Contains(dCandidate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)) Then oStarts.Add(dCandidate)
                Next
                iStep += 1
            End While
            Return oStarts
        End Function

        ''' <summary>The occurrences (UTC times) of the calendar's appointments that overlap dFrom to dTo; iCount is set to how many.</summary>
        Public Function GetAppointmentOccurrencesForRange(ByVal sPostoffice As String, ByVal sMailbox As String, ByVal dFrom As Date, _
            ByVal dTo As Date, ByRef iCount As Integer, ByVal sFolder As String) As List(Of AppointmentItem.AppointmentItemProps)
            Dim oStore As New StoreItem With {.Postoffice = sPostoffice, .Mailbox = sMailbox, .Folder = sFolder, .MessageClass = 2}
            Dim oList As New List(Of AppointmentItem.AppointmentItemProps)
            For Each sID As String In oStore.Items().Keys
                Dim oSeries As New AppointmentItem.AppointmentItemProps With {.ID = sID}
                AppointmentItems.GetAppointmentItemProps(oSeries, oStore, 0, Nothing)
                Dim oLength As TimeSpan = oSeries.AppointmentEndDate - oSeries.AppointmentStartDate
                For Each dStart As Date In OccurrenceStarts(oStore, sID, dTo)
                    If dStart + oLength <= dFrom OrElse dStart >= dTo Then Continue For
                    oList.Add(New AppointmentItem.AppointmentItemProps With {.ID = sID, .Subject = oSeries.Subject, .Location = oSeries.Location, _
                        .Body = oSeries.Body, .AllDayEvent = oSeries.AllDayEvent,
                        .AppointmentStartDate = Date.SpecifyKind(dStart, DateTimeKind.Utc), _
                        .AppointmentEndDate = Date.SpecifyKind(dStart + oLength, DateTimeKind.Utc), .InstanceDate = Date.SpecifyKind(dStart, DateTimeKind.Utc),
                        .IsRecurring = oSeries.IsRecurring, .ReminderSet = oSeries.ReminderSet, _
                        .ReminderMinutesBeforeStart = oSeries.ReminderMinutesBeforeStart})
                Next
                For Each oChanged As Text.RegularExpressions.Match In AppointmentItems.ChangedOccurrences(AppointmentItems.P(oStore, sID, "PR_BNP_vCalendar"))
                    Dim dStart As Date = AppointmentItem.EventTime(oChanged.Value, "DTSTART"), dEnd As Date = AppointmentItem.EventTime(oChanged.Value, "DTEND")
                    If dEnd <= dFrom OrElse dStart >= dTo Then Continue For
                    Dim sTrigger As String = CStr(AppointmentItem.GetVCALPropVal(oChanged.Value, "TRIGGER", 0, 0))
                    oList.Add(New AppointmentItem.AppointmentItemProps With {.ID = sID, _
                        .Subject = AppointmentItem.GetVCALPropertyValueAsUTF8(oChanged.Value, "SUMMARY", oSeries.Subject), _
                        .Location = AppointmentItem.GetVCALPropertyValueAsUTF8(oChanged.Value, "LOCATION", ""),
                        .AppointmentStartDate = Date.SpecifyKind(dStart, DateTimeKind.Utc), _
                        .AppointmentEndDate = Date.SpecifyKind(dEnd, DateTimeKind.Utc), .IsRecurring = True,
                        .InstanceDate = Date.SpecifyKind(AppointmentItem.EventTime(oChanged.Value, "RECURRENCE-ID"), DateTimeKind.Utc),
                        .ReminderSet = sTrigger <> "" OrElse oSeries.ReminderSet,
                        .ReminderMinutesBeforeStart = If(sTrigger = "", oSeries.ReminderMinutesBeforeStart, _
                        CInt(Val(Text.RegularExpressions.Regex.Match(sTrigger, "\d+").Value)))})
                Next
            Next
            iCount = oList.Count
            Return oList
        End Function
    End Class

End Namespace
