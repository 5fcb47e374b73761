Imports System.Data.OleDb
Imports CylaTia.Administration
Imports CylaTia.Settings
Imports CylaTia.Appointments
Imports CylaTia.Enterprise
Imports CylaTia.Messaging
Imports CylaTia.Enterprise.Recipients
Imports Keyoti.RapidSpellWeb
Imports ARPDev.modTime
Imports System.Globalization
Imports CylaTia.Folders
Imports System.Threading
Imports CylaTia.Clients.Web.Contacts
Imports modLogging


Namespace Mondo
Partial Class Request
    Inherits System.Web.UI.Page

    '--------------------------------------------------------------
    ' DeleteAppointment
    '--------------------------------------------------------------
    Private Sub DeleteAppointment(ByVal psIDs As String, ByVal sRelativeFolder As String, ByVal sAppointmentUID As String, Optional ByVal psFolderURI As String = "", Optional ByVal psOccType As String = "", Optional ByVal psOccurrenceId As String = "")
        ' Deletes one appointment, or one occurrence of a recurring one, and writes the XML
        ' result. It first settles which mailbox, postoffice and folder to use and whether the
        ' user has full ("F") access there. It then finds the item by id or by APPOINTMENTUID,
        ' deletes it or rewrites its vCalendar, and saves. If the logged-in user is the organizer,
        ' it sends a cancellation. The response is written even when access is denied. On success
        ' it also audits the delete and notifies connected clients.
        Dim iReturnValue As Integer
        Dim dateDelimiter() As String
        Dim boolFolderAccess As Boolean
        Dim bOrganizer As Boolean

        'Set Default Culture
        Dim vaCulture As System.Globalization.CultureInfo = Nothing

        ' vaCulture is set to Nothing just above, so this branch runs on every call. Occurrence
        ' dates in psOccurrenceId are therefore always parsed with en-US rules, whatever the
        ' server culture is.
        If vaCulture Is Nothing Then
            vaCulture = New System.Globalization.CultureInfo("en-US")
        End If

        Dim iDeleteResult As Integer
        Dim iErrorValue As Integer
        Dim ColonPosition As Integer
        Dim sId As String
        Dim detailsId As String
        ' This single StoreItem is opened on the resolved folder and reused for every later step:
        ' select, read properties, delete or update, save and close.
        Dim sBuffer As New StoreItem
        Dim sAttendees As String = Nothing
        ' Everything starts as a failure. iDeleteResult stays 0 unless a delete path below sets
        ' it, so any early exit from the store work is reported as RETURNVALUE 0.
        boolFolderAccess = False
        iErrorValue = 0
        Dim iErrorDescription As String = ""
        bOrganizer = False
        Dim sMailbox As String
        Dim sPostoffice As String
        Dim sStartDate As String = ""
        ColonPosition = 0

        ' These start as the selected user's mailbox and postoffice. A non-empty psFolderURI below
        ' replaces them with the mailbox and postoffice named in that URI.
        sPostoffice = SelectedUser.Postoffice
        sMailbox = SelectedUser.Mailbox

        'Check the user has access when working in another user's calendar
        If SelectedUser.Mailbox <> Session("AUTH_USERNAME") Then
            ' Only the mailbox name is compared with the logged-in user name. When they differ,
            ' full access to the target calendar folder is required before anything is touched.
            oSecurity = New Security
            oSecurity.CurrentUser = gUserName
            oSecurity.CurrentPostoffice = gPostoffice

            ' The URI takes the form "SF:postoffice/mailbox" with the folder appended. An empty
            ' folder falls back to Calendar. For example, postoffice "po1", mailbox "user1" and no
            ' folder give AppendRelativePath("SF:po1/user1", "Calendar").
            Dim sCalendarURI As String = CylaTia.Folders.MailFolder.AppendRelativePath("SF:" & sPostoffice & "/" & sMailbox, If(String.IsNullOrEmpty(sRelativeFolder), "Calendar", sRelativeFolder))
            If oSecurity.HasAccess(sCalendarURI, "F") Then
                boolFolderAccess = True
            Else
                boolFolderAccess = False
                ' ERROR_VALUE 1 marks a permission failure. It is sent to the client only when the
                ' delete did not report success.
                iErrorValue = 1
                iErrorDescription = oLanguageTokens.GetTokenValue("[ME_TXT-PermissionDenied]", True)
            End If
        Else
            ' The user's own calendar needs no security lookup.
            boolFolderAccess = True
        End If

        Dim oItemPath As ItemPathDetailsBase
        Dim oAppointments As AppointmentItems
        Dim sSharedURI As String

        ' A folder URI from the client overrides the mailbox, postoffice and folder. When the URI
        ' yields both a mailbox and a postoffice, the access decision made here replaces the one
        ' made above.
        If Not String.IsNullOrEmpty(psFolderURI) Then
            sSharedURI = ""
            oAppointments = New AppointmentItems
            oItemPath = New ItemPathDetailsBase(psFolderURI)
            sMailbox = oItemPath.Mailbox
            sPostoffice = oItemPath.Postoffice

            ' An empty relative path in the URI is written back as Calendar, so sRelativeFolder
            ' and the access URI both use the default.
            If String.IsNullOrEmpty(oItemPath.RelativePath) Then
                oItemPath.RelativePath = "Calendar"
            End If
            sRelativeFolder = oItemPath.RelativePath

            ' `And` evaluates both lengths. If either value is empty, no check is made here and
            ' boolFolderAccess keeps the value from the first check.
            If sMailbox.Length > 0 And sPostoffice.Length > 0 Then
                oSecurity = New Security
                oSecurity.CurrentUser = gUserName
                oSecurity.CurrentPostoffice = gPostoffice

                sSharedURI = CylaTia.Folders.MailFolder.AppendRelativePath("SF:" & sPostoffice & "/" & sMailbox, sRelativeFolder)
                If oSecurity.HasAccess(sSharedURI, "F") Then
                    boolFolderAccess = True
                Else
                    boolFolderAccess = False
                    iErrorValue = 1
                    iErrorDescription = oLanguageTokens.GetTokenValue("[ME_TXT-PermissionDenied]", True)
                End If
            End If
        End If

        ' This covers the case where no URI was given and the caller passed an empty folder.
        If String.IsNullOrEmpty(sRelativeFolder) Then
            sRelativeFolder = "Calendar"
        End If

        'Anything after the pipe symbol is detail information
        dateDelimiter = psIDs.Split(New Char() {"|"c})

        ' Only the first two pipe-separated parts are read. For example, "123|abc" gives sId "123"
        ' and detailsId "abc". Input with no pipe leaves detailsId empty.
        sId = dateDelimiter(0)
        detailsId = String.Empty

        If dateDelimiter.Length > 1 Then
            detailsId = dateDelimiter(1)
        End If

        ' When access was denied, all store work is skipped. The response then carries RETURNVALUE
        ' 0 and the permission-denied text set above.
        If boolFolderAccess = True Then

            sBuffer.Folder = sRelativeFolder
            sBuffer.Postoffice = sPostoffice
            sBuffer.Mailbox = sMailbox

            ' OpenFolder returns nonzero on success. That value stays in iReturnValue and serves
            ' as the "item found" flag when the UID search below succeeds.
            sBuffer.MessageClass = 2 ' appointment
            iReturnValue = (sBuffer.OpenFolder(1))
            If iReturnValue <> 0 Then
                ' With an id, the item is selected directly. With no id, it is located by
                ' APPOINTMENTUID and its ME_ITEM_ID is read into sId, so every later property
                ' read, delete and notification uses that id.
                If Len(sId) > 0 Then
                    iReturnValue = (sBuffer.SelectItem(sId))
                Else
                    'Search By Appointment UID...
                    If sBuffer.SelectItemByField("APPOINTMENTUID", sAppointmentUID) = 1 Then
                        'Get Item ID so it can be deleted..
                        sId = sBuffer.GetProperty("", "ME_ITEM_ID")
                    Else
                        ' Forcing 0 sends a failed UID search to the "appointment does not exist"
                        ' message.
                        iReturnValue = 0
                    End If
                End If

                If iReturnValue <> 0 Then

                    ' The start date is read before any delete, then shifted by GMT_Offset and
                    ' formatted as yyyy-MM-dd for the STARTDATE element. If the item was never
                    ' found, STARTDATE is empty.
                    Dim appointmentStartDate As Date = sBuffer.GetProperty(sId, "PR_START_DATE")
                    appointmentStartDate = modTime.ApplyTimeZoneOffsetToDate(appointmentStartDate, "", GMT_Offset)

                    sStartDate = appointmentStartDate.ToString("yyyy-MM-dd")
                    ' The attendees are read while the item still exists. They become the
                    ' recipient list for the cancellation sent after the delete.
                    sAttendees = sBuffer.GetProperty(sId, "PR_ATTENDEES")
                    Dim sEmailOrganizer As String = Me.GetDefaultSender(0, "", "") 'sender

                    'Work out if the user is the organiser of the event
                    Dim appointmentvCal As String
                    ' The item's vCalendar text drives three things: organizer detection, removal
                    ' of a single occurrence, and the body of the cancellation.
                    Dim organizer As String
                    Dim ValueToMail As String
                    Dim recurrenceId As String

                    Dim objAppt As New AppointmentItem
                    recurrenceId = ""

                    appointmentvCal = sBuffer.GetProperty(sId, "PR_BNP_vCalendar")

                    If Not String.IsNullOrEmpty(appointmentvCal) Then
                        'Get the organizer of the parent Appointment Vcalendar 
                        organizer = objAppt.GetVCALPropVal(appointmentvCal, "ORGANIZER", 0, 0)
                        recurrenceId = objAppt.GetVCALPropVal(appointmentvCal, "RECURRENCE-ID", 0, 0)

                        ColonPosition = InStr(organizer, "MAILTO:", CompareMethod.Text)
                        If ColonPosition <> 0 Then
                            'Get the mailbox from the property...
                            ValueToMail = Mid$(organizer, ColonPosition + Len("MAILTO:"))
                            ' The user counts as organizer only when that address belongs to the
                            ' logged-in account. Deleting someone else's invitation therefore
                            ' sends no cancellation.
                            If CylaTia.Administration.Mailbox.MailboxHasAddress(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), ValueToMail) = True Then
                                bOrganizer = True
                            End If

                        End If
                    Else
                        ' With no vCalendar, there is nothing to build a cancellation from, so the
                        ' organizer flag stays off.
                        bOrganizer = False
                    End If

                    Dim bSendCancelNotice As Boolean = True
                    If bSendCancelNotice Then
                        ' For "occurrence", only one instance of the series is removed and the
                        ' item itself stays. psOccurrenceId is first parsed as a date. If that
                        ' fails, GetDateAndDayOfWeekFromUniqueId decodes it. If both fail, the
                        ' date stays at Date.MinValue.
                        If psOccType = "occurrence" Then
                            Dim exceptionDate As Date = Date.MinValue
                            If modTime.TryParseDate(exceptionDate, psOccurrenceId, vaCulture) = False Then
                                Dim dayOfWeekMask As Integer = 0
                                If Me.GetDateAndDayOfWeekFromUniqueId(psOccurrenceId, exceptionDate, dayOfWeekMask) = False Then
                                    'flag is not day of week mask it is something else
                                    exceptionDate = Date.MinValue
                                End If
                            End If

                            ' Date.MinValue acts as the "no usable date" marker. In that case no
                            ' occurrence is removed and iDeleteResult stays 0, but the folder is
                            ' still saved and closed below.
                            If exceptionDate > Date.MinValue Then
                                ' SpecifyKind only labels the parsed value as local time. The
                                ' clock value is not shifted.
                                exceptionDate = Date.SpecifyKind(exceptionDate, DateTimeKind.Local)

                                Dim instanceProps As New AppointmentItem.AppointmentItemInstanceProps
                                instanceProps.OriginalStartDate = exceptionDate
                                ' A nonzero return from DeleteOccurrence counts as success. The
                                ' vCalendar string is then written back to the item and the
                                ' modified date is stamped in UTC, so the series remains in the
                                ' folder with one fewer instance.
                                If AppointmentItem.DeleteOccurrence(appointmentvCal, instanceProps, sPostoffice, sMailbox, 0) <> 0 Then
                                    iDeleteResult = 1
                                Else
                                    iDeleteResult = 0
                                End If

                                sBuffer.SetProperty(sId, "PR_BNP_vCalendar", appointmentvCal, -1)
                                sBuffer.SetProperty(sId, "ME_ITEM_MODIFIEDDATE", DateTime.UtcNow, -1)
                            End If

                        Else
                            ' A whole-item delete stores DeleteItem's return directly. The
                            ' response below treats only the value 1 as success.
                            iDeleteResult = (sBuffer.DeleteItem(sId))
                        End If

                        'write to database
                        sBuffer.Save(1)
                        ' The cancellation is sent after the save. Its note is "Cancelled: "
                        ' followed by the SUMMARY value, and it uses the vCalendar as it stands at
                        ' this point, which after an occurrence delete is the rewritten one. The
                        ' send result is not reported to the client.
                        If bOrganizer = True Then
                            Dim strSubject As String = AppointmentItem.GetVCALPropertyValueAsUTF8(appointmentvCal, "SUMMARY", "")
                            Dim strNote As String = "Cancelled: " & strSubject
                            Dim strCancelVcal As String = AppointmentItem.GetCancelVCal(appointmentvCal, strNote, sBuffer)
                            iReturnValue = Me.SendVCAL(strCancelVcal, sEmailOrganizer, sAttendees, 3)
                        End If
                        'closing folder
                        iReturnValue = (sBuffer.CloseFolder())
                    Else
                        iErrorDescription = oLanguageTokens.GetTokenValue("[ME_TXT-FailedToDeleteAppointment]", True)
                    End If
                Else
                    'Item is not available or accessible for this user OR we could not find the item.
                    iErrorDescription = oLanguageTokens.GetTokenValue("[ME_TXT-AppointmentDoesNotExist!]", True)
                End If
            Else
                'folder not available or accessible by this user
                iErrorDescription = oLanguageTokens.GetTokenValue("[ME_TXT-AppointmentDoesNotExist!]", True)
            End If
        End If

        ' The response is always a header element, RETURNVALUE and STARTDATE, then either the
        ' error pair or the audit and notify work, then a closing BASEELEMENT tag.
        Response.Write(WebRequest.BaseElement.Header(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Any), "RESULT", ""))

        Response.Write("<RETURNVALUE>" & iDeleteResult & "</RETURNVALUE>")
        Response.Write("<STARTDATE>" & sStartDate & "</STARTDATE>")

        ' Only exactly 1 counts as success. iErrorValue stays 0 except on a permission failure, so
        ' a missing item reports ERROR_VALUE 0 with a description.
        If iDeleteResult <> 1 Then
            Response.Write("<ERROR_VALUE>" & iErrorValue & "</ERROR_VALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(iErrorDescription) & "</ERROR_DESCRIPTION>")
        Else
            Try
                If Not String.IsNullOrEmpty(sId) Then
                    ' The item count is the number of commas plus one. For example, "a,b,c" has 2
                    ' commas and counts as 3. Any audit exception is swallowed, so the response
                    ' still completes.
                    Dim Count As Integer = CountCharacter(sId, ","c) + 1
                    Dim sdelMessageSent As String = "WEBMAIL DELETE processed " & Count & " items in Calendar"
                    AuditEntry(30, SelectedUser.Postoffice, SelectedUser.Mailbox, sdelMessageSent, 5, 3)
                End If
            Catch e As Exception
                ' Audit Failed, don't halt the system 
            End Try

            'Let any connected clients know about the deletion
            Dim CommandCode As String = "DEL"

            ' The DEL notification goes to all clients of SelectedUser's mailbox with the folder
            ' label "Calendar" and the deleted id list.
            Dim oConnector As New Connections.Notify
            Dim responseHeader As String = oConnector.BuildGenericResponseHeader(CommandCode, "MSG", SelectedUser.Postoffice, SelectedUser.Mailbox, "Calendar", "", oConnector.FormatDelimitedMessageList(sId, ","))
            iReturnValue = oConnector.SendToAllClients(SelectedUser.Postoffice, SelectedUser.Mailbox, RelativeFolderPath, "WEBMAIL", responseHeader, responseHeader.Length)
        End If

        ' This closes the element opened by the header written above.
        Response.Write("</BASEELEMENT>")

    End Sub

    '--------------------------------------------------------------
    'Purpose    : Count the occurrences of a character in a string
    'Inputs     : value     - string
    '           : ch        - character to find
    'Outputs    : number of occurrences
    '--------------------------------------------------------------
    Public Function CountCharacter(ByVal value As String, ByVal ch As Char) As Integer
        ' Each character is compared once, so an empty string gives 0. For example, "1,2,3" with
        ' ',' gives 2. The only caller checks that its id is non-empty before calling.
        Dim cnt As Integer = 0
        For Each c As Char In value
            If c = ch Then cnt += 1
        Next
        Return cnt
    End Function

    '--------------------------------------------------------------
    'Purpose    : Delete the contacts
    'Inputs     : Item IDs
    'Outputs    : 
    'Modifies   : 
    'Note       : 
    '--------------------------------------------------------------
    Private Sub DeleteContact(ByVal psIDs As String, ByVal pRelativeFolder As String)
        ' Deletes contacts from a comma-separated id list in a single folder. Each id gets its own
        ' access check, delete, save and CONTACT element, and successful deletes are counted for
        ' the audit entry. If the folder cannot be opened, only an empty BASEELEMENT is written.
        Dim iReturnValue As Integer
        Dim aIds() As String
        Dim sId As String
        Dim sBuffer As New StoreItem
        Dim boolFolderAccess As Boolean = False

        Dim currentPurgeCount As Integer
        Dim sdelMessageSent As String

        ' Empty input gives one empty id, and that id still goes through the loop. A duplicate id
        ' is processed once per occurrence.
        aIds = psIDs.Split(",")

        ' VB treats Nothing = "" as True, so a Nothing folder reaches the default without error
        ' even though `Or` evaluates both sides.
        If (pRelativeFolder Is Nothing) Or (pRelativeFolder = "") Then
            pRelativeFolder = "Contacts"
        End If
        sBuffer.Folder = pRelativeFolder
        sBuffer.Postoffice = SelectedUser.Postoffice
        sBuffer.Mailbox = SelectedUser.Mailbox

        sBuffer.MessageClass = 1 ' contacts
        iReturnValue = (sBuffer.OpenFolder(1))

        ' The element is opened before the folder result is checked, so the client always receives
        ' a matched BASEELEMENT pair.
        Response.Write("<BASEELEMENT SCHEMA=""RESULT"" METHOD=""DELETE-CONTACT"">")
        If iReturnValue <> 0 Then

            ' One Try covers the whole loop and the audit. An exception on any id ends the loop
            ' and skips the audit, but CloseFolder below still runs because it sits after End Try.
            Try
                currentPurgeCount = 0
                For Each sId In aIds

                    Response.Write("<CONTACT ID=""" & sId & """>" & vbCrLf)

                    'Check user has access to the folder the item is deleted from...
                    boolFolderAccess = HasFolderDeleteAccess(pRelativeFolder)

                    ' The same folder is checked again for every id, so each CONTACT element
                    ' carries its own access result.
                    If boolFolderAccess = True Then
                        ' Save runs after every delete attempt, whether it succeeded or not.
                        iReturnValue = (sBuffer.DeleteItem(sId))
                        'write to database
                        sBuffer.Save(1)

                        ' Only successful deletes are counted and notified. Each notification
                        ' carries that single id under the folder label "Contacts".
                        If iReturnValue <> 0 Then
                            currentPurgeCount = currentPurgeCount + 1

                            Dim oConnector As New Connections.Notify
                            Dim CommandCode As String = "DEL"

                            Dim responseHeader As String = oConnector.BuildGenericResponseHeader(CommandCode, "MSG", SelectedUser.Postoffice, SelectedUser.Mailbox, "Contacts", "", oConnector.FormatDelimitedMessageList(sId, ","))
                            iReturnValue = oConnector.SendToAllClients(SelectedUser.Postoffice, SelectedUser.Mailbox, RelativeFolderPath, "WEBMAIL", responseHeader, responseHeader.Length)

                            ' A literal 1 is written because iReturnValue has just been
                            ' overwritten by the notify result.
                            Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)
                        Else
                            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                        End If
                    Else
                        Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                        Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                    End If
                    Response.Write("</CONTACT>" & vbCrLf)
                Next

                ' The audit text names the folder actually used. For example, 3 successful deletes
                ' in Contacts give "WEBMAIL DELETE processed 3 items in Contacts".
                sdelMessageSent = "WEBMAIL DELETE processed " & currentPurgeCount & " items in " & pRelativeFolder

                AuditEntry(30, SelectedUser.Postoffice, SelectedUser.Mailbox, sdelMessageSent, 5, 3)
            Catch e As Exception
                ' Audit Failed, don't halt the system 
            End Try
            iReturnValue = (sBuffer.CloseFolder())
        End If

        Response.Write("</BASEELEMENT>")

    End Sub

    '--------------------------------------------------------------
    ' Purpose : Delete items
    ' Inputs  :
    ' Outputs :
    ' Notes   :
    '--------------------------------------------------------------
    Private Sub DeleteItem(ByVal psIDs() As String, ByVal sRelativeFolder As String, ByVal psModule As String)
        ' Deletes items from an id array in one folder, which defaults to Tasks. psModule names
        ' the output elements. Empty ids are skipped silently, and each remaining id is
        ' access-checked, deleted, saved and notified.
        Dim iReturnValue As Integer
        Dim sId As String
        Dim iNotifyResult As Integer

        Dim sBuffer As New StoreItem

        Dim currentPurgeCount As Integer
        Dim sdelMessageSent As String

        If (sRelativeFolder Is Nothing) Or (sRelativeFolder = "") Then
            sRelativeFolder = "Tasks"
        End If
        sBuffer.Folder = sRelativeFolder
        sBuffer.Postoffice = SelectedUser.Postoffice
        sBuffer.Mailbox = SelectedUser.Mailbox

        sBuffer.MessageClass = 3 ' tasks
        iReturnValue = (sBuffer.OpenFolder(1))

        currentPurgeCount = 0

        ' With psModule "TASK", this writes SCHEMA="TASKS" METHOD="DELETE-TASK", and each id is
        ' wrapped in a <TASK ID="..."> element.
        Response.Write("<BASEELEMENT SCHEMA=""" & psModule & "S"" METHOD=""DELETE-" & psModule & """>")

        For Each sId In psIDs
            If (sId Is Nothing) Or (sId.Length <= 0) Then
                Continue For
            End If

            Response.Write("<" & psModule & " ID=""" & sId & """>")

            ' Check if this user has access on this folder
            If HasFolderDeleteAccess(sRelativeFolder) = True Then
                ' Unlike DeleteContact, Save runs only after a successful delete. RETURNVALUE then
                ' echoes Save's result; after a failed delete it echoes DeleteItem's 0.
                iReturnValue = (sBuffer.DeleteItem(sId))
                If iReturnValue <> 0 Then

                    currentPurgeCount = currentPurgeCount + 1
                    iReturnValue = (sBuffer.Save(1))

                    Dim CommandCode As String = "DEL"
                    Dim oConnector As New Connections.Notify

                    Dim responseHeader As String = oConnector.BuildGenericResponseHeader(CommandCode, "MSG", SelectedUser.Postoffice, SelectedUser.Mailbox, "Tasks", "", oConnector.FormatDelimitedMessageList(sId, ","))
                    ' The notify result is kept in its own variable so it does not replace the
                    ' value written to RETURNVALUE.
                    iNotifyResult = oConnector.SendToAllClients(SelectedUser.Postoffice, SelectedUser.Mailbox, RelativeFolderPath, "WEBMAIL", responseHeader, responseHeader.Length)

                End If
                Response.Write("<RETURNVALUE>" & iReturnValue & "</RETURNVALUE>")
            Else
                ' No Access, return an error to the user
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]", True)) & "</ERROR_DESCRIPTION>")
            End If

            Response.Write("</" & psModule & ">")
        Next

        ' The folder is closed before the audit. The audit text always says "Tasks", whatever the
        ' folder or psModule is.
        iReturnValue = (sBuffer.CloseFolder())

        Try
            sdelMessageSent = "WEBMAIL DELETE processed " & currentPurgeCount & " items in Tasks"
            AuditEntry(30, SelectedUser.Postoffice, SelectedUser.Mailbox, sdelMessageSent, 5, 3)
        Catch e As Exception
            ' Audit Failed, don't halt the system 
        End Try

        Response.Write("</BASEELEMENT>")

    End Sub
    ''' <summary>
    ''' This overload keeps callers that have no module name on the TASK element names.
    ''' </summary>
    Private Sub DeleteItem(ByVal psIDs() As String, ByVal sRelativeFolder As String)

        DeleteItem(psIDs, sRelativeFolder, "TASK")

    End Sub

    '--------------------------------------------------------------
    ' Purpose : Checks full access on the folder of the selected
    '           user that items are deleted from
    '--------------------------------------------------------------
    Private Function HasFolderDeleteAccess(ByVal sRelativeFolder As String) As Boolean
        ' Returns whether items may be deleted from the folder. For the user's own mailbox, the
        ' request's URI argument is checked as given. For another mailbox or postoffice, an SF:
        ' URI is built from the selected user and the folder.
        Dim sURI As String = CStr(MyValue("URI", Nothing, SessionValidation.ArgumentShape.Any))

        oSecurity = New Security
        oSecurity.CurrentUser = gUserName
        oSecurity.CurrentPostoffice = gPostoffice

        ' `OrElse` stops at the first difference. A differing postoffice alone is enough to build
        ' the shared URI.
        If SelectedUser.Mailbox <> gUserName OrElse SelectedUser.Postoffice <> gPostoffice Then
            sURI = CylaTia.Folders.MailFolder.AppendRelativePath("SF:" & SelectedUser.Postoffice & "/" & SelectedUser.Mailbox, sRelativeFolder)
        End If

        ' A missing or empty URI is treated as allowed. This only happens for the user's own
        ' mailbox, because the other branch always builds a URI.
        If String.IsNullOrEmpty(sURI) Then
            Return True
        End If

        Return oSecurity.HasAccess(sURI, "F")
    End Function

    '--------------------------------------------------------------
    ' CDATA - Adds CDATA tags around the specified string
    ' Inputs: psText    - the XML text
    '         piType    - the field type
    ' Outputs: XML encapsulated in CDATA tags
    '--------------------------------------------------------------
    Private Function CDATA(ByVal psText As String, Optional ByVal piType As Long = 0) As String
        ' Every piType value, 2 included, produces the same WebRequest.CDATA output.
        Select Case piType
            Case 2
                CDATA = WebRequest.CDATA(psText)
            Case Else
                CDATA = WebRequest.CDATA(psText)
        End Select
    End Function

    '--------------------------------------------------------------
    'Purpose    : Specifically redefine some xml chars to other
    'Inputs     : pData - string encoded
    'Outputs    : pData - encoded
    'Modifies   : 
    'Note       : 
    '--------------------------------------------------------------
    Private Function MyXMLEncode(ByVal pData As String) As String
        ' The ampersand is replaced first so that the entities added for < and > are not escaped a
        ' second time. For example, "a<b&c" becomes "a&lt;b&amp;c". Quotes pass through unchanged.
        MyXMLEncode = pData
        MyXMLEncode = Replace(MyXMLEncode, "&", "&amp;")
        MyXMLEncode = Replace(MyXMLEncode, "<", "&lt;")
        MyXMLEncode = Replace(MyXMLEncode, ">", "&gt;")
    End Function

    ' -------------------------------------------------
    '  GetSharedPrefix
    '  Purpose: This function decodes a shared
    '           path (eg, inbox\folder) and returns
    '           the part from the second separator on.
    ' -------------------------------------------------
    Private Function GetSharedPrefix(ByVal pfolderName As String) As String
        ' Slashes are turned into backslashes, then the second backslash is located, and the
        ' result starts at it. For example, "shared/user/Inbox/Sub" becomes "\Inbox\Sub". With
        ' fewer than two separators, InStr returns 0 and "\Inbox" is returned.
        Dim iPos As Integer
        Dim Results As String = ""

        pfolderName = Replace(pfolderName, "/", "\")

        iPos = InStr(pfolderName, "\")
        iPos = InStr(iPos + 1, pfolderName, "\")

        If iPos > 0 Then
            Results = Mid(pfolderName, iPos)
        Else
            Results = "\Inbox"
        End If

        Return Results
    End Function

    ''' <summary>
    ''' Copies the session credentials into the page globals and sets SelectedUser from sURI. It
    ''' returns 1 in every case except one: a non-public SF: mailbox, with sharing licensed, where
    ''' read access is denied. That case returns 0 and leaves SelectedUser.Mailbox as it was.
    ''' </summary>
    Public Function CheckAccess(ByVal sURI As String) As Long

        Dim iReturnValue As Long

        iReturnValue = 1

        gUserName = Session("AUTH_USERNAME")
        gPostoffice = Session("AUTH_ACCOUNT")
        ' An empty AUTH_ACCOUNT falls back to the POSTOFFICE session value.
        If gPostoffice = "" Then
            gPostoffice = Session("POSTOFFICE")
        End If
        gPassword = Session("AUTH_PASSWORD")

        If Not String.IsNullOrEmpty(sURI) Then
            ' If we specify the URI we assume the Email and Folder name is specified.
            SelectedUser.Postoffice = gPostoffice
            ' The URI is stored as a query fragment. For example, "SF:po1/user1/Calendar" gives
            ' "URI=SF:po1/user1/Calendar&".
            gURI = "URI=" & sURI & "&"

            Dim oItemPath As ItemPathDetailsBase
            oSecurity.CurrentPostoffice = gPostoffice
            oSecurity.CurrentUser = gUserName

            ' The prefix check ignores case because the URI is upper-cased with invariant rules.
            If sURI.ToUpperInvariant().StartsWith("SF:") Then
                oItemPath = New ItemPathDetailsBase(sURI)

                ' For $PUBLIC, the mailbox stays unchanged and the call succeeds with no access
                ' check.
                If oItemPath.Mailbox = "$PUBLIC" Then
                    iReturnValue = 1
                Else
                    ' Without a sharing licence, an SF: URI quietly falls back to the user's own
                    ' mailbox and still returns 1.
                    If CylaTia.Administration.Licensing.AllowSharing() Then
                        ' Read ("R") access is enough to select another mailbox. The postoffice
                        ' stays the logged-in one set above, whatever the URI names.
                        If oSecurity.HasAccess(sURI, "R") Then
                            SelectedUser.Mailbox = oItemPath.Mailbox
                        Else
                            iReturnValue = 0
                        End If
                    Else
                        SelectedUser.Mailbox = gUserName
                        SelectedUser.Postoffice = gPostoffice
                    End If
                End If
            Else
                SelectedUser.Mailbox = gUserName
                SelectedUser.Postoffice = gPostoffice
            End If
        Else
            SelectedUser.Mailbox = gUserName
            SelectedUser.Postoffice = gPostoffice
        End If

        Return iReturnValue

    End Function

    '--------------------------------------------------------------
    ' Purpose : IsServiceEnabled
    '           Determines if a service is enabled for this
    '           deployment.
    ' Inputs  : psService - the service to check
    '           psPostOfficeName - the postoffice
    ' Outputs :
    ' Notes   :
    '--------------------------------------------------------------
    Private Function IsServiceEnabled(ByRef psService As String, ByRef psPostOfficeName As String) As Boolean

        ' Only a GetServiceStatus result of 1 enables the service. Any other value, or any
        ' exception (which is logged), gives False.
        Try
            'Create a new instance of the interface class to check user rights.
            Dim oMyFeaturesInterface As Features
            oMyFeaturesInterface = New Features

            'Check for error, if an unreported error has occured then to be safe we will not perform the required action
            If Err.Number <> 0 Then
                Return False
            End If

            ' Call interface
            Select Case oMyFeaturesInterface.GetServiceStatus(psService, psPostOfficeName)
                Case 1
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As Exception
            modLibrary.LogException(ex, "CylaTia", "")
            Return False
        End Try

    End Function


    '--------------------------------------------------------------
    'Function   : do_Login
    'Purpose    : Validates the login
    'Inputs     : psUserName - username
    '           : psPassword - password
    'Outputs    : 1 on success, 0 or -1 on failure
    'Modifies   : 
    'Note       : 
    '--------------------------------------------------------------
    Private Function do_Login(ByVal psUserName As String, ByVal psPassword As String) As Long
        ' Returns -1 for an empty password, an unknown user or a password mismatch. Returns 0 for
        ' a country block, a disabled service or a missing user name. Returns 1 only after the
        ' session, folders and tokens are set up. IntruderLogOutcome runs on every failure path.
        Dim sPostoffice As String = ""
        If psPassword.Length = 0 Then
            IntruderLogOutcome()
            Return -1
        End If

        ' Instantiate login object
        Dim oLogin As CylaTia.Login = New CylaTia.Login
        ' The login object is given blank fields and Status 1 before ValidateLogin. The check
        ' below compares the supplied password with whatever Password the object holds afterwards.
        With oLogin
            .UserName = psUserName
            .Password = psPassword
            .Description = ""
            .Account = ""
            .Rights = ""
            .Status = 1
        End With

        Dim iLoginResults As Long = oLogin.ValidateLogin
        If iLoginResults = -1 Then
            ' Username in incorrect, wait to avoid dictionary attack
            IntruderLogOutcome()
            Return -1
        End If


        If psPassword <> oLogin.Password Then
            IntruderLogOutcome()
            Return -1
        End If

        Dim idomain_pos As Integer = InStr(1, oLogin.UserName, "@")
        Dim iStatus As Long = oLogin.Status
        Dim userName As String = String.Empty

        If idomain_pos > 0 And iLoginResults = 1 And Len(psUserName) > 0 Then

            ' We have a fully qualified user, but the requirement here is
            ' to strip off the domain and set it in a separate variable so
            ' that we use it to create email addresses
            ' --------------------------------------------------------------

            userName = Left(oLogin.UserName, idomain_pos - 1)

            ' stores login in the session, this is used to validate requests
            ' --------------------------------------------------------------

            Session("AUTH_USERNAME") = userName
            Session("AUTH_PASSWORD") = oLogin.Password
            Session("AUTH_RIGHTS") = oLogin.Rights
            sPostoffice = oLogin.Account
        Else
            ' Here the failure is only logged. The flow continues to the country and final checks
            ' below.
            IntruderLogOutcome()
        End If

        If iLoginResults = 1 Then
            ' First try and get the IP address of the user logging on
            Dim sIp As String
            ' A forwarded client address is preferred, and REMOTE_ADDR is used only when that
            ' header is absent or empty.
            sIp = Request.ServerVariables("HTTP_X_FORWARDED_FOR")
            If String.IsNullOrEmpty(sIp) Then
                sIp = Request.ServerVariables("REMOTE_ADDR")
            End If
            If Not String.IsNullOrEmpty(sIp) Then
                ' Lookup the IP to get the country
                Session("Country_Code") = CylaTia.Administration.SystemOption.GetCountryCodeByIPAddress(sIp)
            End If

            ' The country is checked only when a code was found. A result of 0 from
            ' CountryIsPermitted is audited as event 27 and sets iLoginResults to 0, which skips
            ' the success block below.
            If Not String.IsNullOrEmpty(Session("Country_Code")) Then
                ' Check that this country is enabled for logon
                If CylaTia.Administration.SystemOption.CountryIsPermitted(Session("Country_Code"), oLogin.Account, userName, "Login") = 0 Then
                    'Audit tracking, Access Denied due to country restrictions
                    Dim strdeniedMessage As String = "WEBMAIL LOGIN-Access from this region is denied. ClientIP=" & sIp & ", Country=" & Session("Country_Code")
                    AuditEntry(27, sPostoffice, userName, strdeniedMessage, 5, 2)
                    iLoginResults = 0
                End If
            End If
        End If

        ' This is the final gate. The account from the login becomes both AUTH_ACCOUNT and
        ' POSTOFFICE before the service check.
        If iLoginResults = 1 And Len(psPassword) > 0 And Len(psUserName) > 0 Then

            Session("AUTH_ACCOUNT") = sPostoffice
            Session("POSTOFFICE") = sPostoffice

            Session("VALID") = True

            If Me.IsServiceEnabled(Session("POSTOFFICE"), Session("AUTH_USERNAME")) Then
                ' Audit successful login
                LogAction(1L, "SYS-LOGIN", Session("POSTOFFICE"), Session("AUTH_USERNAME"), "", 0, 0)

                'Create default Folders
                Dim oNewFolders As MailFolders
                oNewFolders = New MailFolders

                ' A root path cached in the session from an earlier call is passed in. The value
                ' after InitialiseFolders is cached back for later calls.
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oNewFolders.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If

                oNewFolders.InitialiseFolders(Session("POSTOFFICE"), Session("AUTH_USERNAME"), Session("AUTH_PASSWORD"))
                Session("POSTOFFICE_ROOT_PATH") = oNewFolders.PostofficeRootPath

                oNewFolders = Nothing

                WebRequest.SetSessionKey(Request, Response, Session, False)

                'Version 4.0: When user logs in successfully, generate a random token and save it into the Session[].  
                'Every subsequent call/postback must include this value in its HTTP request
                Session("ME_VALIDATIONTOKEN") = System.Guid.NewGuid().ToString()

                'Code to allow the user to "remember" their login.
                Dim rememberme As Boolean = False

                ' Remember-me is on only when chkRemember equals "on" in any case, for example
                ' "ON". Otherwise the remember cookie is expired immediately.
                Dim sCheck As String = CStr(MyValue("chkRemember", Nothing, SessionValidation.ArgumentShape.Any))
                Dim sLanguage As String = CStr(MyValue("ddlLanguages", Nothing, SessionValidation.ArgumentShape.Any))
                Dim sSkins As String = CStr(MyValue("ddlSkins", Nothing, SessionValidation.ArgumentShape.Any))
                rememberme = If(String.IsNullOrEmpty(sCheck), False, sCheck.ToLowerInvariant() = "on")

                If (rememberme) Then
                    CylaTia.Login.RememberLogin(Response, psUserName, sLanguage, sSkins)
                Else
                    Response.Cookies("MEWebMail-Mondo").Expires = DateTime.UtcNow
                End If

                Return 1

            Else

                IntruderLogOutcome()
                Return 0

            End If

        End If

        ' This is reached when the result is no longer 1, or when the user name or password is
        ' empty.
        IntruderLogOutcome()
        Return 0

    End Function

    '--------------------------------------------------------------
    'Purpose    : Render date
    'Inputs     : pDate
    '           : Timezone
    'Outputs    : string sconvertDate 
    'Modifies   : 
    'Note       : 
    '--------------------------------------------------------------
    Private Function RenderDate(ByVal pDate As Date, ByVal pTimeZone As String) As String
        ' The date is shifted to pTimeZone and formatted with a 12-hour clock and AM/PM, then the
        ' weekday name, the day without a leading zero, the abbreviated month and a four-digit
        ' year, all in the thread's current culture.
        Dim sConvertDate As String = ""

        Dim IsRender As Boolean = IsDate(pDate)
        If IsRender = True Then
            pDate = ARPDev.modTime.ApplyTimeZoneToDate(pDate, pTimeZone)
            sConvertDate = pDate.ToString("hh:mm tt dddd, d MMM yyyy")
        Else
            sConvertDate = ""
        End If

        Return sConvertDate
    End Function

    '--------------------------------------------------------------
    'Purpose    : Applies the time zone offset to all day events
    'Inputs     : pDataview, pGMTOffset, psColumnName
    'Outputs    : 1 on success, 0 on failure
    'Modifies   : 
    'Note       : 
    '--------------------------------------------------------------
    Private Function setCalendarAllDayEventTime(ByRef pDataview As DataView, ByVal pGMTOffset As Long, _
                                                Optional ByVal psColumnName As String = "StartDate") As Integer
        ' A missing view returns 0. Each row flagged AllDayEvent has its psColumnName value
        ' shifted in place through the row, which changes the underlying table. The first
        ' exception is logged and returns 0, and rows already shifted stay shifted. An empty view
        ' returns 1.
        If IsNothing(pDataview) Then
            Return 0
        End If

        Dim iItem As Integer

        Dim iItemCount As Integer = pDataview.Count

        iItem = 0

        Dim sStoredate As Date

        For iItem = 0 To iItemCount - 1
            Try
                With pDataview
                    If .Item(iItem).Row("AllDayEvent") = True Then ' All Day Event...
                        'We need to apply the timezone offset in order to see if the time has changed
                        sStoredate = .Item(iItem).Row(psColumnName)

                        ' The offset is passed as text. For example, -120 becomes "-120".
                        .Item(iItem).Row(psColumnName) = ARPDev.modTime.ApplyTimeZoneToDate(sStoredate, pGMTOffset.ToString())
                    End If
                End With
            Catch exp As Exception
                modLibrary.LogException(exp, "CylaTia", "")
                Return 0
            End Try
        Next

        Return 1
    End Function


    '--------------------------------------------------------------
    'Purpose    : This function handles the sorting of the data
    'Inputs     : sortExpression Direction and DataView 
    'Outputs    : 
    'Modifies   : 
    'Note       : 
    '--------------------------------------------------------------
    Private Function setCalendarDataSorting(ByRef pDataview As DataView, Optional ByVal piGMTOffset As Long = 0, _
                                            Optional ByVal psSortExpression As String = "StartDate", _
                                            Optional ByVal psSortDirection As String = "Asc") As Integer

        ' The offset is negated before the all-day rows are shifted, so a piGMTOffset of 60 shifts
        ' them by -60. The shift's return value is ignored, and the sort, for example "StartDate
        ' Asc", is applied regardless.
        If IsNothing(pDataview) Then
            Return 0
        End If
        With pDataview
            'Check all day events...
            setCalendarAllDayEventTime(pDataview, -piGMTOffset, "StartDate")

            'Set Sorting of the data....
            .Sort = psSortExpression & " " & psSortDirection

        End With

        Return 1

    End Function

End Class
End Namespace
