' Stand-in for the host's calendar (CylaTia.Appointments), continued: the iCalendar text of
' appointments and meeting requests, read and written line by line (RFC 5545 folding undone).
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports CylaTia.HostStandIn
Imports CylaTia.Store

Namespace CylaTia.Appointments

    Partial Public Class AppointmentItem

        Friend Shared Function Unfold(ByVal sCalendar As String) As String()
            Return Regex.Replace(If(sCalendar, ""), "\r?\n[ \t]", "").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        End Function

        ''' <summary>The lines of the property (name, then ";" parameters or ":") in the first VEVENT, else before it (METHOD ...).</summary>
        Friend Shared Function PropertyLines(ByVal sCalendar As String, ByVal sName As String) As List(Of String)
            Dim aLines As String() = Unfold(sCalendar)
            Dim iStart As Integer = -1
            Dim iEnd As Integer = -1
            For i As Integer = 0 To aLines.Length - 1
                If iStart < 0 AndAlso aLines(i).Equals("BEGIN:VEVENT", StringComparison.OrdinalIgnoreCase) Then iStart = i
                If iStart >= 0 AndAlso iEnd < 0 AndAlso aLines(i).Equals("END:VEVENT", StringComparison.OrdinalIgnoreCase) Then iEnd = i
            Next
            If iStart < 0 OrElse iEnd < 0 Then iStart = 0 : iEnd = aLines.Length
            Dim aFound As List(Of String) = LinesOfProperty(aLines, sName, iStart, iEnd)
            Return If(aFound.Count > 0, aFound, LinesOfProperty(aLines, sName, 0, iStart))
        End Function

        ''' <summary>The lines from iFrom up to iTo that are of the property.</summary>
        Private Shared Function LinesOfProperty(ByVal aLines As String(), ByVal sName As String, ByVal iFrom As Integer, _
            ByVal iTo As Integer) As List(Of String)
            Dim aFound As New List(Of String)
            For i As Integer = iFrom To iTo - 1
                If Regex.IsMatch(aLines(i), "^" & Regex.Escape(sName) & "[;:]", RegexOptions.IgnoreCase) Then aFound.Add(aLines(i))
            Next
            Return aFound
        End Function

        ''' <summary>The value of a property line: the text after the first ":" outside quotes.</summary>
        Friend Shared Function LineValue(ByVal sLine As String) As String
            Dim oMatch = Regex.Match(sLine, "^(?:[^:""]|""[^""]*"")*:(.*)$")
            Return If(oMatch.Success, oMatch.Groups(1).Value, "")
        End Function

        ''' <summary>The value of the property in the first event ("" when there is none); with iMultiple 1 all its lines, parameters included.</summary>
        Public Shared Function GetVCALPropVal(ByVal sCalendar As String, ByVal sName As String, ByVal iMultiple As Integer, ByVal iFlags As Integer) As Object
            Dim aLines = PropertyLines(sCalendar, sName)
            If iMultiple = 1 Then Return aLines.ToArray()
            Return If(aLines.Count > 0, LineValue(aLines(0)), "")
        End Function

        ''' <summary>A text property's value with the iCalendar escapes undone, or the default.</summary>
        Public Shared Function GetVCALPropertyValueAsUTF8(ByVal sCalendar As String, ByVal sName As String, _
            Optional ByVal sDefault As String = Nothing) As String
            Dim aLines = PropertyLines(sCalendar, sName)
            If aLines.Count = 0 Then Return If(sDefault, "")
            Return LineValue(aLines(0)).Replace("\n", vbCrLf).Replace("\N", vbCrLf).Replace("\,", ",").Replace("\;", ";").Replace("\\", "\")
        End Function

        ''' <summary>A parameter (PARTSTAT, ROLE, CN ...) of a property line.</summary>
        Public Shared Function GetVCalMultipartPropVal(ByVal sLine As String, ByVal sParameter As String) As String
            Dim oMatch = Regex.Match(If(sLine, ""), ";" & Regex.Escape(sParameter) & "=(""[^""]*""|[^;:]*)", RegexOptions.IgnoreCase)
            Return If(oMatch.Success, oMatch.Groups(1).Value.Trim(""""c), "")
        End Function

        ''' <summary>The address of a mailto: value or property line.</summary>
        Public Shared Function GetVCalMailtoValue(ByVal sValue As String) As String
            Dim oMatch = Regex.Match(If(sValue, ""), "mailto:([^;:\s]+)", RegexOptions.IgnoreCase)
            Return If(oMatch.Success, oMatch.Groups(1).Value, "")
        End Function

        ''' <summary>A date or date-time of iCalendar text: True with the time (UTC when it ends in Z, iOffset 0).</summary>
        Public Shared Function ParseDateString(ByVal sValue As String, ByRef dDate As Date, ByRef iOffset As Integer) As Boolean
            dDate = ARPDev.modTime.VCalDateToVBDate(sValue)
            iOffset = 0
            Return dDate <> Nothing
        End Function

        Friend Shared Function EventTime(ByVal sCalendar As String, ByVal sName As String) As Date
            Dim aLines = PropertyLines(sCalendar, sName)
            Return If(aLines.Count = 0, Nothing, ARPDev.modTime.VCalDateToVBDate(LineValue(aLines(0))))
        End Function

        ''' <summary>When the event is: "start - end (UTC)".</summary>
        Public Shared Function GetVCALDurationSummary(ByVal sCalendar As String, ByVal sPostoffice As String, ByVal sMailbox As String) As String
            Return EventTime(sCalendar, "DTSTART").ToString("dddd, d MMMM yyyy HH:mm", CultureInfo.InvariantCulture) & " - " & _
                EventTime(sCalendar, "DTEND").ToString("HH:mm", CultureInfo.InvariantCulture) & " (UTC)"
        End Function

        ''' <summary>The mailbox of the postoffice the event's organizer is; "" for an outside organizer.</summary>
        Public Shared Function GetOrganiserMailbox(ByVal sCalendar As String, ByVal sPostoffice As Object) As String
            Return If(CylaTia.Administration.AddressMap.ResolveMailboxFromEmailAddress( _
                GetVCalMailtoValue(CStr(GetVCALPropVal(sCalendar, "ORGANIZER", 0, 0))), CStr(sPostoffice)), "")
        End Function

        ''' <summary>The text with the first event's METHOD replaced and the lines given put before its END:VEVENT (lines of those names replaced).</summary>
        Friend Shared Function Rewrite(ByVal sCalendar As String, ByVal sMethod As String, ParamArray aLines() As String) As String
            Dim aNames As New List(Of String)
            For Each sNew As String In aLines
                aNames.Add(Regex.Match(sNew, "^[^;:]+").Value.ToUpperInvariant())
            Next
            Dim oOut As New List(Of String)
            Dim bInEvent As Boolean, bDone As Boolean
            For Each sLine As String In Unfold(sCalendar)
                If sLine.StartsWith("METHOD:", StringComparison.OrdinalIgnoreCase) Then Continue For
                If sLine.Equals("BEGIN:VEVENT", StringComparison.OrdinalIgnoreCase) Then bInEvent = Not bDone
                If bInEvent AndAlso aNames.Contains(Regex.Match(sLine, "^[^;:]+").Value.ToUpperInvariant()) Then Continue For
                If bInEvent AndAlso sLine.Equals("END:VEVENT", StringComparison.OrdinalIgnoreCase) Then
                    oOut.AddRange(aLines)
                    bInEvent = False
                    bDone = True
                End If
                oOut.Add(sLine)
                If sLine.Equals("BEGIN:VCALENDAR", StringComparison.OrdinalIgnoreCase) AndAlso _
                    Not String.IsNullOrEmpty(sMethod) Then oOut.Add("METHOD:" & sMethod)
            Next
            Return String.Join(vbCrLf, oOut) & vbCrLf
        End Function

        ''' <summary>The event as a cancellation (METHOD:CANCEL, STATUS:CANCELLED) with the note as its summary.</summary>
        Public Shared Function GetCancelVCal(ByVal sCalendar As String, ByVal sNote As String, ByVal oStore As StoreItem) As String
            Return Rewrite(sCalendar, "CANCEL", "STATUS:CANCELLED", "SUMMARY:" & global.modCalendar.EncodeDataString(sNote, "UTF-8", True))
        End Function

        ''' <summary>The attendee's answer to the request: METHOD:REPLY with only that attendee, accepted (0), tentative (1) or declined (2).</summary>
        Public Shared Function GetResponseVCal(ByVal sCalendar As String, ByVal iResponse As Integer, ByVal sAttendee As String, _
            ByVal sSubject As String, ByVal oStore As StoreItem) As String
            Dim sState As String = {"ACCEPTED", "TENTATIVE", "DECLINED"}(Math.Max(0, Math.Min(2, iResponse)))
            Dim sReply = Rewrite(sCalendar, "REPLY", "ATTENDEE;PARTSTAT=" & sState & ":mailto:" & _
                GetVCalMailtoValue("mailto:" & Regex.Match(If(sAttendee, ""), "[^\s<>""]+@[^\s<>""]+").Value))
            Dim oOut As New List(Of String)
            For Each sLine As String In Unfold(sReply)
                If Not sLine.StartsWith("ATTENDEE", StringComparison.OrdinalIgnoreCase) OrElse _
                    sLine.Contains("PARTSTAT=" & sState & ":mailto:") Then oOut.Add(sLine)
            Next
            Return String.Join(vbCrLf, oOut) & vbCrLf
        End Function

        ''' <summary>The fields of the request's event, as the client shows an invitation (times moved by the offset).</summary>
        Public Shared Function GetAppointmentPropsFromString(ByVal sCalendar As String, ByVal lOffset As Long) As String
            Return "<UID>" & CDataOf(GetVCALPropVal(sCalendar, "UID", 0, 0)) & "</UID>" & _
                "<SUBJECT>" & CDataOf(GetVCALPropertyValueAsUTF8(sCalendar, "SUMMARY", "")) & "</SUBJECT>" & _
                "<LOCATION>" & CDataOf(GetVCALPropertyValueAsUTF8(sCalendar, "LOCATION", "")) & "</LOCATION>" & _
                "<STARTTIME>" & EventTime(sCalendar, "DTSTART").AddMinutes(-lOffset).ToString("yyyy-MM-dd-HH-mm") & "</STARTTIME>" & _
                "<FINISHTIME>" & EventTime(sCalendar, "DTEND").AddMinutes(-lOffset).ToString("yyyy-MM-dd-HH-mm") & "</FINISHTIME>" & _
                "<ORGANIZER>" & CDataOf(GetVCalMailtoValue(CStr(GetVCALPropVal(sCalendar, "ORGANIZER", 0, 0)))) & "</ORGANIZER>" & _
                "<METHOD>" & CDataOf(GetVCALPropVal(sCalendar, "METHOD", 0, 0)) & "</METHOD>"
        End Function

        Private Shared Function CDataOf(ByVal sText As String) As String
            Return "<![CDATA[" & sText.Replace("]]>", "]]]]><![CDATA[>") & "]]>"
        End Function

        Private Function CalendarStore() As StoreItem
            Return New StoreItem With {.Postoffice = CStr(Postoffice), .Mailbox = Mailbox, _
                .Folder = If(String.IsNullOrEmpty(RelativeFolderPath) OrElse _
                Not RelativeFolderPath.Trim("\"c, "/"c).Equals("Calendar", StringComparison.OrdinalIgnoreCase), "\Calendar", RelativeFolderPath), _
                .MessageClass = 2}
        End Function

        ''' <summary>
        ''' Writes the event's fields and text into the item of the calendar, with the class the
        ''' attendee answered (2 accepted, 1 tentative, 0 declined) as its busy status, kept as it
        ''' was when no class is given (an update): 1 when saved, 0 when the text holds no event.
        ''' </summary>
        Private Function Store(ByVal sCalendar As String, ByVal sID As String, ByVal bNew As Boolean, ByVal lClass As Object) As Long
            Dim oStore = CalendarStore()
            If Not If(sCalendar, "").ToUpperInvariant().Contains("BEGIN:VEVENT") OrElse oStore.OpenFolder(1) = 0 Then Return 0
            If bNew Then
                oStore.CreateItem(sID)
            ElseIf oStore.SelectItem(sID) = 0 Then
                Return 0
            End If
            Dim bAllDay As Boolean = False
            For Each sLine As String In PropertyLines(sCalendar, "DTSTART")
                If sLine.ToUpperInvariant().Contains("VALUE=DATE") Then bAllDay = True
            Next
            Dim aAttendees As New List(Of String)
            For Each sLine As String In PropertyLines(sCalendar, "ATTENDEE")
                aAttendees.Add(GetVCalMailtoValue(sLine))
            Next
            oStore.SetProperty(sID, "ME_ITEM_ID", sID, -1)
            oStore.SetProperty(sID, "PR_BNP_AppointmentUID", GetVCALPropVal(sCalendar, "UID", 0, 0), -1)
            oStore.SetProperty(sID, "PR_SUBJECT", ARPDev.TransferEncoding.EncodeMIMEHeader(GetVCALPropertyValueAsUTF8(sCalendar, "SUMMARY", ""), "UTF-8"), -1)
            oStore.SetProperty(sID, "PR_LOCATION", ARPDev.TransferEncoding.EncodeMIMEHeader(GetVCALPropertyValueAsUTF8(sCalendar, "LOCATION", ""), "UTF-8"), -1)
            oStore.SetProperty(sID, "PR_BODY", GetVCALPropVal(sCalendar, "DESCRIPTION", 0, 0), -1)
            oStore.SetProperty(sID, "PR_START_DATE", EventTime(sCalendar, "DTSTART"), -1)
            oStore.SetProperty(sID, "PR_END_DATE", EventTime(sCalendar, "DTEND"), -1)
            oStore.SetProperty(sID, "PR_BNP_AllDayEvent", If(bAllDay, "1", "0"), -1)
            oStore.SetProperty(sID, "PR_SENT_REPRESENTING_EMAIL_ADDRESS", GetVCalMailtoValue(CStr(GetVCALPropVal(sCalendar, "ORGANIZER", 0, 0))), -1)
            oStore.SetProperty(sID, "PR_ATTENDEES", String.Join(";", aAttendees), -1)
            oStore.SetProperty(sID, "PR_BNP_vCalendar", sCalendar, -1)
            If lClass IsNot Nothing Then oStore.SetProperty(sID, "PR_BNP_BusyStatus", lClass, -1)
            Return oStore.Save(1)
        End Function

        ''' <summary>Adds the request's event to the calendar as a new appointment: 1 when saved.</summary>
        Public Function CreateAppointmentFromString(ByVal sCalendar As String, ByRef lClass As Object, ByVal iFlags As Integer, ByVal sID As String, _
            ByVal lOffset As Long) As Long
            Return Store(sCalendar, If(String.IsNullOrEmpty(sID), Guid.NewGuid().ToString("N").ToUpperInvariant(), sID), True, lClass)
        End Function

        ''' <summary>Replaces the appointment sID by the request's event: 1 when saved.</summary>
        Public Function UpdateAppointmentByString(ByVal sCalendar As String, ByRef lClass As Object, ByVal iFlags As Integer, ByVal sID As String, _
            ByVal lOffset As Long) As Long
            If String.IsNullOrEmpty(sID) Then
                Dim oStore = CalendarStore()
                If oStore.OpenFolder(1) = 0 OrElse oStore.SelectItemByField("APPOINTMENTUID", GetVCALPropVal(sCalendar, "UID", 0, 0)) = 0 Then Return 0
                sID = CStr(oStore.GetProperty("", "ME_ITEM_ID"))
            End If
            Return Store(sCalendar, sID, False, lClass)
        End Function

        ''' <summary>Sets, in the stored appointment of the reply's UID, the replying attendee's PARTSTAT: 1 when saved.</summary>
        Public Function UpdateAttendeeStatusByString(ByVal sReply As String, ByVal iFlags As Integer, ByVal sAttendee As String, ByVal lOffset As Long) As Long
            Dim oStore = CalendarStore()
            If oStore.OpenFolder(1) = 0 OrElse oStore.SelectItemByField("APPOINTMENTUID", GetVCALPropVal(sReply, "UID", 0, 0)) = 0 Then Return 0
            Dim sID As String = CStr(oStore.GetProperty("", "ME_ITEM_ID"))
            Dim sStored As String = CStr(If(oStore.GetProperty(sID, "PR_BNP_vCalendar"), ""))
            For Each sLine As String In PropertyLines(sReply, "ATTENDEE")
                Dim sAddress As String = GetVCalMailtoValue(sLine)
                Dim sState As String = GetVCalMultipartPropVal(sLine, "PARTSTAT")
                Dim aLines As String() = Unfold(sStored)
                For i As Integer = 0 To aLines.Length - 1
                    Dim sStoredLine As String = aLines(i)
                    If Not sStoredLine.StartsWith("ATTENDEE", StringComparison.OrdinalIgnoreCase) Then Continue For
                    If Not GetVCalMailtoValue(sStoredLine).Equals(sAddress, StringComparison.OrdinalIgnoreCase) Then Continue For
                    If Not sStoredLine.ToUpperInvariant().Contains("PARTSTAT=") Then sStoredLine = sStoredLine.Replace(":mailto:", _
                        ";PARTSTAT=NEEDS-ACTION:mailto:")
                    aLines(i) = Regex.Replace(sStoredLine, "PARTSTAT=[^;:]*", "PARTSTAT=" & sState, RegexOptions.IgnoreCase)
                Next
                sStored = String.Join(vbCrLf, aLines) & vbCrLf
            Next
            oStore.SetProperty(sID, "PR_BNP_vCalendar", sStored, -1)
            Return oStore.Save(1)
        End Function

        ''' <summary>Leaves the occurrence out of the series (an EXDATE): 1.</summary>
        Public Shared Function DeleteOccurrence(ByRef sCalendar As String, ByVal oInstance As AppointmentItemInstanceProps, _
            ByVal sPostoffice As String, ByVal sMailbox As String, ByVal iFlags As Integer) As Integer
            Dim aExceptions As List(Of String) = PropertyLines(sCalendar, "EXDATE")
            aExceptions.Add("EXDATE:" & global.modCalendar.GetVCalTimeString(oInstance.OriginalStartDate, True, "Z"))
            sCalendar = Rewrite(sCalendar, GetVCALPropVal(sCalendar, "METHOD", 0, 0), aExceptions.ToArray())
            Return 1
        End Function

        ''' <summary>Gives the occurrence its own times and fields: an event with its RECURRENCE-ID after the series' event.</summary>
        Public Shared Sub UpdateOccurrence(ByRef sCalendar As String, ByVal oInstance As AppointmentItemInstanceProps, ByVal iFlags As Integer, _
            ByVal bAllDay As Boolean, ByVal oTimeZone As CylaTia.Administration.InteropTimeZoneInfo, ByVal bSave As Boolean)
            Dim sRecurrence As String = global.modCalendar.GetVCalTimeString(oInstance.OriginalStartDate, True, "Z")
            Dim aLines As New List(Of String) From {"BEGIN:VEVENT", "UID:" & GetVCALPropVal(sCalendar, "UID", 0, 0), "RECURRENCE-ID:" & sRecurrence,
                "DTSTART:" & global.modCalendar.GetVCalTimeString(oInstance.AppointmentStartDate, True, "Z"), "DTEND:" & _
                global.modCalendar.GetVCalTimeString(oInstance.AppointmentEndDate, True, "Z"),
                "SUMMARY:" & global.modCalendar.EncodeDataString(oInstance.Subject, "UTF-8", True), "LOCATION:" & _
                global.modCalendar.EncodeDataString(oInstance.Location, "UTF-8", True)}
            If Not String.IsNullOrEmpty(oInstance.Body) Then aLines.Add("DESCRIPTION:" & global.modCalendar.EncodeDataString(oInstance.Body, "UTF-8", True))
            Dim sReminder As String = CStr(If(oInstance.ReminderSet, ""))
            If sReminder = "1" OrElse sReminder.Equals("True", StringComparison.OrdinalIgnoreCase) Then
                aLines.AddRange({"BEGIN:VALARM", "ACTION:DISPLAY", "TRIGGER:-PT" & CInt(Val(oInstance.ReminderMinutesBeforeStart)) & "M", "END:VALARM"})
            End If
            aLines.Add("END:VEVENT")
            Dim sEvent As String = String.Join(vbCrLf, aLines)
            Dim sWithout As String = Regex.Replace(If(sCalendar, ""), "BEGIN:VEVENT(?:(?!END:VEVENT).)*RECURRENCE-ID:" & sRecurrence & _
                ".*?END:VEVENT\r?\n", "", RegexOptions.Singleline)
            sCalendar = sWithout.Replace("END:VCALENDAR", sEvent & vbCrLf & "END:VCALENDAR")
        End Sub
    End Class

End Namespace
