Imports System.Web.UI.HtmlControls
Imports System.Web.UI

Imports CylaTia.Administration
Imports CylaTia.Messages

Imports System.Reflection
Imports System.Threading
Imports System.Globalization

Imports CylaTia.Clients.Web
Imports CylaTia.Administration.Typecasting

Imports ARPDev.Core.Helper


Namespace Mondo
Partial Public Class Request
	Inherits System.Web.UI.Page

	''' <summary>
	''' Number of minutes subtracted from the current UTC time in AccountSummary, and also passed to
	''' WriteGMT. For example, 60 gives a time one hour behind UTC, and 0 leaves UTC unchanged.
	''' </summary>
	Private GMT_Offset As Long

    
    ''' <summary>
    ''' Writes one contact group with its name and members. ID and Folder (defaulting to \Contacts)
    ''' select the group, and ListMode only switches thumbnails on. RETURNVALUE 1 means a member
    ''' list was returned; 0 means ListMembers gave Nothing.
    ''' </summary>
    Public Sub GetContactGroup()
        Dim GroupID As String
        Dim Folder As String
        Dim ListMode As String
        Dim ShowThumbnails As Long
        Dim GroupMembers As DataView
        Dim oGroup As CylaTia.MailboxContact.ContactGroup
        Dim Row As DataRow

        'Perform security check
        GroupID = MyValue("ID", , SessionValidation.ArgumentShape.ID)
        Folder = MyValue("Folder", , SessionValidation.ArgumentShape.ObjectPath)

        'Legacy support
        ListMode = MyValue("ListMode")
        ShowThumbnails = 0
        ' Any numeric ListMode, even "0", turns thumbnails on; a missing or non-numeric value
        ' leaves them off.
        If IsNumeric(ListMode) Then ShowThumbnails = 1

        If IsNothing(Folder) Then
            Folder = "\Contacts"
        End If

        ' The header uses the fixed command name GET-CONTACTGROUP instead of Cmd and carries the
        ' requested ID as an attribute.
        Response.Write(WebRequest.BaseElement.Header("GET-CONTACTGROUP", "RESULT", "ID=""" & GroupID & """"))

        oGroup = New CylaTia.MailboxContact.ContactGroup

        oGroup.Postoffice = SelectedUser.Postoffice
        oGroup.UserName = SelectedUser.Mailbox
        oGroup.RelativeFolderPath = Folder
        oGroup.ListID = GroupID

        ' Fetch loads the group into oGroup. The name is read afterwards and MIME-decoded, undoing
        ' the UTF-8 encoding that AddContactGroup applies.
        oGroup.Fetch()

        Response.Write("<NAME>" & _
          WebRequest.CDATA(ARPDev.TransferEncoding.DecodeMIMEHeader(oGroup.GroupName, "UTF-8")) & _
          "</NAME>")

        ' The first optional argument is omitted, and ShowThumbnails is passed as the second.
        GroupMembers = oGroup.ListMembers(, ShowThumbnails)

        Try
            If Not GroupMembers Is Nothing Then
                Response.Write("<MEMBERS>")

                For Each Row In GroupMembers.Table.Rows
                    Response.Write("<MEMBER ID=""" & Row("ContactID") & """>")

                    ' All of a member's fields share one Try. If a field fails to convert, for
                    ' example a DBNull in CType to String, the remaining fields of that member are
                    ' skipped, but its MEMBER tag is still closed and the loop moves on.
                    Try
                        ' Every value passes through WebPrep_Subject before CDATA, in a fixed
                        ' order from EMAIL to DEPARTMENT.
                        Response.Write("<EMAIL>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("Email"), String))) & "</EMAIL>")
                        Response.Write("<LASTNAME>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("LastName"), String))) & "</LASTNAME>")
                        Response.Write("<FIRSTNAME>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("FirstName"), String))) & "</FIRSTNAME>")
                        Response.Write("<MIDDLENAME>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("MiddleName"), String))) & "</MIDDLENAME>")
                        Response.Write("<FULLNAME>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("FullName"), String))) & "</FULLNAME>")
                        Response.Write("<NICKNAME>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("Nickname"), String))) & "</NICKNAME>")
                        Response.Write("<TITLE>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("Title"), String))) & "</TITLE>")
                        Response.Write("<PHONEW>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("PhoneW"), String))) & "</PHONEW>")
                        Response.Write("<PHONEH>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("PhoneH"), String))) & "</PHONEH>")
                        Response.Write("<PHONEM>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("PhoneM"), String))) & "</PHONEM>")
                        Response.Write("<BUSINESS>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("Business"), String))) & "</BUSINESS>")

                        Response.Write("<DEPARTMENT>" & WebRequest.CDATA(MailMessages.WebPrep_Subject(CType(Row("Department"), String))) & "</DEPARTMENT>")
                    Catch ex As Exception
                        LogException(ex)
                    End Try
                    Response.Write("</MEMBER>")
                Next

                Response.Write("</MEMBERS>")

                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
            Else
                'Group was not found
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            End If

        Catch ex As Exception
            LogException(ex)
        End Try

        Response.Write("</BASEELEMENT>")
    End Sub
    ''' <summary>
    ''' Reports 1 when a share exists at the root "\" of the given mailbox. Empty Postoffice or
    ''' Mailbox arguments default to the session's own postoffice and user name. The header uses a
    ''' fixed command name.
    ''' </summary>
    Public Sub GetMailboxSharedStatus()
        Dim sPostoffice As String = ""
        Dim sMailbox As String = ""
        Dim iShareExists As Integer = 0

        sPostoffice = MyValue("Postoffice")
        sMailbox = MyValue("Mailbox")

        If String.IsNullOrEmpty(sPostoffice) Then sPostoffice = gPostoffice
        If String.IsNullOrEmpty(sMailbox) Then sMailbox = gUserName

        ' These assignments change the page's shared oSecurity, so later calls on it in the same
        ' request see this postoffice and mailbox.
        oSecurity.CurrentPostoffice = sPostoffice
        oSecurity.CurrentUser = sMailbox

        If oSecurity.ShareExists("\") Then iShareExists = 1

        Response.Write(WebRequest.BaseElement.Header("GET-MAILBOX-SHARED-STATUS", "RESULT"))
        Response.Write("<RETURNVALUE>" & iShareExists & "</RETURNVALUE>")
        Response.Write("</BASEELEMENT>")

    End Sub
    ''' <summary>
    ''' Builds the account summary: the display name and culture of the signed-in mailbox, the
    ''' current date and time formatted in that culture, and unread counts for Inbox, Junk E-Mail
    ''' and Deleted Items. It then adds the GMT offset, system options and mailbox usage.
    ''' </summary>
    Public Sub AccountSummary()
        Dim CurrentThreadCulture As CultureInfo
        Dim DateConverted As Date
        Dim Unread_Deleted As Integer
        Dim Unread_Junk As Integer
        Dim Unread_Inbox As Integer

        Dim sLang As String = ""

        Dim sMailboxName As String
        Dim sDisplayName As String

        Dim sDate As String
        Dim sTime As String

        Using oMailbox As New CylaTia.Administration.Mailbox

            Try
                ' gUserName wins when set. SelectedUser is only the fallback, and an exception
                ' while reading it leaves the name empty.
                If Not String.IsNullOrEmpty(gUserName) Then
                    sMailboxName = gUserName
                Else
                    sMailboxName = SelectedUser.Mailbox
                End If
            Catch ex As Exception
                sMailboxName = ""
            End Try

            oMailbox.Postoffice = gPostoffice
            oMailbox.Mailbox = sMailboxName
            ' Display name and culture come from the mailbox in gPostoffice, while the unread
            ' counts below are taken from SelectedUser's folders.
            sDisplayName = oMailbox.GetDisplayName

            sLang = oMailbox.GetCulture()
        End Using

        DateConverted = DateTime.UtcNow
        ' The offset is subtracted, so a positive GMT_Offset moves the shown time back and a
        ' negative one moves it forward.
        If GMT_Offset <> 0 Then DateConverted = DateConverted.AddMinutes(-GMT_Offset)

        Dim folders As New MailFolders
        folders.Postoffice = SelectedUser.Postoffice
        folders.UserName = SelectedUser.Mailbox
        Unread_Inbox = folders.GetUnreadCount("Inbox")
        Unread_Junk = folders.GetUnreadCount("Junk E-Mail")
        Unread_Deleted = folders.GetUnreadCount("Deleted Items")

        Response.Write(WebRequest.BaseElement.Header(Cmd, "SUMMARY"))
        Response.Write("<MAILBOX>" & WebRequest.CDATA(sMailboxName) & "</MAILBOX>")
        Response.Write("<DISPLAY_NAME>" & WebRequest.CDATA(sDisplayName) & "</DISPLAY_NAME>")

        sDate = ""
        sTime = ""

        ' With no culture stored on the mailbox, the session's language ID is converted to a
        ' culture code.
        If String.IsNullOrEmpty(sLang) Then
            sLang = CylaTia.Administration.Localization.GetCultureCodeFromLangId(Session("lang"))
        End If

        ' The thread culture is saved so it can be restored later, because FormatDateTime uses
        ' whichever culture is current on the thread.
        CurrentThreadCulture = Thread.CurrentThread.CurrentCulture
        Try
            ' An unknown or empty culture name throws here and leaves the thread culture
            ' unchanged, so the date is then formatted in the server's culture.
            Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(sLang, False)

        Catch ex As Exception

            'We arrive here when the culture is not implemented by .NET framework (such as Maori)
        End Try

        ' LongDate and LongTime use the culture's long patterns, so the text varies per language
        ' in wording as well as in the order of its parts.
        sDate = FormatDateTime(DateConverted, DateFormat.LongDate)
        sTime = FormatDateTime(DateConverted, DateFormat.LongTime)

        Response.Write("<DATE>" & WebRequest.CDATA(sDate) & "</DATE>")
        Response.Write("<TIME>" & WebRequest.CDATA(sTime) & "</TIME>")

        Response.Write("<INBOX_UNREAD>" & Unread_Inbox & "</INBOX_UNREAD>")
        Response.Write("<JUNK_UNREAD>" & Unread_Junk & "</JUNK_UNREAD>")
        Response.Write("<DELETED_UNREAD>" & Unread_Deleted & "</DELETED_UNREAD>")


        ' WriteGMT and GetSystemOptions still run under the mailbox culture; the saved culture is
        ' put back only after them, before the usage is written.
        WriteGMT(GMT_Offset)

        With Me
            Dim oSystem As SystemOption = Nothing
            .GetSystemOptions(oSystem)

            'Reset the current thread culture info to allow comparison to succeed (see bug 498)
            Thread.CurrentThread.CurrentCulture = CurrentThreadCulture

            'Output the disk usage...
            oWebRequest.GetMailboxUsage(True)
        End With

        Response.Write("</BASEELEMENT>")

    End Sub
    ''' <summary>
    ''' Removes every group named in the comma-separated ID argument from Folder (default
    ''' \Contacts). The reply has one CONTACT element per ID carrying 1 or 0, so "a,b" gives two
    ''' elements.
    ''' </summary>
    Public Sub DeleteContactGroup()
        Dim GroupID As String
        Dim sGroupName As String
        Dim sMembers As String
        Dim Folder As String

        Dim GroupIDList() As String
        Dim GroupIDItem As String

        Dim oGroups As CylaTia.MailboxContact.ContactGroups

        'Perform security check
        GroupID = MyValue("ID", , SessionValidation.ArgumentShape.ID)
        sGroupName = MyValue("GroupName")
        sMembers = MyValue("Members")

        Folder = MyValue("Folder", , SessionValidation.ArgumentShape.ObjectPath)
        If IsNothing(Folder) Then
            Folder = "\Contacts"
        End If

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))

        oGroups = New CylaTia.MailboxContact.ContactGroups

        oGroups.Postoffice = SelectedUser.Postoffice
        oGroups.UserName = SelectedUser.Mailbox
        oGroups.RelativeFolderPath = Folder

        'GroupID is a comma separated list of group IDs
        GroupIDList = GroupID.Split(",")

        For Each GroupIDItem In GroupIDList
            Response.Write("<CONTACT ID=""" & GroupIDItem & """>" & vbCrLf)

            ' Each ID is removed on its own, so a failed removal does not stop the others. An
            ' empty entry, as from a trailing comma, is still passed to RemoveGroup.
            If oGroups.RemoveGroup(GroupIDItem) Then
                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
            End If
            Response.Write("</CONTACT>" & vbCrLf)
        Next
        Response.Write("</BASEELEMENT>")
    End Sub
    ''' <summary>
    ''' Lists a message's attachments only when the license check succeeds; otherwise an error with
    ''' ERROR_VALUE 5 is written and no message is read.
    ''' </summary>
    Public Sub ListAttachments()
        Dim MessageID As String
        Dim dsAttachments As System.Data.DataSet
        Dim oMessageHandler As CylaTia.Messages.MailMessage
        Dim oWebPath As WebPath
        Dim i As Integer

        oMessageHandler = New CylaTia.Messages.MailMessage
        oWebPath = New WebPath

        'Determine whether the session is licensed for attachments
        If Licensing.GrantedLicense(Providers.GrantedLicenseEnum.SECUREEMAIL) <> Providers.ServerResponse.ResponseOK Then
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("<ERROR_VALUE>5</ERROR_VALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-TheLicenseForThisSoftwarePreventsAccessToAttachments]", True)) & "</ERROR_DESCRIPTION>")
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If

        MessageID = MyValue("MessageID", , SessionValidation.ArgumentShape.ID)

        ' RelativeFolderPath is a page member, not a local, so this value is also the default
        ' folder GetAttachedAppointment would use later in the same request.
        RelativeFolderPath = MyValue("Folder", , SessionValidation.ArgumentShape.ObjectPath)

        oMessageHandler.Postoffice = SelectedUser.Postoffice
        oMessageHandler.UserName = SelectedUser.Mailbox
        oMessageHandler.Password = gPassword
        oMessageHandler.MessageID = MessageID
        oMessageHandler.RelativeFolderPath = RelativeFolderPath

        ' A Nothing data set gives a RESULT element with RETURNVALUE 0. Otherwise the first table
        ' is rendered by DisplayAttachments inside an ATTACHMENTS element.
        dsAttachments = oMessageHandler.GetAttachments(True, False)

        i = 0
        If Not dsAttachments Is Nothing Then
            Response.Write(WebRequest.BaseElement.Header(Cmd, "ATTACHMENTS"))

            Response.Write("<FOLDER>" & WebRequest.CDATA(RelativeFolderPath) & "</FOLDER>")
            Response.Write("<MESSAGEID>" & WebRequest.CDATA(oMessageHandler.MessageID) & "</MESSAGEID>")

            DisplayAttachments(dsAttachments.Tables(0), oWebPath)

            Response.Write("</BASEELEMENT>")
        Else
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("</BASEELEMENT>")
        End If
    End Sub
    
    ''' <summary>
    ''' Deletes the named attachments from a message. The Attachment argument is split on "|", so
    ''' "a.pdf|b.doc" gives two names. Response is passed along to Attachments.RemoveAttachment, and
    ''' this method writes nothing itself.
    ''' </summary>
    Public Sub RemoveAttachment()
        Dim FilePath As String
        Dim AttachmentNames() As String

        Dim MessageID As String
        Dim sAttachments As String

        Dim sRootPath As String

        sRootPath = ""

        ' The session's postoffice root path is used only when it is non-empty; otherwise an empty
        ' root is passed.
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            sRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        MessageID = MyValue("MessageID", , SessionValidation.ArgumentShape.ID)
        sAttachments = MyValue("Attachment")

        FilePath = MyValue("Folder", , SessionValidation.ArgumentShape.ObjectPath)

        'Makes call to layer to do processing
        AttachmentNames = MyValue("Attachment").Split("|")

        Attachments.RemoveAttachment(SelectedUser.Postoffice, SelectedUser.Mailbox, FilePath, MessageID, AttachmentNames, Response, sRootPath)
    End Sub
    ''' <summary>
    ''' Folder falls back to the RelativeFolderPath member when the argument is absent. With no
    ''' MessageID, nothing is written and Attachment is not called.
    ''' </summary>
    Public Sub GetAttachedAppointment()
        Dim MessageID As String
        Dim Folder As String
        Dim Filename As String

        MessageID = MyValue("MessageID", , SessionValidation.ArgumentShape.ID)

        Folder = MyValue("Folder", RelativeFolderPath)
        Filename = MyValue("Filename")

        If Len(MessageID) = 0 Then
            Exit Sub
        End If

        Attachment(MessageID, Folder, Filename)
    End Sub
    ''' <summary>
    ''' ID is HTML-encoded before it goes into the ITEMID attribute, and AttendeesDetails is called
    ''' between the header and the closing tag. An empty ID produces no output at all.
    ''' </summary>
    Public Sub GetAttendeeResponseStatus()
        Dim ID As String

        ID = MyValue("ID", , SessionValidation.ArgumentShape.ID)

        If Len(ID) > 0 Then
            Response.Write(WebRequest.BaseElement.Header(MyValue("Cmd"), "RESULT", "ITEMID=""" & Server.HtmlEncode(ID) & """"))

            AttendeesDetails(ID)

            Response.Write("</BASEELEMENT>")
        End If
    End Sub
    ''' <summary>
    ''' Hands the whole reply to WebRequest.ListConnections for the selected user, passing the RID
    ''' argument and True.
    ''' </summary>
    Public Sub ListConnections()
        WebRequest.ListConnections(Response, SelectedUser.Postoffice, SelectedUser.Mailbox, Cmd, MyValue("RID"), True)
    End Sub
    ''' <summary>
    ''' Removes one share connection of the signed-in user. It runs only when the shared folders
    ''' feature is licensed; otherwise Redirect is called.
    ''' </summary>
    Public Sub RemoveConnection()
        If Licensing.IsFeatureLicensed(Providers.ApplicationInstance.SHAREDFOLDERS) Then
            'This functionality is only supported under the collaboration module

            Dim ShareURI As String
            ' This local oSecurity hides the page member of the same name, so the user set here
            ' does not change the shared instance the other handlers use.
            Dim oSecurity As Security

            oSecurity = New Security

            ShareURI = MyValue("ShareURI")
            oSecurity.CurrentUser = Me.gUserName
            oSecurity.CurrentPostoffice = Me.gPostoffice

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))

            If oSecurity.RemoveConnection(ShareURI) Then
                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
                Response.Write("<URI>" & WebRequest.CDATA(ShareURI) & "</URI>") 'bug 1146 - single quote into value attribute fault
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            End If

            Response.Write("</BASEELEMENT>")


        Else
            Redirect()
        End If
    End Sub
    ''' <summary>
    ''' Connects the signed-in user to a folder of a mailbox in the same postoffice. The URI is
    ''' built from gPostoffice, the Mailbox argument and Folder. Read access is required, and on
    ''' success the URI and folder are echoed back.
    ''' </summary>
    Public Sub AddConnection()
        If Licensing.IsFeatureLicensed(Providers.ApplicationInstance.SHAREDFOLDERS) Then
            'This functionality is only supported under the collaboration module

            Dim ShareMailbox As String
            Dim ShareFolder As String
            Dim ShareURI As String

            ShareMailbox = MyValue("Mailbox")
            ShareFolder = MyValue("Folder", , SessionValidation.ArgumentShape.ObjectPath)

            oSecurity.CurrentPostoffice = Me.gPostoffice
            oSecurity.CurrentUser = Me.gUserName

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))

            ShareURI = Security.BuildURI(Me.gPostoffice, ShareMailbox, ShareFolder)
            ' Read access is checked first. A failed AddConnection is reported with the internal
            ' error text followed by the hint that the connection may already exist.
            If oSecurity.HasAccess(ShareURI, "R") Then
                If oSecurity.AddConnection(ShareURI, "") Then
                    Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
                    Response.Write("<URI>" & WebRequest.CDATA(ShareURI) & "</URI>") 'bug 1146 - single quote into value attribute fault
                    Response.Write("<DESCRIPTION>" & WebRequest.CDATA(ShareFolder) & "</DESCRIPTION>")
                Else
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                    Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-InternalServerError]", True) & " - " & oLanguageTokens.GetTokenValue("[ME_TXT-AConnectionToTheShareMayExist]", True)) & "</ERROR_DESCRIPTION>")
                End If
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]", True)) & "</ERROR_DESCRIPTION>")
            End If
            Response.Write("</BASEELEMENT>")
        Else
            Redirect()
        End If
    End Sub
    ''' <summary>
    ''' Uses the page's shared oSecurity for the signed-in user. The AUTH_USERNAME session value is
    ''' passed as the postoffice name, and the XML returned is written unchanged inside the element.
    ''' </summary>
    Public Sub ListSharedMailboxes()
        If Licensing.IsFeatureLicensed(Providers.ApplicationInstance.SHAREDFOLDERS) Then
            'This functionality is only supported under the collaboration module

            Dim mailboxList As String
            Dim PostofficeName As String

            PostofficeName = Session("AUTH_USERNAME")

            oSecurity.CurrentPostoffice = gPostoffice
            oSecurity.CurrentUser = gUserName

            mailboxList = oSecurity.ListSharedMailboxesAsXML(PostofficeName)

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
            Response.Write(mailboxList)
            Response.Write("</BASEELEMENT>")
        Else
            Redirect()
        End If
    End Sub
    ''' <summary>
    ''' Enumerates every mailbox of the selected user's postoffice with FindFirstMailbox and
    ''' FindNextMailbox, writing one MAILBOX element for each hit.
    ''' </summary>
    Public Sub ListMailboxes()
        If Licensing.IsFeatureLicensed(Providers.ApplicationInstance.SHAREDFOLDERS) Then
            'This functionality is only supported under the collaboration module

            Using oMailbox As New CylaTia.Administration.Mailbox
                oMailbox.Postoffice = SelectedUser.Postoffice
                ' These blank and negative values are set before the search starts, and the same
                ' values are set again before every FindNextMailbox call.
                oMailbox.Mailbox = ""
                oMailbox.RedirectAddress = ""
                oMailbox.RedirectStatus = -1
                oMailbox.Size = -2
                oMailbox.Limit = -1
                oMailbox.Status = -1
                oMailbox.Host = ""

                Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))

                If oMailbox.FindFirstMailbox = Providers.ServerResponse.ResponseOK Then
                    Do
                        Response.Write("<MAILBOX>" & oMailbox.Mailbox & "</MAILBOX>")
                        ' The found name has already been written by this point, so the fields can
                        ' be set back to their starting values before the next search step.
                        oMailbox.Postoffice = SelectedUser.Postoffice
                        oMailbox.Mailbox = ""
                        oMailbox.RedirectAddress = ""
                        oMailbox.RedirectStatus = -1
                        oMailbox.Size = -2
                        oMailbox.Limit = -1
                        oMailbox.Status = -1
                    Loop While oMailbox.FindNextMailbox = Providers.ServerResponse.ResponseOK
                End If

                ' FindClose runs whether or not FindFirstMailbox found anything.
                oMailbox.FindClose()
            End Using
            Response.Write("</BASEELEMENT>")
        Else
            Redirect()
        End If
    End Sub
    ''' <summary>
    ''' Reports 1 when the signed-in user has read access to the Resource argument, and 0 otherwise.
    ''' </summary>
    Public Sub HasAccess()
        If Licensing.IsFeatureLicensed(Providers.ApplicationInstance.SHAREDFOLDERS) Then
            'This functionality is only supported under the collaboration module

            Dim resource As String = ""
            resource = MyValue("Resource")

            oSecurity.CurrentPostoffice = gPostoffice
            oSecurity.CurrentUser = gUserName

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))

            If oSecurity.HasAccess(resource, "R") Then
                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            End If

            Response.Write("</BASEELEMENT>")
        Else
            Redirect()
        End If
    End Sub
    ''' <summary>
    ''' Writes the shared-resources XML for the Mailbox argument, passing the AUTH_USERNAME session
    ''' value first.
    ''' </summary>
    Public Sub ListSharedFolders()
        If Licensing.IsFeatureLicensed(Providers.ApplicationInstance.SHAREDFOLDERS) Then
            'This functionality is only supported under the collaboration module

            Dim mailbox As String
            mailbox = MyValue("Mailbox")

            oSecurity.CurrentPostoffice = gPostoffice
            oSecurity.CurrentUser = gUserName

            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT"))
            Response.Write(oSecurity.GetSharedResourcesAsXML(Session("AUTH_USERNAME"), mailbox))
            Response.Write("</BASEELEMENT>")
        Else
            Redirect()
        End If
    End Sub

    ''' <summary>
    ''' Maps a folder container class to a default folder path: IPF.Contact to \Contacts,
    ''' IPF.Appointment to \Calendar, IPF.Task to \Tasks. Any other class, such as
    ''' GetFolderClassFromURI's "IPF.Note" default, or an empty value gives an empty string.
    ''' </summary>
    Public Function GetFlagsFromFolderClass(ByVal sFolderClass As String) As String
        Dim Result As String = ""

        If Not String.IsNullOrEmpty(sFolderClass) Then
            Select Case sFolderClass
                Case "IPF.Contact"
                    Result = "\Contacts"

                Case "IPF.Appointment"
                    Result = "\Calendar"

                Case "IPF.Task"
                    Result = "\Tasks"

            End Select
        End If

        Return Result

    End Function

End Class
End Namespace
