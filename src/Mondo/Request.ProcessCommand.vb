' Routes one web-mail command request to its handler and writes that handler's reply to the page
' response. ProcessCommand first sets the time-zone offset and checks access for the request URI.
' It then stores a per-session details record in the ASP.NET cache and copies the page's request,
' response, application, cache, session and selected user into the shared oWebRequest and
' oSecurity objects, which many handlers read. Only a request whose ME_VALIDATIONTOKEN matches the
' one held in session reaches the full command table; any other request can run only
' GET-MBX-OPTIONS. Unknown commands get an XML error envelope.
Imports CylaTia.Clients.WebMail.SessionValidation
Imports MEWebMail
Imports CylaTia.Administration
Imports System.IO
Imports System.Web
Imports System.Text
Imports System.Security.Cryptography
Imports System.Globalization
Imports CylaTia.Provision
Imports CylaTia.MIME
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.Diagnostics
Imports System.Collections.Generic
Imports System.Threading
Imports System.Web.UI
Imports System.Web.Caching
Imports System.Web.Configuration
Imports System.Web.UI.WebControls
Imports CylaTia.HTML
Imports Newtonsoft.Json
Imports <xmlns:me="urn:CylaTia">
Namespace Mondo
Partial Class Request
    Inherits System.Web.UI.Page


#Region " Process Requests "
    ''' <summary>
    ''' Handlers are reached only through Cmd, so the setup steps above the Select must run first:
    ''' handlers that call into oWebRequest depend on its Request, Response, Session and
    ''' SelectedUser values being assigned for this request.
    ''' </summary>
    Public Sub ProcessCommand()

        ' The session offset is the default; a non-empty "offset" request value replaces it with
        ' its sign flipped, so offset=300 gives GMT_Offset = -300 and offset=-60 gives 60.
        GMT_Offset = Session("offset")
        If MyValue("offset") <> "" Then
            GMT_Offset = MyValue("offset") * -1
        End If

        ' Copied onto the shared request object so helpers called through oWebRequest can see
        ' which command is running.
        oWebRequest.Cmd = Cmd
        Dim requestResult As Long
        Dim strUri As String = MyValue("URI")
        Dim strValidationToken As String

        ' A missing token falls back to the empty string, which the check before the command table
        ' always rejects because of its length test.
        strValidationToken = MyValue("ME_VALIDATIONTOKEN", "")
        ' A result of 0 means the access check refused the URI; any other value lets processing go
        ' on.
        requestResult = CheckAccess(strUri)
        If (requestResult = 0) Then
            ReportStatus(WebRequest.RequestResult.AccessDenied, oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]", True), 0)
            ' Response.End stops the request here, so a denied caller gets only the AccessDenied
            ' status and no handler runs.
            Response.End()
        End If

        Dim oSessionState As Object
        ' Reads the configured sessionState section so the cached session record can use the same
        ' timeout as the ASP.NET session.
        oSessionState = WebConfigurationManager.GetSection("system.web/sessionState")
        Dim oSession As New WebRequest.SessionDetails

        oSession.Postoffice = SelectedUser.Postoffice
        oSession.Username = gUserName
        oSession.GMT_Offset = GMT_Offset
        oSession.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        oSession.Language = Session("lang")
        oSession.SkinName = Session("SkinName")
        ' Timeout is a TimeSpan; TotalMinutes turns a 20-minute session timeout into 20, which
        ' sets the cache expiry below.
        oSession.TimeOut = oSessionState.Timeout.TotalMinutes
        ' Sort order and message search fields are reset to empty on every command, so the cached
        ' record never keeps them from an earlier request.
        oSession.SortOrder = ""
        oSession.MsgSearchCriteria = ""
        oSession.MsgSearchField = ""
        oSession.ValidationToken = Session("ME_VALIDATIONTOKEN")

        ' The page's intrinsic objects are handed to the shared oWebRequest before any handler
        ' runs, because its methods write to this response and read this request and session.
        oWebRequest.Request = Me.Request
        oWebRequest.Response = Me.Response
        oWebRequest.Application = Me.Application
        oWebRequest.Cache = Cache
        oWebRequest.UpdateFromSession(Session)
        oWebRequest.RelativeFolderPath = Me.RelativeFolderPath
        oWebRequest.SelectedUser.Postoffice = Me.SelectedUser.Postoffice
        oWebRequest.SelectedUser.Mailbox = Me.SelectedUser.Mailbox

        ' The session record is cached under the session ID with an absolute expiry of now plus
        ' the timeout and no sliding expiry, so each command pushes it forward again: with a
        ' 20-minute timeout it expires 20 minutes after the last command. Inserting under the same
        ' key replaces the earlier record.
        Cache.Insert(Session.SessionID, oSession, Nothing, DateTime.Now.AddMinutes(oSession.TimeOut), System.Web.Caching.Cache.NoSlidingExpiration, CacheItemPriority.Normal, Nothing)
        ' The security object is pointed at the selected mailbox and postoffice, which may differ
        ' from the signed-in user when another mailbox is selected.
        oSecurity.CurrentUser = Me.SelectedUser.Mailbox
        oSecurity.CurrentPostoffice = Me.SelectedUser.Postoffice

        ' Both conditions are needed: the length test stops an empty request token from matching
        ' an empty or missing session token. Requests that fail fall through to the restricted
        ' table at the end of the method.
        If ((strValidationToken.Length > 0) AndAlso (strValidationToken = Session("ME_VALIDATIONTOKEN"))) Then
            Select Case Cmd
                Case "QUICK-REPLY"
                    QuickReply()
                Case "CHANGE-PASSWORD"
                    ChangePassword()
                Case "GET-AUTORESPONSE"
                    Me.GetAutoResponse()
                Case "SET-AUTORESPONSE"
                    SetAutoResponse(Nothing)
                Case "GET-AUTOSIGNATURE"
                    GetAutoSignature()
                ' Handlers named for a single option serve only the public options, as the inline
                ' comments say; the plural forms read or write a whole set.
                Case "SET-MBX-OPTION" 'public options only
                    SetMailboxOption()
                Case "SET-MBX-OPTIONS"
                    SetMailboxOptions()
                Case "GET-MBX-OPTION" 'public options only
                    GetMailboxOption()
                Case "GET-OPTION-VALUE"
                    GetMailboxOptionValue()
                Case "GET-MBX-OPTIONS"
                    ' Integer.TryParse leaves lngType at 0 when Scope is missing or not a number,
                    ' so Scope=abc asks for scope 0.
                    Dim lngType As Integer = 0
                    Integer.TryParse(Me.Request("Scope"), lngType)
                    GetMailboxOptions(lngType)
                Case "CALCULATE-QUOTA"
                    oWebRequest.CalculateQuota()
                Case "GET-DIRECTORY-SOURCES"
                    Me.GetDirectorySourceList()
                Case "LIST-ADS"
                    Me.ListAds()
                Case "LIST-EVENTS"
                    Me.ListEvents()
                Case "REPORT-SPAM"
                    Me.ReportSpam()
                Case "SET-PROPERTY"
                    Me.SetProperty()
                Case "CHECK-ADDRESSLIST"
                    oWebRequest.CheckAddressList()
                Case "COPY-MESSAGE"
                    CopyMessage()

                Case "IMPORT-FOLDER"
                    Dim strProtocol As String = Me.Request("Protocol")
                    Dim strSource As String = Me.Request("Source")
                    Dim strSourceUserName As String = Me.Request("SourceUserName")
                    Dim strSourcePassword As String = Me.Request("SourcePassword")
                    ' Status starts at 1 (success) and is cleared to 0 by any failing path;
                    ' oWriter gathers error text from the import routines for the failure reply.
                    Dim lngStatus As Integer = 1
                    Dim oWriter As New StringWriter

                    ' Demo accounts are refused at once, with status 0 and a fixed message, before
                    ' any remote server is contacted.
                    If Not CylaTia.Administration.Options.IsDemoAccount(Me.gUserName, Me.gPostoffice) Then
                        'ignore empty sources
                        If Not String.IsNullOrEmpty(strProtocol) Then
                            ' The protocol match ignores case, so CalDAV and caldav both import
                            ' into the Calendar folder. A protocol that matches no case runs
                            ' nothing and still reports success.
                            Select Case strProtocol.ToLower
                                Case "caldav"
                                    ' The CalDAV and CardDAV importers report failure through a
                                    ' False return value and write details to oWriter; the IMAP
                                    ' importer instead signals failure by throwing.
                                    If Not CylaTia.Migration.MailboxFolderMigration.ImportCalDAVCollection(strSource, strSourceUserName, strSourcePassword, Session("AUTH_USERNAME"), Session("POSTOFFICE"), "Calendar", oWriter, 0) Then lngStatus = 0
                                Case "carddav"
                                    If Not CylaTia.Migration.MailboxFolderMigration.ImportCardDAVCollection(strSource, strSourceUserName, strSourcePassword, Session("AUTH_USERNAME"), Session("POSTOFFICE"), "Contacts", oWriter, 0) Then lngStatus = 0
                                Case "imap"
                                    ' IMAP import always uses port 143; only the TLS mode comes
                                    ' from the request.
                                    Dim lngPort As Integer = 143
                                    Dim lngTLS As Integer = 0
                                    If Not String.IsNullOrEmpty(Me.Request("SSL")) Then
                                        Try
                                            ' SSL is converted implicitly from the request string;
                                            ' a value that cannot be converted throws, and the
                                            ' Catch sets TLS mode back to 0.
                                            lngTLS = Me.Request("SSL")
                                        Catch tlsEx As Exception
                                            lngTLS = 0
                                        End Try
                                    End If

                                    ' Any exception from the IMAP import is caught here. It sets
                                    ' lngStatus to 0 and its message is returned.
                                    Try
                                        CylaTia.Migration.MailboxFolderMigration.ImportIMAPMailbox(strSource, lngPort, Session("AUTH_USERNAME"), Session("POSTOFFICE"), strSourceUserName, strSourcePassword, lngTLS, 0)
                                    Catch importEX As Exception
                                        lngStatus = 0
                                        oWriter.Write(importEX.Message)
                                    End Try
                                Case Else
                            End Select
                        End If
                    Else
                        lngStatus = 0
                        oWriter.Write("Demo account cannot import from remote servers")
                    End If

                    ' Collected error text goes back only on failure; a successful import replies
                    ' with status 1 and empty details.
                    If lngStatus = 0 Then
                        ReturnResponse("IMPORT-FOLDER", lngStatus, oWriter.ToString, "")
                    Else
                        ReturnResponse("IMPORT-FOLDER", lngStatus, "", "")
                    End If

                Case "ARCHIVE-FOLDER"
                    ' CriteriaType names another request field, and that field's value becomes the
                    ' criteria: CriteriaType=Age reads Request("Age"). With no CriteriaType
                    ' nothing is archived and no reply is written here.
                    Dim strCriteriaType As String = Me.Request("CriteriaType")
                    Dim strActionType As String = Me.Request("ActionType")
                    Dim strCriteria As String

                    If Not String.IsNullOrEmpty(strCriteriaType) Then
                        strCriteria = Me.Request(strCriteriaType)
                        ' Archiving acts on the authenticated session user and postoffice, not the
                        ' selected mailbox, and SourceFolder is read through the Folder argument
                        ' shape.
                        ArchiveFolder(Session("AUTH_USERNAME"), Session("POSTOFFICE"), MyValue("SourceFolder", "", ArgumentShape.Folder), strCriteria, strCriteriaType, strActionType)
                    End If

                Case "MIGRATION-SUBMIT"
                    ReturnResponse("IMPORT-FOLDER", 0, "Not Implemented", "")

                Case "MIGRATION-QUERY"
                    ReturnResponse("IMPORT-FOLDER", 0, "Not Implemented", "")

                Case "CHECK-NEW-MAIL"
                    ' New-mail checks use the session's own postoffice and user, while the
                    ' appointment reminder check below uses the selected mailbox and the offset
                    ' worked out at the top.
                    oWebRequest.CheckNewMail(Session("POSTOFFICE"), Session("AUTH_USERNAME"), Session)
                Case "CHECK-APPOINTMENT-REMINDER"
                    oWebRequest.CheckAppointmentReminder(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, Me.GMT_Offset)
                Case "MOVE-MESSAGE"
                    MoveMessage()
                Case "DELETE-MESSAGE"
                    oWebRequest.DeleteMessage()
                Case "LIST-FOLDERS"
                    ' Both folder listings share one routine and differ only in the Boolean passed
                    ' with the command name.
                    oWebRequest.Folders_List(Cmd, False)
                Case "LIST-FILES-FOLDERS"
                    oWebRequest.Folders_List(Cmd, True)
                Case "DELETE-FILE"
                    DeleteFiles()
                Case "REFRESH-FOLDER"
                    RefreshFolder()
                Case "ADD-BLACKLIST"
                    AddBlacklist()
                Case "EDIT-BLACKLIST"
                    EditBlacklist()
                Case "DELETE-BLACKLIST"
                    DeleteBlacklist()
                Case "LIST-BLACKLIST"
                    ListBlacklist()
                Case "WHITELIST"
                    Me.Whitelist()
                Case "ADD-WHITELIST"
                    AddWhitelist()
                Case "EDIT-WHITELIST"
                    EditWhitelist()
                Case "DELETE-WHITELIST"
                    DeleteWhitelist()
                Case "LIST-WHITELIST"
                    ListWhitelist()


                Case "LIST-MBX-IDENTITIES"
                    MeWM_IdentitiesList()
                Case "GET-MBX-IDENTITY"
                    MeWM_IdentityList()
                Case "ADD-MBX-IDENTITY"
                    MeWM_IdentityNew()
                Case "EDIT-MBX-IDENTITY"
                    MeWM_IdentityUpdate()
                Case "DELETE-MBX-IDENTITY"
                    MeWM_IdentityRemove()
                Case "LIST-MBX-SIGNATURES"
                    MeWM_SignaturesList()
                Case "ADD-MBX-SIGNATURE"
                    MeWM_SignatureNew()
                Case "EDIT-MBX-SIGNATURE"
                    MeWM_SignatureUpdate()
                Case "DELETE-MBX-SIGNATURE"
                    MeWM_SignatureRemove()
                ' The plain and -PREV signature text commands run the same handler; any difference
                ' between them has to come from the request data it reads.
                Case "GET-MBX-SIGNATURE-TEXT"
                    MeWM_SignaturesFetch()
                Case "GET-MBX-SIGNATURE-TEXT-PREV"
                    MeWM_SignaturesFetch()
                Case "GET-MBX-IDENTITY-SIGNATURE-TEXT"
                    MeWM_SignatureFetch()
                Case "LIST-MBX-FILTERS"
                    RetrieveFiltersList()
                Case "ADD-MBX-FILTER"
                    CreateFilter()
                Case "DELETE-MBX-FILTER"
                    DeleteFilter()
                Case "EDIT-MBX-FILTER"
                    EditMailboxFilter()
                Case "LIST-POP-ACCOUNTS"
                    Mobility()
                Case "ADD-POP-ACCOUNT"
                    AddMobility()
                Case "DELETE-POP-ACCOUNT"
                    MeWM_EmailAccounts_RetrieverCreate()
                Case "EDIT-POP-ACCOUNT"
                    EditMobility()
                Case "SEND-RECEIPT"
                    Me.SendReceipt()
                Case "MESSAGE-GETSOURCE"
                    GetMessageSource()
                Case "CONTACT-GETSOURCE"
                    ContactGetSource(Cmd)
                Case "CONTACT-GETLISTASCSV"
                    ContactGetListAsCSV(Cmd)

                Case "GET-MESSAGE"
                    ' GET-MESSAGE and GET-ITEM share GetMessage, with a different kind string and
                    ' numeric argument (-1 for messages, 0 for items).
                    GetMessage("MESSAGE", -1)

                Case "SEND-SMS"
                    SendSMSMessage()

                Case "SEND-MESSAGE"
                    Me.SendMessage("")
                Case "GET-HEADERS"
                    Me.GetHeaders()
                Case "CONTEXT-SWITCH"
                    Me.ContextSwitch()
                Case "SAVE-DRAFT"
                    Me.SaveDraft()
                Case "LIST-ITEMS"
                    Me.ListItems()
                Case "DELETE-ITEM"
                    Me.DeleteItem()
                Case "ADD-ITEM"
                    ' Adding and editing an item both go through the same compose routine with the
                    ' ITEM kind.
                    Me.ComposeNewMessage("ITEM")
                Case "EDIT-ITEM"
                    Me.ComposeNewMessage("ITEM")
                Case "GET-ITEM"
                    GetMessage("ITEM", 0)


                    ' Tasks - List View
                Case "LIST-TASKS"
                    Me.ListTasks()
                Case "DELETE-TASK"
                    Me.DeleteTask()
                Case "ADD-TASK"
                    Me.AddTask()
                Case "EDIT-TASK"
                    Me.EditTask()
                Case "GET-TASK"
                    Me.GetTask()

                    ' Files
                Case "LIST-FILES"
                    Me.ListFiles()
                Case "GET-FILE"
                    Me.GetFileDetails()

                    ' Appointments
                Case "LIST-APPOINTMENTS"
                    Me.ListAppointments()
                Case "CHECK-FREEBUSY"
                    ' Both free/busy commands use CheckFreeBusy and differ only in the flag, 1 for
                    ' CHECK and 0 for GET.
                    Me.CheckFreeBusy(Cmd, 1)
                Case "GET-FREEBUSY"
                    Me.CheckFreeBusy(Cmd, 0)
                Case "ADD-APPOINTMENT"
                    Me.AddAppointment()
                Case "APPOINTMENT-ACCEPT"
                    Me.AcceptAppointment(True, "")
                Case "APPOINTMENT-DECLINE"
                    Me.SendNotification(True, "")
                Case "APPOINTMENT-TENTATIVE"
                    Me.AcceptAppointmentTentatively(True, "")
                Case "APPOINTMENT-ATTACHED-ACCEPT"
                    Me.AcceptAppointment()
                Case "APPOINTMENT-ATTACHED-TENTATIVE"
                    Me.TentativeAppointment()
                Case "APPOINTMENT-ATTACHED-DECLINE"
                    Me.DeclineAppointment()
                Case "APPOINTMENT-UPDATE-ATTENDEE-STATUS"
                    Dim blnAttached As Boolean = False
                    Dim strFilename As String = ""
                    ' The file name is read only when Attached is exactly "1"; in every other case
                    ' the update runs with blnAttached False and an empty file name.
                    If MyValue("Attached") = "1" Then
                        blnAttached = True
                        strFilename = MyValue("Filename")
                    End If

                    Me.UpdateAttendeeStatus(blnAttached, strFilename)
                Case "APPOINTMENT-UPDATE"
                    Me.UpdateAppointment(True, "")
                Case "APPOINTMENT-CANCEL"
                    Me.CancelAppointment(True, "")
                Case "EDIT-APPOINTMENT"
                    ' ID is read through the AppointmentID argument shape and may carry an
                    ' occurrence as "id|date".
                    Dim strID As String = MyValue("ID", Nothing, ArgumentShape.AppointmentID)

                    Dim strResourceID As String = MyValue("ResourceID")
                    If String.IsNullOrEmpty(strResourceID) Then
                        strUri = MyValue("URI")
                    End If
                    Dim strInstanceScope As String = MyValue("InstanceScope")
                    Dim strInstanceDate As String = MyValue("InstanceDate")

                    If Not String.IsNullOrEmpty(strID) Then
                        ' With ID "X|Y", strID becomes X, and the occurrence date Y plus the scope
                        ' "occurrence" replace any InstanceScope and InstanceDate sent in the
                        ' request. Parts after the second are ignored.
                        Dim strIDParts() As String = strID.Split("|")
                        strID = strIDParts(0)
                        If strIDParts.Length > 1 Then
                            strInstanceScope = "occurrence"
                            strInstanceDate = strIDParts(1)
                        End If
                    End If

                    Dim oResourceDetails As ItemPathDetailsBase
                    Dim m_strPostoffice As String
                    Dim m_strMailbox As String
                    Dim m_strWorkingPath As String
                    Dim oAppts As AppointmentItems

                    ' Only resource IDs starting with "SF:" are parsed into another mailbox's
                    ' postoffice, mailbox and path, and an empty path becomes "Calendar". Any
                    ' other value, including an empty one, edits the selected user's Calendar.
                    If Not String.IsNullOrEmpty(strResourceID) AndAlso strResourceID.StartsWith("SF:") Then
                        oAppts = New AppointmentItems
                        oResourceDetails = New ItemPathDetailsBase(strResourceID)
                        m_strMailbox = oResourceDetails.Mailbox
                        m_strPostoffice = oResourceDetails.Postoffice
                        If String.IsNullOrEmpty(oResourceDetails.RelativePath) Then
                            oResourceDetails.RelativePath = "Calendar"
                        End If
                        m_strWorkingPath = oResourceDetails.RelativePath
                    Else
                        m_strPostoffice = Me.SelectedUser.Postoffice
                        m_strMailbox = Me.SelectedUser.Mailbox
                        m_strWorkingPath = "Calendar"
                    End If

                    ' An empty ID skips AddOrUpdate, so nothing is written by this command in that
                    ' case.
                    If Len(strID) > 0 Then
                        ' Edit
                        Me.AddOrUpdate(m_strPostoffice, m_strMailbox, m_strWorkingPath, strID, strInstanceScope, strInstanceDate)
                    End If

                Case "GET-APPOINTMENT"
                    GetAppointment()
                Case "EXPORT-APPOINTMENT"
                    Dim strID As String = MyValue("ID", Nothing, ArgumentShape.AppointmentID)
                    If Not String.IsNullOrEmpty(strID) Then
                        ' Only the part before "|" is kept; export works on the whole appointment,
                        ' so any occurrence date in the ID is dropped.
                        Dim strParts() As String = strID.Split("|")
                        strID = strParts(0)
                    End If
                    Dim m_strMailbox As String
                    Dim m_strPostoffice As String
                    Dim m_strFolder As String

                    Dim strResourceID As String = MyValue("ResourceID")
                    ' Unlike EDIT-APPOINTMENT, any non-empty ResourceID is parsed here, with no
                    ' "SF:" prefix check. An empty relative path again falls back to "Calendar".
                    If Not String.IsNullOrEmpty(strResourceID) Then
                        Dim oAppts As New AppointmentItems
                        Dim oResourceDetails As New ItemPathDetailsBase(strResourceID)

                        If String.IsNullOrEmpty(oResourceDetails.RelativePath) Then
                            oResourceDetails.RelativePath = "Calendar"
                        End If
                        m_strMailbox = oResourceDetails.Mailbox
                        m_strPostoffice = oResourceDetails.Postoffice
                        m_strFolder = oResourceDetails.RelativePath
                    Else
                        m_strPostoffice = Me.SelectedUser.Postoffice
                        m_strMailbox = Me.SelectedUser.Mailbox
                        m_strFolder = "Calendar"
                    End If
                    GetAppointmentSource(m_strPostoffice, m_strMailbox, m_strFolder, strID)
                Case "GET-ATTACHED-APPOINTMENT"
                    Me.GetAttachedAppointment()
                Case "GET-ATTENDEES-RESPONSE-STATUS"
                    Me.GetAttendeeResponseStatus()
                Case "DELETE-APPOINTMENT"
                    Dim strID As String = MyValue("ID", Nothing, ArgumentShape.AppointmentID)
                    Dim strResourceID As String = MyValue("ResourceID")
                    Dim strFolder As String = MyValue("Folder", Nothing, ArgumentShape.Folder)
                    Dim strInstanceScope As String = MyValue("InstanceScope")
                    Dim strInstanceDate As String = MyValue("InstanceDate")

                    ' The raw request values are passed through unchanged; folder, resource and
                    ' instance handling happens inside DeleteAppointment, and the third argument
                    ' is always empty from here.
                    DeleteAppointment(strID, strFolder, "", strResourceID, strInstanceScope, strInstanceDate)




                Case "LIST-MESSAGES"
                    ' The listing targets the selected mailbox at the current relative folder
                    ' path.
                    Dim oFolder As New WebRequest.WebFolderItemPath(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, RelativeFolderPath)
                    Dim oTimer As New Stopwatch
                    oTimer.Start()

                    Dim oSortFields As New WebRequest.SortFields
                    ' Sort fields are filled from the shared request object and the folder path
                    ' before listing.
                    oSortFields.SetSortFields(oWebRequest, RelativeFolderPath)
                    oWebRequest.ListMessages(oFolder, oSortFields)

                    Dim ts As TimeSpan = oTimer.Elapsed
                    ' Elapsed time formats as hours:minutes:seconds.hundredths; 1.234 s gives
                    ' Milliseconds 234, and 234/10 = 23.4 prints as "23", giving "00:00:01.23".
                    Dim strElapsedTime As String = String.Format("{0:00}:{1:00}:{2:00}.{3:00}", ts.Hours, ts.Minutes, ts.Seconds, ts.Milliseconds / 10)

                Case "SEARCH-MESSAGES"
                    Dim oFolder As New WebRequest.WebFolderItemPath(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, RelativeFolderPath)
                    Dim oTimer As New Stopwatch
                    oTimer.Start()

                    Dim oSortFields As New WebRequest.SortFields
                    oSortFields.SetSortFields(oWebRequest, RelativeFolderPath)
                    ' The only difference from LIST-MESSAGES is that bSelectAll is cleared after
                    ' the sort fields are set, so the search path does not run in select-all mode.
                    oSortFields.bSelectAll = False

                    oWebRequest.ListMessages(oFolder, oSortFields)

                    Dim ts As TimeSpan = oTimer.Elapsed
                    Dim strElapsedTime As String = String.Format("{0:00}:{1:00}:{2:00}.{3:00}", ts.Hours, ts.Minutes, ts.Seconds, ts.Milliseconds / 10)

                Case "GET-CONTACTCOLS"
                    Me.WebRequest_SearchAddressBook()
                Case "ATTACH-FILES"
                    Dim strRootPath As String = ""
                    ' Nothing compares as 0 for an integer here, so the session root path is used
                    ' only when it is non-empty; otherwise an empty root path is passed.
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > Nothing Then
                        strRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If

                    ' Uploaded files are attached to the message named by the ID request value,
                    ' under the session user and account rather than the selected mailbox.
                    Attachments.AddUploadedAttachments(Session("AUTH_USERNAME"), Session("AUTH_ACCOUNT"), MyValue("ID", Nothing, ArgumentShape.MessageID), Me.Request, Me.Response, strRootPath)
                Case "TOKEN-REVOKE"
                    WebRequest.RemoveAccessToken(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, Me.Request, Me.Response, Session)
                Case "TOKEN-GRANT"
                    WebRequest.GrantAccessToken(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, Me.Request, Me.Response)
                Case "UPLOAD-FILE"
                    Me.ProcessUploadedFile()
                Case "LIST-CONTACTS"
                    Me.ListContacts()
                Case "LIST-ADDRESSBOOK"
                    Me.ListAddressBook()
                Case "GET-CALENDAR"
                    Response.AddHeader("Content-Disposition", "attachment; filename=" & Me.SelectedUser.Mailbox & "@" & Me.SelectedUser.Postoffice & ".ics")
                    Response.ContentType = "application/octet-stream"
                    Dim strCal As String = AppointmentItems.GetVCalendar(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, "\Calendar", CylaTia.Store.StoreItem.StoreFlags.FromStorageMailbox)
                    ' The text is written as UTF-8 bytes, and Response.End stops the request so no
                    ' other output follows the file.
                    Response.BinaryWrite(System.Text.Encoding.UTF8.GetBytes(strCal))
                    Response.End()
                Case "GET-CONTACT-SUMMARY"
                    ' Contact commands create a new WebRequest for the current context instead of
                    ' using oWebRequest. The summary form passes False to ConfigureContext and the
                    ' full form passes True.
                    Dim oRequest As New WebRequest(Context)
                    oRequest.ConfigureContext(Context, False)
                    oRequest.GetContact(Cmd, Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, MyValue("ID", Nothing, ArgumentShape.ItemID), MyValue("Folder", Nothing, ArgumentShape.Folder), MyValue("URI"), Session)
                Case "GET-CONTACT"
                    Dim oRequest As New WebRequest(Context)
                    oRequest.ConfigureContext(Context, True)
                    oRequest.GetContact(Cmd, Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, MyValue("ID", Nothing, ArgumentShape.ItemID), MyValue("Folder", Nothing, ArgumentShape.Folder), MyValue("URI"), Session)
                Case "LIST-CONTACTGROUPS"
                    Me.ListContactGroups()
                Case "ADD-CONTACTGROUP"
                    Me.AddContactGroup()
                Case "EDIT-CONTACTGROUP"
                    Me.EditContactGroup()
                Case "GET-CONTACTGROUP"
                    Me.GetContactGroup()
                Case "DELETE-CONTACTGROUP"
                    Me.DeleteContactGroup()
                Case "ADD-CONTACT"
                    Dim folder As WebRequest.WebFolderItemPath
                    Dim strID As String = MyValue("ID", Nothing, ArgumentShape.ItemID)
                    ' The Folder value defaults to the request URI when absent, and GetFolder is
                    ' given "\Contacts" as its fallback.
                    folder = GetFolder(MyValue("Folder", strUri, ArgumentShape.Folder), Me.SelectedUser.Mailbox, Me.SelectedUser.Postoffice, "\Contacts")
                    ' An empty relative path is replaced with "\Contacts" so the contact is saved
                    ' to the default contacts folder; the last argument to ProcessContacts is 0
                    ' for add and 1 for edit.
                    If String.IsNullOrEmpty(folder.RelativePath) Then
                        folder.RelativePath = "\Contacts"
                    End If

                    Me.ProcessContacts(strID, folder.RelativePath, 0)
                Case "EDIT-CONTACT"
                    Dim folder As WebRequest.WebFolderItemPath
                    Dim strID As String = MyValue("ID", Nothing, ArgumentShape.ItemID)
                    folder = GetFolder(MyValue("Folder", strUri, ArgumentShape.Folder), Me.SelectedUser.Mailbox, Me.SelectedUser.Postoffice, "\Contacts")
                    If String.IsNullOrEmpty(folder.RelativePath) Then
                        folder.RelativePath = "\Contacts"
                    End If
                    Dim sSinkpath As String = MyValue("Sink")
                    ' Sink=1 sends the edit to the "$VCFROOT" path, whatever folder was worked out
                    ' above.
                    If sSinkpath = "1" Then
                        folder.RelativePath = "$VCFROOT"
                    End If
                    Me.ProcessContacts(strID, folder.RelativePath, 1)
                Case "DELETE-CONTACT"
                    Dim folder As WebRequest.WebFolderItemPath
                    Dim strID As String = MyValue("ID", Nothing, ArgumentShape.ItemID)
                    folder = GetFolder(MyValue("Folder", strUri, ArgumentShape.Folder), Me.SelectedUser.Mailbox, Me.SelectedUser.Postoffice, "\Contacts")
                    ' Unlike add and edit, an empty relative path is passed to DeleteContact
                    ' unchanged.
                    DeleteContact(strID, folder.RelativePath)
                Case "GET-MAILBOX-USAGE"
                    ' The usage data is written between this header and the closing tag below, so
                    ' the order of these three writes keeps the XML reply balanced.
                    Response.Write(WebRequest.BaseElement.Header(Cmd, "MAILBOX-USAGE", ""))
                    oWebRequest.GetMailboxUsage(True)
                    Response.Write("</BASEELEMENT>")
                Case "ACCOUNT-SUMMARY"
                    AccountSummary()
                Case "GET-MAILBOX-SHARED-STATUS"
                    GetMailboxSharedStatus()
                Case "STORE-ATTACHMENT"
                    Me.StoreAttachment()
                Case "MOVE-FILES"
                    Me.MoveFiles()
                Case "RENAME-FILE"
                    Me.RenameFile()
                Case "LIST-ATTACHMENTS"
                    Me.ListAttachments()
                Case "REMOVE-ATTACHMENT"
                    Me.RemoveAttachment()
                Case "LIST-CONNECTIONS"
                    Me.ListConnections()
                Case "REMOVE-CONNECTION"
                    Me.RemoveConnection()
                Case "ADD-CONNECTION"
                    Me.AddConnection()
                Case "LIST-SHARED_MAILBOXES"
                    ListSharedMailboxes()
                Case "LIST-MAILBOXES"
                    ListMailboxes()
                Case "HAS-ACCESS"
                    HasAccess()
                Case "LIST-SHARED_FOLDERS"
                    Me.ListSharedFolders()
                Case "CREATE-FOLDER"
                    Me.CreateFolder()
                Case "EMPTY-FOLDER"
                    EmptyFolder()
                Case "DELETE-FOLDER"
                    Me.DeleteFolder()
                Case "RENAME-FOLDER"
                    Me.RenameFolder()
                Case "ADD-SHARE"
                    Me.AddShare()
                Case "REMOVE-SYNCMLCACHE"
                    Me.RemoveSyncMLCache()
                Case "REMOVE-EASCACHE"
                    Me.RemoveEASCache()
                Case "QUERY-MIGRATION"
                    mailboxMigrationStatus()
                Case "DEQUEUE-MIGRATION"
                    cancelMigration()
                Case "QUEUE-MIGRATION"
                    startMailboxMigration()

                Case "REMOVE-SHARE"
                    Me.RemoveShare()
                Case "LIST-SYNCMLDEVICES"
                    Me.ListSyncMLDevices()
                Case "LIST-EASDEVICES"
                    Me.ListEASDevices()

                Case "LIST-SHARES"
                    Me.ListShares(True)
                Case "LIST-CALENDAR_SHARES"
                    Me.ListCalendarShares()
                Case "REVOKE-ACCESS"
                    Me.RevokeAccess()
                Case "GRANT-ACCESS"
                    Me.GrantAccess()

                Case "SEARCH-CHAT"
                    Dim strSearchQuery As String = Request("SearchQuery")
                    ' At most 100 records are returned unless MaxRecords is given, in which case
                    ' its value is converted implicitly to an integer.
                    Dim intMaxRecords As Integer = 100
                    If Request("MaxRecords") IsNot Nothing Then
                        intMaxRecords = Request("MaxRecords")
                    End If

                    Response.ContentType = "application/json"
                    Dim strRelativeFolderPath As String = MyValue("Folder", "", ArgumentShape.Folder)

                    ' Chat search matches the query against Subject and Body, separated by a tab,
                    ' and ranks results by relevance; the JSON result is written as-is.
                    Response.Write(SearchChat_JSON(SelectedUser.Postoffice, SelectedUser.Mailbox, "Subject" & vbTab & "Body", strSearchQuery, intMaxRecords, "Relevance", strRelativeFolderPath))

                Case "SEARCH-MAILBOX"
                    Dim strSearchQuery As String = Request("SearchQuery")
                    Dim intMaxRecords As Integer = 100
                    If Request("MaxRecords") IsNot Nothing Then
                        intMaxRecords = Request("MaxRecords")
                    End If

                    Dim oMailboxSearch As New CylaTia.MailboxSearching.MailboxSearch
                    Try
                        ' The registry setting, which defaults to 1, decides whether the search
                        ' index is refreshed before searching. MinorOnSearch updates only when a
                        ' minor update is needed; ForceOnSearch checks the full update test
                        ' instead. Other values search the index as it stands.
                        Select Case RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Update Mailbox Search Index On Demand", 1, "")
                            Case WebMailOptionSwitch.MinorOnSearch
                                If CylaTia.MailboxSearching.MailboxSearch.MinorIndexUpdateRequired(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox) Then
                                    CylaTia.MailboxSearching.MailboxSearch.UpdateSearchIndex(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, CylaTia.MailboxSearching.IndexingOptions.StoreIndex)
                                End If
                            Case WebMailOptionSwitch.ForceOnSearch
                                If CylaTia.MailboxSearching.MailboxSearch.IndexUpdateRequired(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox) Then
                                    CylaTia.MailboxSearching.MailboxSearch.UpdateSearchIndex(Me.SelectedUser.Postoffice, Me.SelectedUser.Mailbox, CylaTia.MailboxSearching.IndexingOptions.StoreIndex)
                                End If
                        End Select
                    Catch ex As Exception
                    End Try

                    Response.ContentType = "application/json"
                    Dim strRelativeFolderPath As String = MyValue("Folder", "", ArgumentShape.Folder)
                    ' The mailbox search uses the same fields, record limit, relevance ranking and
                    ' folder parameter as the chat search, through a MailboxSearch instance.
                    Response.Write(oMailboxSearch.SearchMailbox_JSON(Me.SelectedUser.Postoffice,
                                                       Me.SelectedUser.Mailbox,
                                                       "Subject" & vbTab & "Body",
                                                       strSearchQuery,
                                                       intMaxRecords,
                                                       "Relevance",
                                                       strRelativeFolderPath))

                Case "SAVE-ATTACHMENT"
                Case "LOG-OFF"
                    Me.LogOff()
                ' Any command not listed gets an XML error envelope with return value 0 and the
                ' details "Requested method is invalid."
                Case Else
                    Response.Write(WebRequest.BaseElement.Header("UNKNOWN", "ERROR", "") & vbCrLf)
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                    Response.Write("<ERROR>" & vbCrLf)
                    Response.Write("<ERRORVALUE>" & 0 & "</ERRORVALUE>" & vbCrLf)
                    Response.Write("<ERRORDETAILS>Requested method is invalid.</ERRORDETAILS>" & vbCrLf)
                    Response.Write("</ERROR>" & vbCrLf)
                    Response.Write("</BASEELEMENT>")
            End Select


        Else
            ' Without a matching validation token only GET-MBX-OPTIONS is served, with the same
            ' Scope parsing as above; this lets internal mailboxes request options passively.
            Select Case Cmd

                Case "GET-MBX-OPTIONS"
                    Dim lngType As Integer = 0
                    Integer.TryParse(Me.Request("Scope"), lngType)
                    GetMailboxOptions(lngType) 'used for internal mailboxes passive option requests
                ' Every other command without a valid token gets the same error envelope, whose
                ' details say the method is invalid without a token.
                Case Else
                    Response.Write(WebRequest.BaseElement.Header("UNKNOWN", "ERROR", "") & vbCrLf)
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                    Response.Write("<ERROR>" & vbCrLf)
                    Response.Write("<ERRORVALUE>" & 0 & "</ERRORVALUE>" & vbCrLf)
                    Response.Write("<ERRORDETAILS>Requested method is invalid without token.</ERRORDETAILS>" & vbCrLf)
                    Response.Write("</ERROR>" & vbCrLf)
                    Response.Write("</BASEELEMENT>")
            End Select
        End If


    End Sub

#End Region

End Class
End Namespace
