' Handles appointment requests for the selected user's mailbox. It accepts, tentatively accepts or
' declines an invitation, stores the calendar data carried by a notification message, and reports
' free/busy data for a list of attendees. Each reply handler gets a vCalendar text from either a
' calendar item's stored property or a message attachment. It then looks the appointment up in the
' Calendar folder by its UID, updates or creates it, and mails a response vCalendar to the
' organizer through SendVCAL. The handlers read the mailbox identity from SelectedUser and also
' use the page's RelativeFolderPath and GMT_Offset. Each one writes its outcome to the response as
' an XML element that ends with a RETURNVALUE and a closing BASEELEMENT tag.
Imports ARPDev.modStrings
Imports CylaTia.Clients.Web
Imports CylaTia.Messages
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.Data
Imports System.Web.UI.WebControls
Imports CylaTia.Appointments
Imports CylaTia.Contacts
Imports CylaTia.Administration
Imports Gma.QrCodeNet.Encoding.Net35

Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page

#Region "Appointments"

    ''' <summary>
    ''' Loads the message named by the ID argument from the current folder and takes its first
    ''' vCalendar block. It stores that block in the Calendar folder, updating the item whose UID
    ''' matches or creating a new one. When AllResponses is True it also sends a response of type 2
    ''' to the organizer. The outcome reaches the caller only through the XML written to the
    ''' response. RETURNVALUE is 0 when the message cannot be loaded, holds no vCalendar or the
    ''' Calendar folder cannot be opened, because ApptResult then keeps its default.
    ''' </summary>
    Private Function SendNotification(Optional ByVal AllResponses As Boolean = True,
                                      Optional ByVal ResolveBookMsg As String = "") As Integer

        Dim iResult As Long
        Dim ApptResult As Long
        Dim oCharSet As System.Text.Encoding = Nothing
        Dim oMsg As New CylaTia.Messages.MailMessage
        oMsg.Postoffice = SelectedUser.Postoffice
        oMsg.UserName = SelectedUser.Mailbox
        oMsg.Password = gPassword
        oMsg.MessageID = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.ItemID))
        oMsg.RelativeFolderPath = RelativeFolderPath

        ' Get the appointment details from the appointment item
        If oMsg.GetMessage(True, True, False, True, True, True, (Common.GetBlockRemoteImages() = 1), "") Then

            If Not String.IsNullOrEmpty(oMsg.CharSet) Then
                If oMsg.CharSet.ToLower.Contains("utf-8") Then
                    oCharSet = System.Text.Encoding.UTF8
                End If
            End If

            Dim VCAL As String
            VCAL = oMsg.GetFirstVCalendar

            ' An empty result from GetFirstVCalendar skips all calendar work, which leaves
            ' ApptResult at 0 for the response written below.
            If String.IsNullOrEmpty(VCAL) Then
                ' do nothing
            Else

                Dim oAppt As New CylaTia.Appointments.AppointmentItem
                oAppt.Postoffice = SelectedUser.Postoffice
                oAppt.Mailbox = SelectedUser.Mailbox
                oAppt.RelativeFolderPath = RelativeFolderPath

                Dim sApptMEID As String
                ' The UID links this vCalendar to an item already in the Calendar folder;
                ' SelectItemByField below matches it against the APPOINTMENTUID field.
                Dim UID As String = Appointments.AppointmentItem.GetVCALPropVal(VCAL, "UID", 0, 0)

                Dim oStore As New StoreItem
                oStore.Postoffice = SelectedUser.Postoffice
                oStore.Mailbox = SelectedUser.Mailbox
                oStore.Folder = "Calendar"
                oStore.MessageClass = 2

                ' Cleared so that a failed UID lookup leaves an empty item ID, which selects the
                ' create path below.
                sApptMEID = ""
                iResult = 0

                If oStore.OpenFolder(1) Then

                    ' Get the reference to the matching appointment ID
                    If oStore.SelectItemByField("APPOINTMENTUID", UID) = 1 Then
                        sApptMEID = oStore.GetProperty("", "ME_ITEM_ID")
                    End If

                    ' If no stored item has this UID, a new appointment is created; otherwise the
                    ' existing item is rewritten through its item ID.
                    If sApptMEID = "" Then
                        ApptResult = oAppt.CreateAppointmentFromString(VCAL, iResult, 0, "", GMT_Offset)
                    Else
                        ApptResult = oAppt.UpdateAppointmentByString(VCAL, iResult, 0, sApptMEID, GMT_Offset)
                        ' An update result of 2 is folded into 1, so callers see the same value
                        ' for both outcomes.
                        If ApptResult = 2 Then
                            ApptResult = 1
                        End If
                    End If

                    If AllResponses Then

                        ' Respond to user

                        Dim InStringPos As Integer = 0
                        Dim status As String = GetDefaultSender(0, "", "")

                        Dim sEmail As String
                        Dim sFrom As String
                        Dim sToEmail As String
                        Dim sToAddress As String

                        Dim originalsubject As String = Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(VCAL, "SUMMARY", "")
                        sEmail = "Declined: " & originalsubject
                        sFrom = Appointments.AppointmentItem.GetVCALPropVal(VCAL, "ORGANIZER", 0, 0)

                        InStringPos = InStr(sFrom, "MAILTO:", CompareMethod.Text)

                        If InStringPos > 0 Then
                            sToEmail = Mid(sFrom, InStringPos + Len("MAILTO:"))
                        Else
                            sToEmail = oMsg.FromRecipientsEmail
                        End If

                        ' GetResponseVCal builds the reply vCalendar from the original. The same
                        ' type code 2 is passed here and to SendVCAL, and the sender string from
                        ' GetDefaultSender goes to both calls.
                        sToAddress = Appointments.AppointmentItem.GetResponseVCal(VCAL, 2, status, originalsubject, oStore)

                        ' ApptResult is overwritten by the send result, so when AllResponses is
                        ' True RETURNVALUE reports the mail send rather than the calendar update.
                        ApptResult = SendVCAL(sToAddress, status, sToEmail, 2)

                    End If

                    ' The close sits inside the OpenFolder branch, so each successful open is
                    ' paired with exactly one close.
                    oStore.CloseFolder()

                End If

            End If

            oMsg = Nothing

            ' The closing BASEELEMENT tag written below matches the element started by this header
            ' string, which is built from the Cmd argument.
            Response.Write(WebRequest.BaseElement.Header(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted), "RESULT", ""))
            Response.Write("<RETURNVALUE>" & ApptResult & "</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        Else
            Response.Write(WebRequest.BaseElement.Header(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted), "RESULT", ""))
            Response.Write("<RETURNVALUE>0</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
        End If

    End Function

    ''' <summary>
    ''' Accepts an invitation in one of two modes, chosen by the Folder argument. Without a folder,
    ''' ID names a calendar item (by UID or directly by item ID), and that item's stored vCalendar
    ''' is reapplied with status code 2. With a folder, ID and Filename name a message attachment,
    ''' and its vCalendar is created or updated in the Calendar folder. In both modes, once
    ''' vCalendar text was found, a response of type 0 is mailed to the organizer, and the send
    ''' result becomes both the returned value and the written value.
    ''' </summary>
    Private Function AcceptAppointment() As Integer

        Dim ApptResult As Long = 0

        Dim iResult As Long
        Dim oAppt As AppointmentItem
        Dim oStore As StoreItem
        Dim ApptID As String = ""
        Dim sApptMEID As String = ""
        Dim sCmd As String = ""
        Dim sFilename As String = ""
        Dim sBaseVCAL As String = ""

        ' Status code handed to the create and update calls; TentativeAppointment uses 1 here and
        ' DeclineAppointment uses 0.
        iResult = 2

        ApptID = MyValue("ID", Nothing, SessionValidation.ArgumentShape.ItemID)
        sCmd = MyValue("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath)
        sFilename = MyValue("Filename", Nothing, SessionValidation.ArgumentShape.Unrestricted)

        oAppt = New AppointmentItem
        oAppt.Postoffice = SelectedUser.Postoffice
        oAppt.Mailbox = SelectedUser.Mailbox
        oAppt.RelativeFolderPath = RelativeFolderPath

        ' Open the appointment item store

        oStore = New StoreItem
        oStore.Postoffice = SelectedUser.Postoffice
        oStore.Mailbox = SelectedUser.Mailbox
        oStore.Folder = "Calendar"
        oStore.MessageClass = 2

        ' In VB an empty string compares equal to Nothing, so an absent Folder argument and an
        ' empty one both take this branch.
        If sCmd = Nothing Then

            ' Open the presentation folder store
            If oStore.OpenFolder(1) Then

                ' When no item carries ID as its UID, ID itself is taken as the item ID, so
                ' callers may pass either form.
                If oStore.SelectItemByField("APPOINTMENTUID", ApptID) = 1 Then
                    sApptMEID = oStore.GetProperty("", "ME_ITEM_ID")
                Else
                    oStore.SelectItem(ApptID)
                    sApptMEID = ApptID
                End If

                ' To do this, we need to retrieve the VCAL file which is stored as a message property in the appointment item
                sBaseVCAL = oStore.GetProperty(sApptMEID, "PR_BNP_vCalendar")
                ' An empty property means no vCalendar was stored. In that case nothing is
                ' updated, and no reply is sent because sBaseVCAL stays empty for the check
                ' further down.
                If Len(sBaseVCAL) > 0 Then
                    ApptResult = oAppt.UpdateAppointmentByString(sBaseVCAL, iResult, 0, sApptMEID, GMT_Offset)
                End If
                oStore.CloseFolder()
            End If
        Else
            Dim GetItem As New CylaTia.Messages.Message.Attachment
            GetItem.Postoffice = SelectedUser.Postoffice
            GetItem.UserName = SelectedUser.Mailbox
            GetItem.MessageID = ApptID
            GetItem.RelativeFolderPath = sCmd
            GetItem.AttachmentFileName = sFilename
            ' The session's root path is applied to the attachment reader only when one is set.
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then GetItem.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")

            sBaseVCAL = GetItem.GetAttachmentAsString
            ' The UID read from the attachment replaces ID, so the calendar lookup below searches
            ' by the invitation's UID rather than by the message ID.
            ApptID = Appointments.AppointmentItem.GetVCALPropVal(sBaseVCAL, "UID", 0, 0)

            If oStore.OpenFolder(1) Then

                If oStore.SelectItemByField("APPOINTMENTUID", ApptID) = 1 Then
                    sApptMEID = oStore.GetProperty("", "ME_ITEM_ID")
                End If

                ' A missing match creates a new calendar item from the attachment; an update
                ' result of 2 is reported as 1, as in SendNotification.
                If sApptMEID = "" Then
                    ApptResult = oAppt.CreateAppointmentFromString(sBaseVCAL, iResult, 0, "", GMT_Offset)
                Else
                    ApptResult = oAppt.UpdateAppointmentByString(sBaseVCAL, iResult, 0, sApptMEID, GMT_Offset)
                    If ApptResult = 2 Then
                        ApptResult = 1
                    End If
                End If

                oStore.CloseFolder()
            End If
        End If

        ' The reply is sent whenever vCalendar text was obtained, even if the store could not be
        ' opened or the calendar update or create did not succeed.
        If Not String.IsNullOrEmpty(sBaseVCAL) Then
            Dim status As String = GetDefaultSender(0, "", "")

            Dim sEmail As String
            Dim sFrom As String
            Dim sToEmail As String = ""
            Dim sToAddress As String

            Dim InStringPos As Integer = 0
            sFrom = ""

            Dim originalsubject As String = Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(sBaseVCAL, "SUMMARY", "")
            sEmail = "Accepted: " & originalsubject
            sFrom = Appointments.AppointmentItem.GetVCALPropVal(sBaseVCAL, "ORGANIZER", 0, 0)

            InStringPos = InStr(sFrom, "MAILTO:", CompareMethod.Text)

            ' There is no fallback to the message sender here, unlike SendNotification. An
            ' ORGANIZER value without MAILTO: leaves sToEmail empty, and SendVCAL still attempts
            ' the send, since only its cancel type returns early on an empty recipient.
            If InStringPos > 0 Then
                sToEmail = Mid(sFrom, InStringPos + Len("MAILTO:"))
            End If

            sToAddress = Appointments.AppointmentItem.GetResponseVCal(sBaseVCAL, 0, status, originalsubject, oStore)

            ' The send result replaces the calendar result, so RETURNVALUE reflects the reply
            ' send.
            ApptResult = SendVCAL(sToAddress, status, sToEmail, 0)
        End If

        Response.Write(WebRequest.BaseElement.Header(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted), "RESULT", ""))
        Response.Write("<RETURNVALUE>" & ApptResult & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")

        ' The same value written to RETURNVALUE is returned, narrowed from Long to Integer.
        AcceptAppointment = ApptResult

    End Function

    ''' <summary>
    ''' Follows the same two-mode flow as AcceptAppointment and differs only in its codes: status 1
    ''' for the calendar update or create, and response type 1 for GetResponseVCal and SendVCAL. The
    ''' send result, when a vCalendar was found, is what gets written and returned.
    ''' </summary>
    Private Function TentativeAppointment() As Integer

        Dim ApptResult As Long = 0

        Dim iResult As Long
        Dim ApptID As String = ""
        Dim oAppt As AppointmentItem
        Dim oStore As StoreItem
        Dim sCmd As String = ""
        Dim sApptMEID As String
        Dim sFilename As String = ""
        Dim sBaseVCAL As String = ""

        ' Status code 1 marks this handler's create and update calls.
        iResult = 1

        ApptID = MyValue("ID", Nothing, SessionValidation.ArgumentShape.ItemID)
        sCmd = MyValue("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath)
        sFilename = MyValue("Filename", Nothing, SessionValidation.ArgumentShape.Unrestricted)

        oAppt = New AppointmentItem
        oAppt.Postoffice = SelectedUser.Postoffice
        oAppt.Mailbox = SelectedUser.Mailbox
        oAppt.RelativeFolderPath = RelativeFolderPath

        ' Open the appointment item store

        oStore = New StoreItem
        oStore.Postoffice = SelectedUser.Postoffice
        oStore.Mailbox = SelectedUser.Mailbox
        oStore.Folder = "Calendar"
        oStore.MessageClass = 2

        sApptMEID = ""

        ' An empty or missing Folder selects the stored-calendar-item path.
        If sCmd = Nothing Then

            ' Open the presentation folder store
            If oStore.OpenFolder(1) Then

                If oStore.SelectItemByField("APPOINTMENTUID", ApptID) = 1 Then
                    sApptMEID = oStore.GetProperty("", "ME_ITEM_ID")
                Else
                    oStore.SelectItem(ApptID)
                    sApptMEID = ApptID
                End If

                ' To do this, we need to retrieve the VCAL file which is stored as a message property in the appointment item
                sBaseVCAL = oStore.GetProperty(sApptMEID, "PR_BNP_vCalendar")
                If Len(sBaseVCAL) > 0 Then
                    ApptResult = oAppt.UpdateAppointmentByString(sBaseVCAL, iResult, 0, sApptMEID, GMT_Offset)
                End If
                oStore.CloseFolder()
            End If
        Else
            Dim GetItem As New CylaTia.Messages.Message.Attachment
            GetItem.Postoffice = SelectedUser.Postoffice
            GetItem.UserName = SelectedUser.Mailbox
            GetItem.MessageID = ApptID
            GetItem.RelativeFolderPath = sCmd
            GetItem.AttachmentFileName = sFilename
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then GetItem.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")

            sBaseVCAL = GetItem.GetAttachmentAsString
            ApptID = Appointments.AppointmentItem.GetVCALPropVal(sBaseVCAL, "UID", 0, 0)

            If oStore.OpenFolder(1) Then

                If oStore.SelectItemByField("APPOINTMENTUID", ApptID) = 1 Then
                    sApptMEID = oStore.GetProperty("", "ME_ITEM_ID")
                End If

                ' IsNullOrEmpty behaves the same as the = "" test used by the sibling handlers,
                ' because VB string comparison treats Nothing as empty.
                If String.IsNullOrEmpty(sApptMEID) Then
                    ApptResult = oAppt.CreateAppointmentFromString(sBaseVCAL, iResult, 0, "", GMT_Offset)
                Else
                    ApptResult = oAppt.UpdateAppointmentByString(sBaseVCAL, iResult, 0, sApptMEID, GMT_Offset)
                    If ApptResult = 2 Then
                        ApptResult = 1
                    End If
                End If

                oStore.CloseFolder()
            End If

        End If

        If Not String.IsNullOrEmpty(sBaseVCAL) Then
            Dim status As String = GetDefaultSender(0, "", "")

            Dim sEmail As String
            Dim sFrom As String
            Dim sToEmail As String = ""
            Dim sToAddress As String

            Dim InStringPos As Integer = 0
            sFrom = ""

            Dim originalsubject As String = Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(sBaseVCAL, "SUMMARY", "")
            sEmail = "Tentative: " & originalsubject
            sFrom = Appointments.AppointmentItem.GetVCALPropVal(sBaseVCAL, "ORGANIZER", 0, 0)

            InStringPos = InStr(sFrom, "MAILTO:", CompareMethod.Text)

            If InStringPos > 0 Then
                sToEmail = Mid(sFrom, InStringPos + Len("MAILTO:"))
            End If

            ' Response type 1 matches the "Tentative: " prefix built above and is passed unchanged
            ' to SendVCAL, where it becomes a REPLY method.
            sToAddress = Appointments.AppointmentItem.GetResponseVCal(sBaseVCAL, 1, status, originalsubject, oStore)

            ApptResult = SendVCAL(sToAddress, status, sToEmail, 1)
        End If

        Response.Write(WebRequest.BaseElement.Header(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted), "RESULT", ""))
        Response.Write("<RETURNVALUE>" & ApptResult & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")

        TentativeAppointment = ApptResult

    End Function

    ''' <summary>
    ''' Follows the same flow as AcceptAppointment, with status code 0 for the calendar calls and
    ''' response type 2 for the reply. Type 2 is also the type SendNotification sends.
    ''' </summary>
    Private Function DeclineAppointment() As Integer

        Dim ApptResult As Long = 0

        Dim iResult As Long
        Dim ApptID As String = ""
        Dim oAppt As AppointmentItem
        Dim oStore As StoreItem
        Dim sApptMEID As String
        Dim sCmd As String = ""
        Dim sFilename As String = ""
        Dim sBaseVCAL As String = ""

        ' Status code 0 here; SendNotification also passes 0, since it resets iResult to 0 before
        ' its calendar calls.
        iResult = 0

        ApptID = MyValue("ID", Nothing, SessionValidation.ArgumentShape.ItemID)
        sCmd = MyValue("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath)
        sFilename = MyValue("Filename", Nothing, SessionValidation.ArgumentShape.Unrestricted)

        oAppt = New AppointmentItem
        oAppt.Postoffice = SelectedUser.Postoffice
        oAppt.Mailbox = SelectedUser.Mailbox
        oAppt.RelativeFolderPath = RelativeFolderPath

        ' Open the appointment item store

        oStore = New StoreItem
        oStore.Postoffice = SelectedUser.Postoffice
        oStore.Mailbox = SelectedUser.Mailbox
        oStore.Folder = "Calendar"
        oStore.MessageClass = 2

        sApptMEID = ""

        ' An empty or missing Folder selects the stored-calendar-item path, as in the other reply
        ' handlers.
        If sCmd = Nothing Then

            ' Open the presentation folder store.
            If oStore.OpenFolder(1) Then

                If oStore.SelectItemByField("APPOINTMENTUID", ApptID) = 1 Then
                    sApptMEID = oStore.GetProperty("", "ME_ITEM_ID")
                Else
                    oStore.SelectItem(ApptID)
                    sApptMEID = ApptID
                End If

                ' To do this, we need to retrieve the VCAL file which is stored as a message property in the appointment item..
                sBaseVCAL = oStore.GetProperty(sApptMEID, "PR_BNP_vCalendar")
                If Len(sBaseVCAL) > 0 Then
                    ApptResult = oAppt.UpdateAppointmentByString(sBaseVCAL, iResult, 0, sApptMEID, GMT_Offset)
                End If
                oStore.CloseFolder()
            End If

        Else
            Dim GetItem As New CylaTia.Messages.Message.Attachment
            GetItem.Postoffice = SelectedUser.Postoffice
            GetItem.UserName = SelectedUser.Mailbox
            GetItem.MessageID = ApptID
            GetItem.RelativeFolderPath = sCmd
            GetItem.AttachmentFileName = sFilename
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then GetItem.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")

            sBaseVCAL = GetItem.GetAttachmentAsString
            ApptID = Appointments.AppointmentItem.GetVCALPropVal(sBaseVCAL, "UID", 0, 0)

            If oStore.OpenFolder(1) Then

                If oStore.SelectItemByField("APPOINTMENTUID", ApptID) = 1 Then
                    sApptMEID = oStore.GetProperty("", "ME_ITEM_ID")
                End If

                If sApptMEID = "" Then
                    ApptResult = oAppt.CreateAppointmentFromString(sBaseVCAL, iResult, 0, "", GMT_Offset)
                Else
                    ApptResult = oAppt.UpdateAppointmentByString(sBaseVCAL, iResult, 0, sApptMEID, GMT_Offset)
                    If ApptResult = 2 Then
                        ApptResult = 1
                    End If
                End If
                oStore.CloseFolder()
            End If
        End If

        If Not String.IsNullOrEmpty(sBaseVCAL) Then
            Dim status As String = GetDefaultSender(0, "", "")
            Dim sEmail As String
            Dim sFrom As String
            Dim sToEmail As String = ""
            Dim sToAddress As String

            Dim InStringPos As Integer = 0
            sFrom = ""

            Dim originalsubject As String = Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(sBaseVCAL, "SUMMARY", "")
            sEmail = "Declined: " & originalsubject
            sFrom = Appointments.AppointmentItem.GetVCALPropVal(sBaseVCAL, "ORGANIZER", 0, 0)

            InStringPos = InStr(sFrom, "MAILTO:", CompareMethod.Text)

            If InStringPos > 0 Then
                sToEmail = Mid(sFrom, InStringPos + Len("MAILTO:"))
            End If

            ' Response type 2 matches the "Declined: " prefix built above; SendVCAL switches to a
            ' cancel message only for type 3.
            sToAddress = Appointments.AppointmentItem.GetResponseVCal(sBaseVCAL, 2, status, originalsubject, oStore)

            ApptResult = SendVCAL(sToAddress, status, sToEmail, 2)
        End If

        Response.Write(WebRequest.BaseElement.Header(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted), "RESULT", ""))
        Response.Write("<RETURNVALUE>" & ApptResult & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")

        DeclineAppointment = ApptResult

    End Function

#End Region

#Region "Send"

    ''' <summary>
    ''' Composes and sends one message carrying vCal to sendto, with the subject argument formatted
    ''' as the From header. The format depends on whether the text needs encoding. Text that does
    ''' not need encoding becomes the body as text/calendar. Otherwise a readable summary and
    ''' description form the body, and the vCalendar is attached as a quoted-printable
    ''' appointment.vcs part. Returns 1 on a successful send, 3 when SendMessage returns anything
    ''' else, 4 when either recipient resolution fails, and 1 without sending for a cancel with no
    ''' recipient.
    ''' </summary>
    Private Function SendVCAL(ByVal vCal As String, _
                              ByVal subject As String, _
                              ByVal sendto As String, _
                              ByVal ApptType As Long) As Integer

        Dim ApptResult As Integer
        Dim iResult As Long
        Dim bUTF8VCAL As Boolean
        Dim ApptMethod As String

        ' User wants to send a vcal..
        iResult = 1

        ' iResult here is a local format flag, unrelated to the callers' status codes: 1 sends the
        ' vCalendar as the body, and 0 sends text plus an encoded attachment.
        bUTF8VCAL = Global.modCalendar.DataStringNeedsEncoding(vCal)

        If bUTF8VCAL Then iResult = 0

        Dim oAppt As AppointmentItem
        Dim oMsg As New CylaTia.Messages.MailMessage
        oMsg.Postoffice = SelectedUser.Postoffice
        oMsg.UserName = SelectedUser.Mailbox
        oMsg.Password = gPassword
        ' Each call composes a new draft under its own ID from GetUniqueMessageID.
        oMsg.MessageID = CylaTia.Messages.MailMessage.GetUniqueMessageID
        oMsg.RelativeFolderPath = "/Drafts"
        oMsg.ComposeMode = True
        ' ToRecipients is set here for the first ResolveRecipients call and replaced later with
        ' the formatted header.
        oMsg.ToRecipients = sendto


        ' Get appointment subject
        oAppt = New AppointmentItem
        Dim ApptDescription As String = Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(vCal, "DESCRIPTION", "VALARM")
        Dim BodyText As String
        Dim textSubject As String = Appointments.AppointmentItem.GetVCALPropertyValueAsUTF8(vCal, "SUMMARY", "")
        ' The SUMMARY serves both as the message subject and as the first line of the plain-text
        ' body.
        BodyText = textSubject

        ' Only type 3 produces a CANCEL method; the reply handlers pass 0, 1 or 2, and all of
        ' these become REPLY.
        Select Case ApptType
            Case 3
                ApptMethod = "CANCEL"
            Case Else
                ApptMethod = "REPLY"
        End Select

        ' A cancel with no recipient ends here with 1, before any headers or body are set.
        If ApptMethod = "CANCEL" And (IsNothing(sendto) Or String.IsNullOrEmpty(sendto)) Then Return 1

        ' Resolve all the recipients in the message
        If oMsg.ResolveRecipients(False) Then
            Dim mailflag As Boolean
            mailflag = True

            Dim sFrom As String
            Dim sTo As String
            Dim BodyHTML As String

            ' Format recipients
            sFrom = oMsg.FormatRecipientHeader(subject, False, False)
            sTo = oMsg.FormatRecipientHeader(sendto, False, False)

            ' Text that needs no encoding goes out as the whole body, with content type
            ' text/calendar and ApptMethod as the header method.
            If iResult = 1 Then
                oMsg.HeaderContentTypeMethod = ApptMethod
                oMsg.HeaderContentType = "text/calendar"

                oMsg.ContentType = "text/calendar"

                BodyHTML = vCal
            Else
                ' In the encoded case the body is the summary, a blank line, a Description heading
                ' and a rule line, followed by the description text.
                BodyHTML = BodyText & vbNewLine

                BodyHTML = BodyHTML & vbNewLine & "Description: " & vbNewLine & "====================" & vbNewLine & ApptDescription & vbNewLine

            End If

            oMsg.FromRecipients = sFrom
            oMsg.ToRecipients = sTo
            oMsg.FlagStatus = 0

            oMsg.Subject = BodyText
            oMsg.Body = BodyHTML

            ' Set the default message details
            If iResult = 0 Then
                ' The first argument follows the format flag: True for the text-plus-attachment
                ' form and False for the calendar body.
                oMsg.Compose_SaveMessageDetails(True, True, 0)
            Else
                oMsg.Compose_SaveMessageDetails(False, True, 0)
            End If

            ' Resolve recipients
            If oMsg.ResolveRecipients(False) Then

                If iResult = 0 Then
                    ' We need to encode the whole vCal (with the vCalendar data stuff)
                    Dim vCalBytes() As Byte = (System.Text.Encoding.GetEncoding("UTF-8").GetBytes(vCal))
                    vCal = ARPDev.modQuotedPrintable.QuotedPrintableEncode(vCalBytes, False)
                    oMsg.Compose_AddMessagePart(1, "text/calendar", vCal, "", "appointment.vcs", "", ApptMethod, "quoted-printable")

                End If

                ApptResult = oMsg.SendMessage(True)

                ' Any SendMessage result other than 1 collapses to 3.
                If ApptResult <> 1 Then ApptResult = 3
            Else
                ApptResult = 4
            End If
        Else
            ApptResult = 4
        End If

        SendVCAL = ApptResult

    End Function

    ''' <summary>
    ''' Turns a comma- or semicolon-separated recipient list into a semicolon-separated list. For
    ''' each entry it keeps the '|'-separated field that GetListItem returns at position 1. For
    ''' example, "a|x,b|y;c|z" splits into three entries and yields three fields joined by ';'.
    ''' Entries are not trimmed, so a space after a comma stays in the result. Nothing gives an
    ''' empty string.
    ''' </summary>
    Private Function GetEmailAddressArrayFromEmailAddressList(ByVal AddressList As String) As String
        ' Strip out all the fancy names or anything extra 

        If AddressList Is Nothing Then Return ""

        Dim sListToReplace As String
        Dim sRecipientList As String()

        Dim listCnt As Integer
        Dim fromCnt As Integer

        Dim AllEmails As String

        ' Commas are turned into semicolons first, so that a single Split handles both separators.
        sListToReplace = AddressList.Replace(",", ";")

        sRecipientList = Split(sListToReplace, ";")

        ' UBound plus one is the entry count; VB's Split returns one element even for an empty
        ' string, so the loop runs at least once.
        listCnt = UBound(sRecipientList) + 1
        AllEmails = ""
        For fromCnt = 0 To listCnt - 1
            ' The first field is assigned directly so the result has no leading separator.
            If fromCnt = 0 Then
                AllEmails = GetListItem(sRecipientList(fromCnt), "|", 1)
            Else
                AllEmails = AllEmails & ";" & GetListItem(sRecipientList(fromCnt), "|", 1)
            End If
        Next

        Return AllEmails

    End Function

    ''' <summary>
    ''' Writes free/busy information for the selected user and for each attendee in the Attendees
    ''' argument, between StartDate and EndDate. With ID 0, each ITEM carries a free/busy mask at
    ''' the given interval. Otherwise each ITEM carries the status from
    ''' AppointmentItems.CheckFreeBusy for the request message, and the return value becomes 1 if
    ''' any mailbox's status is 1. messageResult is passed to the header that opens the result
    ''' element.
    ''' </summary>
    Private Function CheckFreeBusy(ByVal messageResult As String, Optional ByVal ID As Long = 0) As Integer

        Dim EndDate As String
        Dim StartDate As String
        Dim Interval As String

        Dim MailBoxList As List(Of KeyValuePair(Of String, String))

        Dim StartDateGMT As Date
        Dim EndDateGMT As Date
        Dim OutResult As Long

        ' Arguments..
        StartDate = MyValue("StartDate", Nothing, SessionValidation.ArgumentShape.Unrestricted)
        EndDate = MyValue("EndDate", Nothing, SessionValidation.ArgumentShape.Unrestricted)
        Interval = MyValue("Interval", Nothing, SessionValidation.ArgumentShape.Unrestricted)
        Dim Attendees As String = MyValue("Attendees", Nothing, SessionValidation.ArgumentShape.Unrestricted)

        Dim requestMessageID As String = MyValue("ID", Nothing, SessionValidation.ArgumentShape.ItemID)

        Dim organisatorInAttendees As Boolean = False

        MailBoxList = New List(Of KeyValuePair(Of String, String))

        ' Attendees is reduced to bare addresses first, and entries without an @ are skipped
        ' below.
        If Not String.IsNullOrEmpty(Attendees) Then
            Dim extractedEmailAddresses As String = GetEmailAddressArrayFromEmailAddressList(Attendees)

            Dim EmailArray() As String = Split(extractedEmailAddresses, ";")

            If IsArray(EmailArray) Then

                For Each Email As String In EmailArray

                    If InStr(Email, "@", CompareMethod.Text) > 0 Then

                        ' get name instead of Email Address
                        Dim SearchEmailResult As String

                        ' Trimming removes spaces left after commas in the original list before
                        ' the lookup and before the address is stored.
                        SearchEmailResult = GetNameFromEmailAddress(Email.Trim)

                        ' check if user is already in attendees
                        If SearchEmailResult.ToLowerInvariant = SelectedUser.Mailbox.ToLowerInvariant Then
                            organisatorInAttendees = True
                        End If

                        MailBoxList.Add(New KeyValuePair(Of String, String)(SearchEmailResult, Email.Trim))

                    End If
                Next
            End If
        End If

        ' When the organizer was not among the attendees, it is inserted at index 0 and its row
        ' comes first; its mailbox name serves as both the key and the displayed address.
        If organisatorInAttendees = False Then
            Dim mailfrom As String = SelectedUser.Mailbox
            Try
                MailBoxList.Insert(0, New KeyValuePair(Of String, String)(SelectedUser.Mailbox, SelectedUser.Mailbox))
            Catch ex As Exception
                ' Do nothing
            End Try
        End If

        Dim intervalSize As Long

        ' A non-numeric Interval falls back to 60; a numeric one goes through SafeStringToLong.
        If IsNumeric(Interval) Then

            intervalSize = SafeStringToLong(Interval)

        Else
            intervalSize = 60

        End If

        ' SpecifyKind only relabels the converted dates as Local; the clock value returned by
        ' GetGMTDateFromString is not shifted.
        StartDateGMT = System.DateTime.SpecifyKind(modTime.GetGMTDateFromString(StartDate, 0, True), DateTimeKind.Local)
        EndDateGMT = System.DateTime.SpecifyKind(modTime.GetGMTDateFromString(EndDate, 0, True), DateTimeKind.Local)

        Dim AppointmentItems As New AppointmentItems
        AppointmentItems.Postoffice = SelectedUser.Postoffice
        AppointmentItems.Mailbox = SelectedUser.Mailbox


        Response.Write(WebRequest.BaseElement.Header(messageResult, "RESULT", "") & vbNewLine)
        Response.Write("<ITEMS>")

        OutResult = 0

        For Each mailbox As KeyValuePair(Of String, String) In MailBoxList

            ' One AppointmentItems object is reused, with Mailbox switched to each entry's key
            ' before its query.
            AppointmentItems.Mailbox = mailbox.Key

            If ID = 0 Then

                Try

                    Dim FreeBusyMask As String

                    ' An empty key yields an empty mask instead of a query.
                    If AppointmentItems.Mailbox.Length > 0 Then
                        FreeBusyMask = AppointmentItems.GetFreeBusyMask(StartDateGMT, EndDateGMT, intervalSize, 0)
                    Else
                        FreeBusyMask = ""
                    End If
                    Response.Write("<ITEM>")
                    Response.Write("<ADDRESS>" & WebRequest.CDATA(mailbox.Value) & "</ADDRESS>" & vbNewLine)
                    Response.Write("<FREEBUSY>" & FreeBusyMask & "</FREEBUSY>" & vbNewLine)
                    ' The dates are echoed as the caller sent them, escaped for XML, rather than
                    ' as the converted values.
                    Response.Write("<STARTDATE>" & System.Security.SecurityElement.Escape(StartDate) & "</STARTDATE>" & vbNewLine)
                    Response.Write("<ENDDATE>" & System.Security.SecurityElement.Escape(EndDate) & "</ENDDATE>" & vbNewLine)
                    Response.Write("</ITEM>")
                Catch ex As Exception
                    ' Do nothing

                End Try

            Else
                Try
                    Dim calResult As Long
                    If AppointmentItems.Mailbox.Length > 0 Then

                        calResult = AppointmentItems.CheckFreeBusy(StartDateGMT, EndDateGMT, intervalSize, 0, requestMessageID)
                    Else
                        ' An empty key counts as status 0, which never raises OutResult.
                        calResult = 0
                    End If

                    Response.Write("<ITEM>")
                    Response.Write("<ADDRESS>" & WebRequest.CDATA(mailbox.Value) & "</ADDRESS>" & vbNewLine)
                    Response.Write("<STATUS>" & calResult & "</STATUS>" & vbNewLine)
                    Response.Write("</ITEM>")
                    ' Once any mailbox reports 1, OutResult stays 1, because other values never
                    ' reset it.
                    If calResult = 1 Then
                        OutResult = 1
                    End If

                Catch ex As Exception
                    ' Do nothing

                End Try
            End If
        Next

        Response.Write("</ITEMS>")

        Response.Write("<RETURNVALUE>" & OutResult & "</RETURNVALUE>" & vbNewLine)
        Response.Write("</BASEELEMENT>")

        Return OutResult

    End Function

#End Region

    ''' <summary>
    ''' Returns the UTC offset in minutes, at the present moment, of the time zone stored for the
    ''' given mailbox. When the stored ID is not found, the current time zone is used instead. For
    ''' example, a zone at UTC+02:00 gives 120.
    ''' </summary>
    Private Function GetMailServerGMTOffset(ByVal CalendarPostoffice As String, ByVal CalendarMailbox As String) As Long

        Dim timeDiff As Long = 0
        Dim tzValue As String = ""

        ' The Using block disposes the Mailbox as soon as its time zone string has been read.
        Using nMailbox As New Mailbox
            nMailbox.Postoffice = CalendarPostoffice
            nMailbox.Mailbox = CalendarMailbox
            tzValue = nMailbox.GetTimeZone
        End Using


        Dim timeZone As InteropTimeZoneInfo = CylaTia.Administration.modTimeZone.GetTimeZonebyID(tzValue)

        If timeZone Is Nothing Then
            timeZone = CylaTia.Administration.modTimeZone.GetCurrentTimeZone
        End If

        timeDiff = timeZone.GetUtcOffset(Now(), DateTimeKind.Local).TotalMinutes
        Return timeDiff

    End Function

End Class
End Namespace
