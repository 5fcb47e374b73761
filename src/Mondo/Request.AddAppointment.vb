Imports System.Threading
Imports System.Web
Imports CylaTia.Administration
Imports CylaTia.Clients.Web
Imports CylaTia.Connections
Imports CylaTia.Enterprise.Store
Imports CylaTia.Extensibility
Imports CylaTia.Extensibility.CylaTiaCMP
Imports CylaTia.Development.Web.Utilities
Imports CylaTia.MaintenanceServices.Actions
Imports CylaTia.Messages
Imports CylaTia.Store
Imports MESettings
Imports CylaTia.Utilities
Imports System.Web.Security.AntiXss

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports CylaTia.Clients.WebMail.Mondo.WebRequest

Imports MESettings.Languages
Imports MESettings.ThemeManager
Imports CylaTia.Development.Web.Utilities.Shared
Imports Keyoti.RapidSpell
Imports System.Web.Security
Imports CylaTia.Provision
Imports MESettings.Themes
Imports CylaTia.Development.Web.Utilities.Messages
Imports CylaTia.Enterprise


Imports CylaTia.Messaging.Search



Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page

#Region "Variables"

#End Region

#Region "Appointments"

    ''' <summary>
    ''' Moves a time entered against a shared calendar from the owner's clock to the signed-in
    ''' user's. It passes the negated owner offset to GetGMTDateFromString, then adds the user's
    ''' offset as minutes to the parsed date.
    ''' </summary>
    Private Function GetSharedCalendarTime(ByVal sDateTime As String, ByVal sURI As String) As Date
        Dim lUserOffset, lOwnerOffset As Long
        Dim dtResult As Date
        Dim sOwnerMailbox As String
        ' The postoffice and mailbox both come from the URI, so the first offset is read for the
        ' calendar's owner rather than for the signed-in user.
        Dim sOwnerPostoffice As String = Security.GetPostofficeFromURI(sURI)
        sOwnerMailbox = Security.GetMailboxFromURI(sURI)
        lUserOffset = 0
        lOwnerOffset = 0
        lOwnerOffset = GetMailServerGMTOffset(sOwnerPostoffice, sOwnerMailbox)
        lUserOffset = GetMailServerGMTOffset(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"))
        dtResult = modTime.GetGMTDateFromString(sDateTime, 0 - lOwnerOffset, True).AddMinutes(lUserOffset)
        Return dtResult
    End Function

    ''' <summary>
    ''' Reads the form fields and saves the appointment in the target calendar. It then copies the
    ''' appointment into each resolved attendee's mailbox, checks the save by UID, sends the request
    ''' mail and notifies clients. It writes an XML RESULT element and returns 1 only when that
    ''' final check succeeded, else 0.
    ''' </summary>
    Private Function AddAppointment() As Integer

        Dim ApptOrganizer, ApptAttendees, sTmpCleanedAttendeeList As String

        Dim oApt As New WMAppointment
        Dim oVevent As New WMAppointmentItem

        Dim oPOMailbox As ItemPathDetailsBase


        Dim sNewAppointmentUID, newAppointmentStartDate As String
        Dim iResult As Integer
        Dim sMessageBody As String
        Dim strModifiedDateUTC As String

        Dim iErrorValue As Integer
        Dim boolResolvedListOK As Boolean
        Dim dtStart, dtEnd As Date
        Dim oVCalendarProps As New VCalendarProps
        Dim sUnresolved As String
        Dim oAppointmentItem As StoreItem
        Dim bSendEmailNotice As Boolean
        Dim sResolvedAttendeeList As String
        Dim sDescription As String
        Dim sNotes As String
        Dim sURI As String
        Dim offset As Long

        ' Despite its prefix this value is a string. Only numeric text switches the notice on: "1"
        ' gives True, "0" gives False, and "yes" leaves it False.
        Dim iCmdSendEmail As String = MyValue("SendEmail", Nothing, SessionValidation.ArgumentShape.Any)
        bSendEmailNotice = False
        iErrorValue = 0
        sMessageBody = ""
        iResult = 0
        newAppointmentStartDate = ""

        If IsNumeric(iCmdSendEmail) Then bSendEmailNotice = CType(iCmdSendEmail, Boolean)

        oVCalendarProps.sOptionalAttendees = MyValue("OptionalAttendees", Nothing, SessionValidation.ArgumentShape.Any)

        sURI = MyValue("ResourceID", Nothing, SessionValidation.ArgumentShape.Any)
        If String.IsNullOrEmpty(sURI) Then sURI = MyValue("URI", Nothing, SessionValidation.ArgumentShape.Any)

        ' oPOMailbox is the calendar being written. Its Mailbox and Postoffice decide whose
        ' calendar gets the item, which permission check applies below, and where clients are
        ' notified.
        oPOMailbox = GetFolder(MyValue("Folder", sURI, SessionValidation.ArgumentShape.FolderPath), SelectedUser.Mailbox, SelectedUser.Postoffice, "\Calendar")

        Dim oMimeMessage As New CylaTia.Messages.MailMessage
        oMimeMessage.Postoffice = oPOMailbox.Postoffice
        oMimeMessage.UserName = oPOMailbox.Mailbox
        oMimeMessage.Password = gPassword

        ApptAttendees = DoubleUpSemiColons(MyValue("Attendees", Nothing, SessionValidation.ArgumentShape.Any))
        sTmpCleanedAttendeeList = ApptAttendees
        sResolvedAttendeeList = ""
        sUnresolved = ""
        ' Resolution always runs. Its resolved list replaces the raw attendees only when a notice
        ' is requested and resolution succeeded. The resolved list also drives the per-attendee
        ' copy loop below, whether or not a notice is sent.
        boolResolvedListOK = oMimeMessage.ResolveAddressList(sTmpCleanedAttendeeList, sResolvedAttendeeList, sUnresolved, True, 1, True)

        If bSendEmailNotice Then
            If boolResolvedListOK Then
                ApptAttendees = sResolvedAttendeeList
            End If
        End If

        oVCalendarProps.sSensitivity = MyValue("Sensitivity", Nothing, SessionValidation.ArgumentShape.Any)

        oVCalendarProps.StartTime = MyValue("StartTime", Nothing, SessionValidation.ArgumentShape.Any)

        oVCalendarProps.EndTime = MyValue("FinishTime", Nothing, SessionValidation.ArgumentShape.Any)

        sDescription = MyValue("Description", Nothing, SessionValidation.ArgumentShape.Any)

        sNotes = MyValue("Notes", Nothing, SessionValidation.ArgumentShape.Any)

        oVCalendarProps.Location = MyValue("Location", Nothing, SessionValidation.ArgumentShape.Any)

        ApptOrganizer = MyValue("From", Nothing, SessionValidation.ArgumentShape.Any)
        ' Only a missing field (Nothing) falls back to the signed-in user's default sender. An
        ' empty "From" is kept as it is.
        If ApptOrganizer Is Nothing Then
            ApptOrganizer = GetDefaultSender()
        End If

        oVCalendarProps.SenderDisplayName = MyValue("SenderDisplayName", Nothing, SessionValidation.ArgumentShape.Any)
        If oVCalendarProps.SenderDisplayName Is Nothing Then
            oVCalendarProps.SenderDisplayName = ApptOrganizer
        End If

        oVCalendarProps.OrganizerEMail = ""
        ' The mailbox comparison ignores case. When the calendar belongs to another mailbox, that
        ' mailbox's default sender becomes the organizer address, falling back to ApptOrganizer
        ' when it has none.
        If oPOMailbox.Mailbox.ToLowerInvariant <> SelectedUser.Mailbox.ToLowerInvariant Then
            oVCalendarProps.OrganizerEMail = GetDefaultSender(0, SelectedUser.Postoffice, oPOMailbox.Mailbox)
            If String.IsNullOrEmpty(oVCalendarProps.OrganizerEMail) Then oVCalendarProps.OrganizerEMail = ApptOrganizer
        Else
            oVCalendarProps.OrganizerEMail = ApptOrganizer
        End If

        oVCalendarProps.sCDOAllDayEvent = MyValue("AllDayEvent", Nothing, SessionValidation.ArgumentShape.Any)
        ' Only the exact strings "1" and "TRUE" set the flag, so "true" in lower case leaves
        ' bAllDayEvent False. The raw string is still passed to SaveMessage.
        If oVCalendarProps.sCDOAllDayEvent = "1" Or oVCalendarProps.sCDOAllDayEvent = "TRUE" Then
            oVCalendarProps.bAllDayEvent = True
        End If

        oVCalendarProps.sCDOBusyStatus = MyValue("BusyStatus", Nothing, SessionValidation.ArgumentShape.Any)
        oVCalendarProps.sCDOImportance = MyValue("Importance", Nothing, SessionValidation.ArgumentShape.Any)
        oVCalendarProps.ReminderSet = MyValue("ReminderSet", Nothing, SessionValidation.ArgumentShape.Any)
        oVCalendarProps.sReminderMinutesBeforeStart = MyValue("ReminderMinutesBeforeStart", Nothing, SessionValidation.ArgumentShape.Any)

        ' This is handed to SaveMessage and echoed as MODIFIEDDATE in the success reply.
        strModifiedDateUTC = "0"

        ' A missing or empty "offset" field takes the session value. A present field is negated,
        ' so "-60" becomes 60. A conversion failure is logged and leaves offset at 0.
        Try
            If MyValue("offset", Nothing, SessionValidation.ArgumentShape.Any) = "" Then
                offset = Session("offset")
            Else
                offset = MyValue("offset", Nothing, SessionValidation.ArgumentShape.Any) * -1
            End If
        Catch exp As Exception
            LogException(exp, "CylaTia", "")
        End Try

        ' A URI is treated as a shared calendar when it contains "SF:" in any case. Both times are
        ' then converted to the user's clock and rewritten in the "yyyy-MM-dd-HH-mm" form that
        ' SaveMessage receives.
        If Not IsNothing(sURI) AndAlso InStr(sURI.ToUpper, "SF:") > 0 Then

            dtStart = GetSharedCalendarTime(oVCalendarProps.StartTime, sURI)
            dtEnd = GetSharedCalendarTime(oVCalendarProps.EndTime, sURI)

            oVCalendarProps.StartTime = dtStart.ToString("yyyy-MM-dd-HH-mm")
            oVCalendarProps.EndTime = dtEnd.ToString("yyyy-MM-dd-HH-mm")
        Else
            ' For the user's own calendars the strings are parsed with a zero offset and passed on
            ' unchanged.
            dtStart = modTime.GetGMTDateFromString(oVCalendarProps.StartTime, 0, True)
            dtEnd = modTime.GetGMTDateFromString(oVCalendarProps.EndTime, 0, True)

        End If
        ' STARTDATE is taken from dtStart. For shared calendars it is therefore the converted
        ' date, which may differ from the date the client sent.
        newAppointmentStartDate = dtStart.ToString("yyyy-MM-dd")

        oAppointmentItem = New StoreItem

        oAppointmentItem.MessageClass = 2

        ' A missing or empty ID gets a newly generated UID. Otherwise the ID is read again with
        ' the Identifier shape and used as the UID for every save below.
        If MyValue("ID", Nothing, SessionValidation.ArgumentShape.Any) = "" Then
            sNewAppointmentUID = oAppointmentItem.GenerateUID
        Else
            sNewAppointmentUID = MyValue("ID", Nothing, SessionValidation.ArgumentShape.Identifier)
        End If

        oAppointmentItem.Folder = oPOMailbox.RelativePath

        Dim ApptAttendeePartialList As String = ""
        Dim sAttendeeListForOrganizer As String = ""

        Dim iCheckApptPermission As Long = 0


        ' Writing into another mailbox's calendar needs "F" access on that folder's URI, while the
        ' user's own mailbox always passes. On denial the error text is set and iResult stays 0.
        ' This check compares against AUTH_USERNAME, whereas the organizer choice above compares
        ' against SelectedUser.Mailbox.
        If String.Compare(oPOMailbox.Mailbox, Session("AUTH_USERNAME"), True) <> 0 Then

            oSecurity = New Security()
            oSecurity.CurrentUser = gUserName
            oSecurity.CurrentPostoffice = gPostoffice

            If oSecurity.HasAccess(Security.BuildURI(oPOMailbox.Postoffice, oPOMailbox.Mailbox, oPOMailbox.RelativePath), "F") Then
                iCheckApptPermission = 1
            Else
                iCheckApptPermission = 0

                iErrorValue = 1
                sMessageBody = oLanguageTokens.GetTokenValue("[ME_TXT-PermissionDenied]", True)
            End If
        Else
            iCheckApptPermission = 1

        End If

        ' A nonzero Long counts as True here. Only permission 1 reaches the save.
        If iCheckApptPermission Then
            oAppointmentItem.Postoffice = oPOMailbox.Postoffice
            oAppointmentItem.Mailbox = oPOMailbox.Mailbox
            oAppointmentItem.Folder = oPOMailbox.RelativePath
            oAppointmentItem.MessageClass = 2

            ' OpenFolder returning 0 skips the save. iResult then stays 0 and the reply reports
            ' failure with ERROR_VALUE 0.
            If oAppointmentItem.OpenFolder(1) <> 0 Then

                ' A return value of 1 means saved. The organizer's own copy gets "" as its last
                ' argument, while attendee copies below get ApptOrganizer.
                iResult = SaveMessage(oAppointmentItem, _
                                                oPOMailbox.Postoffice, _
                                                oPOMailbox.Mailbox, _
                                                sNewAppointmentUID, _
                                                sDescription, _
                                                sNotes, _
                                                oVCalendarProps.Location, _
                                                ApptAttendees, _
                                                bSendEmailNotice, _
                                                oVCalendarProps.sOptionalAttendees, _
                                                oVCalendarProps.StartTime, _
                                                oVCalendarProps.EndTime, _
                                                oVCalendarProps.sCDOAllDayEvent, _
                                                oVCalendarProps.sCDOBusyStatus, _
                                                oVCalendarProps.sSensitivity, _
                                                oVCalendarProps.ReminderSet, _
                                                oVCalendarProps.sReminderMinutesBeforeStart, _
                                                oVCalendarProps.SenderDisplayName, _
                                                oVCalendarProps.OrganizerEMail, _
                                                strModifiedDateUTC, _
                                                offset, _
                                                sNewAppointmentUID, _
                                                True, _
                                                "")

                ' The folder is closed here because the same StoreItem is re-pointed at each
                ' attendee's mailbox and at the organizer's calendar below.
                oAppointmentItem.CloseFolder()

            End If
        Else
            iErrorValue = 1
            sMessageBody = oLanguageTokens.GetTokenValue("[ME_TXT-PermissionDenied]", True)
        End If


        'end of primary attendee list

        If iResult = 1 Then


            ' The resolved list is split on ";" and each entry is trimmed, so empty pieces from
            ' ";;" or a trailing ";" are skipped.
            Dim arrAttendees() As String = Split(sResolvedAttendeeList, ";")
            Dim sAttendeeEntry As String = ""

            For i As Integer = 0 To UBound(arrAttendees)
                sAttendeeEntry = Trim(arrAttendees(i))

                Dim boolWasSuccessful As Boolean = False

                If Len(sAttendeeEntry) > 0 Then

                    ' boolAllowCreation is a class field. When it is False no copies are made, but
                    ' every non-empty entry is still collected into ApptAttendeePartialList.
                    If boolAllowCreation Then
                        Dim sAttendeeMailbox As String = ResolveAddress(sAttendeeEntry)

                        ' An empty mailbox name from ResolveAddress skips the copy for this entry.
                        If sAttendeeMailbox.Length > 0 Then

                            ' iCheckApptPermission is reused for the attendee's creation mode. A
                            ' result of 0 sets the PermissionDenied text, but iResult stays 1, so
                            ' the reply still succeeds and that text is not written.
                            iCheckApptPermission = GetAppointmentCreationMode(sAttendeeMailbox)

                            If iCheckApptPermission <> 0 Then

                                ' Each copy goes to the attendee's mailbox under the organizer's
                                ' postoffice and the same relative folder path, with the same UID.
                                oAppointmentItem.Postoffice = oPOMailbox.Postoffice
                                oAppointmentItem.Mailbox = sAttendeeMailbox
                                oAppointmentItem.Folder = oPOMailbox.RelativePath
                                oAppointmentItem.MessageClass = 2

                                If oAppointmentItem.OpenFolder(1) <> 0 Then

                                    If SaveMessage(oAppointmentItem, _
                                                                         oPOMailbox.Postoffice, _
                                                                         sAttendeeMailbox, _
                                                                         sNewAppointmentUID, _
                                                                         sDescription, _
                                                                         sNotes, _
                                                                         oVCalendarProps.Location, _
                                                                         ApptAttendees, _
                                                                         bSendEmailNotice, _
                                                                         oVCalendarProps.sOptionalAttendees, _
                                                                         oVCalendarProps.StartTime, _
                                                                         oVCalendarProps.EndTime, _
                                                                         oVCalendarProps.sCDOAllDayEvent, _
                                                                         oVCalendarProps.sCDOBusyStatus, _
                                                                         oVCalendarProps.sSensitivity, _
                                                                         oVCalendarProps.ReminderSet, _
                                                                         oVCalendarProps.sReminderMinutesBeforeStart, _
                                                                         oVCalendarProps.SenderDisplayName, _
                                                                         oVCalendarProps.OrganizerEMail, _
                                                                         strModifiedDateUTC, _
                                                                         offset, _
                                                                         sNewAppointmentUID, _
                                                                         True, _
                                                                         ApptOrganizer) = 1 Then

                                        boolWasSuccessful = True

                                    End If

                                    oAppointmentItem.CloseFolder()
                                End If
                            Else
                                iErrorValue = 1
                                sMessageBody = oLanguageTokens.GetTokenValue("[ME_TXT-PermissionDenied]", True)
                            End If
                        End If

                    End If

                    ' Entries are joined with ";" whether or not a copy was made. The list only
                    ' decides below whether any request mail is sent.
                    If String.IsNullOrEmpty(ApptAttendeePartialList) Then
                        ApptAttendeePartialList = sAttendeeEntry
                    Else
                        ApptAttendeePartialList = ApptAttendeePartialList & ";" & sAttendeeEntry
                    End If

                End If

            Next

        End If

        ' Points the item back at the organizer's calendar so the saved appointment can be looked
        ' up by its UID.
        oAppointmentItem.Postoffice = oPOMailbox.Postoffice
        oAppointmentItem.Mailbox = oPOMailbox.Mailbox
        oAppointmentItem.Folder = oPOMailbox.RelativePath
        oAppointmentItem.MessageClass = 2

        ' AndAlso reopens the folder only after a successful save. iResult then takes the
        ' SelectItem result, so a saved item that cannot be selected turns the reply into a
        ' failure.
        If iResult = 1 AndAlso oAppointmentItem.OpenFolder(1) <> 0 Then

            iResult = oAppointmentItem.SelectItem(sNewAppointmentUID)

            If iResult = 1 Then

                ' Request mail goes out only when a notice was asked for and at least one
                ' non-empty resolved attendee exists. Its result lands in iErrorValue, which the
                ' success reply does not print.
                If bSendEmailNotice Then
                    If ApptAttendeePartialList IsNot Nothing AndAlso ApptAttendeePartialList.Length > 0 Then
                        iErrorValue = SendAppointmentRequest("REQUEST", _
                                                sNewAppointmentUID, _
                                                ApptAttendees, ApptOrganizer, dtStart, dtEnd, oVCalendarProps.bAllDayEvent, _
                                                sDescription, oVCalendarProps.Location, sNotes, offset, oVCalendarProps.ReminderSet, _
                                                oVCalendarProps.sReminderMinutesBeforeStart, "Appointment", oVCalendarProps.OrganizerEMail, _
                                                oAppointmentItem)
                    End If
                End If

            End If

            oAppointmentItem.CloseFolder()
        End If

        ' Opens the BASEELEMENT wrapper that is closed after both the success and the failure
        ' branches.
        Response.Write(BaseElement.Header(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any), "RESULT", ""))

        Dim returnVal As Integer

        If iResult = 1 Then
            Dim MethodFlag As String = "ADD"
            Dim oNotification As CylaTia.Connections.Notify = New CylaTia.Connections.Notify
            Dim sNotifyUID As String
            ' Builds an ADD notification for the new UID in the organizer's folder and sends it to
            ' the WEBMAIL clients of that mailbox.
            sNotifyUID = oNotification.BuildGenericResponseHeader(MethodFlag, "MSG", oPOMailbox.Postoffice, oPOMailbox.Mailbox, oPOMailbox.RelativePath, "", oNotification.FormatDelimitedMessageList(sNewAppointmentUID, ","))
            Dim iSendResult As Integer = oNotification.SendToAllClients(oPOMailbox.Postoffice, oPOMailbox.Mailbox, RelativeFolderPath, "WEBMAIL", sNotifyUID, sNotifyUID.Length)

            Response.Write("<RETURNVALUE>1</RETURNVALUE>" & vbNewLine)
            Response.Write("<UID>" & sNewAppointmentUID & "</UID>" & vbNewLine)
            Response.Write("<MODIFIEDDATE>" & strModifiedDateUTC & "</MODIFIEDDATE>" & vbNewLine)
            Response.Write("<STARTDATE>" & newAppointmentStartDate & "</STARTDATE>" & vbNewLine)

            ' UNRESOLVED is written only when a notice was requested and address resolution
            ' failed. The non-short-circuit And evaluates both sides, which is harmless here.
            If bSendEmailNotice = True And boolResolvedListOK = False Then

                Response.Write("<UNRESOLVED>" & CDATA(sUnresolved) & "</UNRESOLVED>" & vbNewLine)

            End If
            returnVal = 1
        Else

            ' The failure branch reports iResult, which is 0 unless SelectItem returned another
            ' value, together with the error number and text collected above.
            Response.Write("<RETURNVALUE>" & CStr(iResult) & "</RETURNVALUE>" & vbNewLine)
            Response.Write("<ERROR_VALUE>" & iErrorValue & "</ERROR_VALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(sMessageBody) & "</ERROR_DESCRIPTION>")
            returnVal = 0
        End If
        Response.Write("</BASEELEMENT>")
        Return returnVal

    End Function

    'Get the email address of the "From drop-down" depends on the sender lock
    Private Function GetDefaultSender(Optional ByVal iType As Integer = 0, Optional ByVal sActPO As String = "", Optional ByVal sActMail As String = "") As String
        ' Empty or Nothing arguments are replaced by the session's account and user name, so a
        ' call with no arguments gives the signed-in user's default sender for type 0.
        If String.IsNullOrEmpty(sActPO) Then sActPO = Session("AUTH_ACCOUNT")
        If String.IsNullOrEmpty(sActMail) Then sActMail = Session("AUTH_USERNAME")

        Return Mailbox.GetDefaultSender(sActPO, sActMail, iType)
    End Function

    ''' <summary>
    ''' Returns the minutes from PR_START_DATE to PR_END_DATE. For example, 10:00 to 10:45 gives 45.
    ''' A zero or negative span, or any exception while reading or computing, gives 30.
    ''' </summary>
    Private Function GetAppointmentDuration(ByRef oVevent As StoreItem, Optional ByVal PropertyNameSpace As String = "") As Integer
        Dim dtStartTime, dtEndTime As Date
        Dim duration As Integer
        dtStartTime = oVevent.GetProperty(PropertyNameSpace, "PR_START_DATE")
        dtEndTime = oVevent.GetProperty(PropertyNameSpace, "PR_END_DATE")
        duration = 30
        Try
            duration = DateDiff(DateInterval.Minute, dtStartTime, dtEndTime)
            If duration <= 0 Then duration = 30
        Catch ex As Exception
            duration = 30
        End Try
        Return duration
    End Function

#End Region

End Class

End Namespace
