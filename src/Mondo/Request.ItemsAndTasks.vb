Imports System.Web.UI, CylaTia.Clients.WebMail.Mondo.WebRequest
Imports System.Web.UI.WebControls
Imports CylaTia.Administration
Imports CylaTia.MailboxContact
Imports CylaTia.Messages
Imports CylaTia.Interop
Imports System.Text.RegularExpressions
Imports CylaTia.MailboxSearching
Imports CylaTia.Store
Imports CylaTia.Clients.Web
Imports System.Xml.XPath
Imports CylaTia.MailboxFiles
Imports ARPDev.Core.Helper
Imports CylaTia.Migration
Imports Newtonsoft.Json
Imports System.Globalization
Imports System.Web

Namespace Mondo
Partial Public Class Request
    Inherits Page
    ''' <summary>
    ''' Runs the same steps as SaveDraft below. A new MailMessage goes to the two-argument SaveDraft
    ''' overload with an empty second argument. The reply carries the overload's return value and
    ''' the MessageID the message object holds once that call has returned.
    ''' </summary>
    Public Sub ContextSwitch()
        Dim iResult As Integer

        Dim oMsg As New MailMessage

        iResult = 0
        iResult = SaveDraft(oMsg, "")

        Response.Write(BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
        ' MessageID is read only after the save call, so an ID set on oMsg during the save is the
        ' one the client receives.
        Response.Write("<MESSAGEID>" & oMsg.MessageID & "</MESSAGEID>" & vbCrLf)
        Response.Write("<RETURNVALUE>" & iResult & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")

    End Sub
    ''' <summary>
    ''' Parameterless entry point. The inner SaveDraft call resolves by its arguments to the
    ''' overload that takes a MailMessage and a string, so this method does not call itself.
    ''' </summary>
    Public Sub SaveDraft()
        Dim iResult As Integer

        Dim oMsg As New MailMessage

        iResult = 0
        iResult = SaveDraft(oMsg, "")

        Response.Write(BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
        Response.Write("<MESSAGEID>" & oMsg.MessageID & "</MESSAGEID>" & vbCrLf)
        Response.Write("<RETURNVALUE>" & iResult & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")

    End Sub
    ''' <summary>
    ''' Reads ID as a comma-separated list, so "12,15,20" becomes three entries, and reads the
    ''' Folder path. Both go to the three-argument DeleteItem overload with the "ITEM" marker. When
    ''' the licensing check fails, Redirect is called and no XML is written here.
    ''' </summary>
    Public Sub DeleteItem()
        Dim sSplitSignature() As String
        Dim sRelativeFolderPath As String

        If Licensing.IsFeatureLicensed(1) Then
            sSplitSignature = MyValue("ID", Nothing, SessionValidation.ArgumentShape.Unrestricted).Split(",")
            sRelativeFolderPath = CStr(MyValue("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath))
            DeleteItem(sSplitSignature, sRelativeFolderPath, "ITEM")
        Else
            Redirect()
        End If

    End Sub
    ''' <summary>
    ''' Same pattern as DeleteItem, except the IDs go to the two-argument overload with the fixed
    ''' folder "Tasks" instead of a Folder argument from the request.
    ''' </summary>
    Public Sub DeleteTask()
        Dim sSplitSignature() As String

        If Licensing.IsFeatureLicensed(1) Then
            sSplitSignature = MyValue("ID", Nothing, SessionValidation.ArgumentShape.Unrestricted).Split(",")
            DeleteItem(sSplitSignature, "Tasks")
        Else
            Redirect()
        End If

    End Sub


    ''' <summary>
    ''' Adding and editing a task both read ID and call SaveTaskItem on the "Tasks" folder. They
    ''' differ only in the last argument: 0 here and 1 in EditTask.
    ''' </summary>
    Public Sub AddTask()
        Dim sFolderPath As String

        If Licensing.IsFeatureLicensed(1) Then
            sFolderPath = ""
            sFolderPath = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.Identifier))

            SaveTaskItem(sFolderPath, "Tasks", 0)
        Else
            Redirect()
        End If
    End Sub
    ''' <summary>
    ''' ListItems and ListTasks share List_Notes and differ only in the "ITEMS" or "TASKS" string
    ''' passed to it.
    ''' </summary>
    Public Sub ListItems()
        If Licensing.IsFeatureLicensed(1) Then
            List_Notes("ITEMS")
        Else
            Redirect()
        End If
    End Sub
    Public Sub ListTasks()
        If Licensing.IsFeatureLicensed(1) Then
            List_Notes("TASKS")
        Else
            Redirect()
        End If
    End Sub
    ''' <summary>
    ''' The file handlers here and in GetFileDetails check feature 201, not the 1 used by the item
    ''' and task handlers, so file licensing is tested on its own.
    ''' </summary>
    Public Sub ListFiles()
        If Licensing.IsFeatureLicensed(201) Then
            ListFileItems()
        Else
            Redirect()
        End If
    End Sub
    Public Sub EditTask()
        Dim sUID As String

        If Licensing.IsFeatureLicensed(1) Then
            sUID = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.Identifier))
            SaveTaskItem(sUID, "Tasks", 1)
        Else
            Redirect()
        End If
    End Sub
    Public Sub GetTask()
        If Licensing.IsFeatureLicensed(1) Then
            TaskDetail(CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.Identifier)))
        Else
            Redirect()
        End If
    End Sub
    Public Sub GetFileDetails()
        If Licensing.IsFeatureLicensed(201) Then
            ProcessValidateFile(CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.Identifier)))
        Else
            Redirect()
        End If
    End Sub
    ''' <summary>
    ''' Always lists groups from the \Contacts folder of the selected user. No Folder argument is
    ''' read here, whereas AddContactGroup accepts one.
    ''' </summary>
    Public Sub ListContactGroups()
        Dim oGroups As New ContactGroups
        Dim oDataView As DataView
        Dim oRow As DataRow
        Dim iTotalItems As Integer

        oDataView = New DataView()

        iTotalItems = 0

        oGroups.Postoffice = SelectedUser.Postoffice
        oGroups.UserName = SelectedUser.Mailbox
        oGroups.RelativeFolderPath = "\Contacts"

        ' A Nothing result is handled like an empty table: both give TOTAL 0 and RETURNVALUE 0.
        oDataView = oGroups.ListGroups("")

        If IsNothing(oDataView) Then
            iTotalItems = 0
        Else
            iTotalItems = oDataView.Table.Rows.Count
        End If

        ' TOTAL is the row count. For example, three groups give TOTAL="3", three GROUP elements
        ' and RETURNVALUE 1.
        Response.Write(BaseElement.Header(Cmd, "RESULT", "TOTAL=""" & CStr(iTotalItems) & """"))

        If iTotalItems > 0 Then

            Response.Write("<GROUPS>")

            For Each oRow In oDataView.Table.Rows

                'create a contact node for this mailbox
                Response.Write("<GROUP ID=""" & oRow("ID") & """>")
                Response.Write("<NAME>" & CDATA(CStr(oRow("Name"))) & "</NAME>")
                Response.Write("</GROUP>")

            Next

            Response.Write("</GROUPS>")
            Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
        Else
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
        End If

        Response.Write("</BASEELEMENT>")

    End Sub

    ''' <summary>
    ''' Resolves which mailbox and calendar folder to read, picks a culture, and calls Appointment.
    ''' This method writes output itself only when Appointment returns 0, and writes nothing at all
    ''' when ID is empty.
    ''' </summary>
    Public Sub GetAppointment()
        Dim sUid As String
        Dim iRet As Integer
        Dim sResourceID As String
        Dim sInstanceScope As String
        Dim sInstanceDate As String
        Dim sDefaultDBCulture As String

        Dim sUserRelativeFolderPath As String

        Dim sPostoffice As String
        Dim sMailbox As String

        sUid = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.IsByteString))
        sResourceID = CStr(MyValue("ResourceID", Nothing, SessionValidation.ArgumentShape.Unrestricted))
        sInstanceScope = CStr(MyValue("InstanceScope", Nothing, SessionValidation.ArgumentShape.Unrestricted))
        sInstanceDate = CStr(MyValue("InstanceDate", Nothing, SessionValidation.ArgumentShape.Unrestricted))


        'Determine culture of mailbox
        sDefaultDBCulture = ""
        Try
            ' Using disposes the Mailbox even when GetCulture throws; the exception then leaves
            ' the culture empty.
            Using oAttributes As New Mailbox
                oAttributes.Postoffice = SelectedUser.Postoffice
                oAttributes.Mailbox = SelectedUser.Mailbox
                sDefaultDBCulture = oAttributes.GetCulture()
            End Using

        Catch ex As Exception
            'Dont do anything, just fallback on default locale
        End Try

        If String.IsNullOrEmpty(sDefaultDBCulture) Then
            ' Reached when the mailbox has no culture stored or the lookup failed; the session
            ' language is converted instead.
            sDefaultDBCulture = ConvertLanguageToCulture(gLanguage)
        End If

        sUserRelativeFolderPath = ""

        ' A ResourceID names another calendar: postoffice, mailbox and relative path all come from
        ' parsing it, so the appointment is read from that mailbox rather than from the selected
        ' user's.
        If Not String.IsNullOrEmpty(sResourceID) Then

            Dim oCalendarItems As New AppointmentItems
            Dim oPathDetails As New ItemPathDetailsBase(sResourceID)
            sMailbox = oPathDetails.Mailbox
            sPostoffice = oPathDetails.Postoffice

            'Make sure we have the calendar folder path set.
            If String.IsNullOrEmpty(oPathDetails.RelativePath) Then
                oPathDetails.RelativePath = "Calendar"
            End If

            ' Slashes become backslashes, so a path "Calendar/Team" is passed on as
            ' "Calendar\Team". An empty path has already been set to "Calendar" just above.
            sUserRelativeFolderPath = oPathDetails.RelativePath.Replace("/", "\")
        Else
            sPostoffice = SelectedUser.Postoffice
            sMailbox = SelectedUser.Mailbox
            sUserRelativeFolderPath = "Calendar"
        End If

        'If sUid is specified, then we are looking up appointment info by uid
        If Not String.IsNullOrEmpty(sUid) Then

            ' The time zone is always looked up for the selected user, also when the appointment
            ' is read from the mailbox named by ResourceID.
            Dim userTimeZone As InteropTimeZoneInfo = AppointmentItems.GetUserTimeZone(SelectedUser.Postoffice, SelectedUser.Mailbox)
            iRet = Appointment(sPostoffice, sMailbox, sUserRelativeFolderPath, sUid, sDefaultDBCulture, sInstanceScope, sInstanceDate, userTimeZone)

            ' Only a 0 result produces output here; for any other result this method writes
            ' nothing.
            If iRet = 0 Then
                ' This header takes the Cmd request argument directly, rather than the Cmd member
                ' the other handlers pass.
                Response.Write(BaseElement.Header(CStr(MyValue("Cmd", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "RESULT", "") & vbCrLf)
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                Response.Write("<ERROR>" & vbCrLf)
                Response.Write("<ERRORVALUE>" & 0 & "</ERRORVALUE>" & vbCrLf)
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FailedToRetrieveAppointment]", True)) & "</ERROR_DESCRIPTION>" & vbCrLf)
                Response.Write("<ERRORDETAILS>" & "Requested method is invalid." & "</ERRORDETAILS>" & vbCrLf)
                Response.Write("</ERROR>" & vbCrLf)
                Response.Write("</BASEELEMENT>")
            End If
        End If
    End Sub


    ''' <summary>
    ''' Creates a contact group in the given folder and sets its members. The reply carries the new
    ''' UID and modified date, or an error description.
    ''' </summary>
    Public Sub AddContactGroup()
        Dim sFolderPath As String

        Dim SubCmd As String
        Dim sName As String
        Dim sMembers As String

        Dim oGroup As ContactGroup
        Dim oGroups As ContactGroups

        SubCmd = CStr(MyValue("ID", Nothing, SessionValidation.ArgumentShape.Identifier))
        ' The group name is stored MIME-encoded as UTF-8. GetContactGroup decodes it with
        ' DecodeMIMEHeader before output, so the two sides must keep this pair of encodings.
        sName = ARPDev.TransferEncoding.EncodeMIMEHeader(CStr(MyValue("GroupName", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "UTF-8", False, False)
        sMembers = CStr(MyValue("Members", Nothing, SessionValidation.ArgumentShape.Unrestricted))

        sFolderPath = CStr(MyValue("Folder", Nothing, SessionValidation.ArgumentShape.FolderPath))
        ' Only a missing Folder argument (Nothing) triggers the \Contacts default; an empty string
        ' is passed on as given.
        If IsNothing(sFolderPath) Then
            sFolderPath = "\Contacts"
        End If

        ' The header is written before the access check, so the success branch and the denied
        ' branch both sit inside the same element and share the closing tag.
        Response.Write(BaseElement.Header(Cmd, "RESULT", ""))

        ' Access is checked on the URI argument, which is separate from Folder, where the group is
        ' actually created.
        If oSecurity.HasAccess(CStr(MyValue("URI", Nothing, SessionValidation.ArgumentShape.Unrestricted)), "F") Then

            oGroups = New ContactGroups()

            oGroups.Postoffice = SelectedUser.Postoffice
            oGroups.UserName = SelectedUser.Mailbox
            oGroups.RelativeFolderPath = sFolderPath

            ' A Nothing result means no group was created; ErrorCode on the collection is then
            ' written as the reason.
            oGroup = oGroups.AddGroup(sName)

            If Not IsNothing(oGroup) Then

                'Set the members on the group
                oGroup.SetMembers(sMembers, True)

                ' The UID sent back is the group's ListID, the value GetContactGroup expects as
                ' its ID argument and DeleteContactGroup in its comma-separated list.
                Response.Write("<UID>" & oGroup.ListID & "</UID>" & vbCrLf)
                Response.Write("<MODIFIEDDATE>" & oGroup.ModifiedDate & "</MODIFIEDDATE>" & vbCrLf)
                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
            Else
                Response.Write("<ERROR_VALUE>" & oGroups.ErrorCode & "</ERROR_VALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-GroupCouldNotBeCreated...]", True)) & "</ERROR_DESCRIPTION>")
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            End If

        Else
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]", True)) & "</ERROR_DESCRIPTION>")
        End If


        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Reports whether stringToDelete equals any element of sourceArray. It returns True on the
    ''' first match and False for Nothing, an empty array or no match. The array itself is left
    ''' unmodified despite ByRef.
    ''' </summary>
    Private Function DeleteFromArray(ByRef sourceArray() As String, ByVal stringToDelete As String) As Boolean
        If sourceArray Is Nothing Then Return False

        For Each str As String In sourceArray
            ' The = operator follows VB string rules, under which Nothing and an empty string
            ' compare equal.
            If str = stringToDelete Then
                Return True
            End If
        Next
        Return False

    End Function

End Class
End Namespace
