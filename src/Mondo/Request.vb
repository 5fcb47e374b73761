Imports System.Diagnostics.Debug, CylaTia.Clients.WebMail.Mondo.WebRequest
Imports CylaTia.Framework

Imports System.Web.HttpServerUtility
Imports System.Web.HttpRequest

Imports CylaTia.Clients.Web
Imports System.Web.HttpResponse
Imports System.IO
Imports CylaTia.MEDOM.Library.MEDOM.Objects.Account
Imports CylaTia.MEDOM.Library.MEDOM.Objects
Imports CylaTia.MEDOM.Library.MEDOM.Objects.EventDetails

Namespace Mondo
Partial Public Class Request
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Serves the webmail page's settings lookups and its message commands. The lookup functions
    ''' read the session's account and user, per-mailbox options, registry values under the webmail
    ''' options key and the browser details, and return them as flags or numbers. The command subs
    ''' (spam reporting, property setting, copy, move, archive, folder refresh, ads, events) act on
    ''' the mailbox and write their result straight to the response. Most of them write an XML
    ''' envelope: an opening header element, a RETURNVALUE, any ERROR_DESCRIPTION or detail
    ''' elements, and a closing BASEELEMENT tag. ReturnResponse builds that envelope in one call for
    ''' ArchiveFolder.
    ''' </summary>
    Private oLanguageTokens As CylaTia.Clients.WebMail.LanguageTokens

    Public Function BannerLogo() As String
        Dim oStore As New StoreUtilities
        Dim sPath As String

        ' Builds a per-account logo path under the skin folder, with dots in the account name
        ' replaced by underscores, so account "a.b" looks for "Custom/a_b/corp_logo.gif".
        sPath = Session("skin") & "Custom/" & Replace(Session("AUTH_ACCOUNT"), ".", "_") & "/corp_logo.gif"

        ' The virtual path is mapped to disk only for the existence check; the caller gets back
        ' the virtual path.
        If oStore.FileExists(Server.MapPath(sPath)) Then
            Return sPath
        End If

        ' Falls back to the stock logo when the account has no custom one.
        Return GetBaseImageURL("logo_cylatia.png")
    End Function

    Public Function MailboxMessageReportAsSpam() As Boolean
        ' The mailbox option is compared with 1, so any other stored value turns spam reporting
        ' off.
        If CylaTia.Administration.Options.GetMailboxOption(Session("POSTOFFICE"), Session("AUTH_USERNAME"), "MessageReportAsSpam", "", True) = 1 Then
            Return True
        End If

        Return False
    End Function

    Public Function BrowserSupportsChat() As Boolean
        ' Old IE (major version 9 or below) is reported as unable to chat; every other browser
        ' passes.
        If (Me.Request.Browser.Browser = "IE") And (Me.Request.Browser.MajorVersion <= 9) Then
            Return False
        End If

        Return True
    End Function

    Public Function ChatEnabled() As Boolean
        Dim sAccount, sUser As String
        Dim iEnabled As Integer

        sAccount = Session("AUTH_ACCOUNT")
        sUser = Session("AUTH_USERNAME")

        ' Reads the XMPP "Status" option, which defaults to 1 when unset.
        iEnabled = CylaTia.Administration.Options.GetOptionValue("Status", sAccount, sUser, 0, "XMPP", 1, Nothing)

        ' A value of 2 makes chat depend on whether the XMPP service is running at this moment, so
        ' the same setting can give different answers over time.
        If iEnabled = 2 Then
            If CylaTia.Web.Utilities.ServiceIsRunning("mexmpps", True) Then
                iEnabled = 1
            Else
                iEnabled = 0
            End If
        End If

        ' Only a final value of 1 counts as enabled; for example, 2 with the service stopped
        ' becomes 0 and returns False.
        ChatEnabled = iEnabled = 1
    End Function

    ''' <summary>
    ''' Returns a lowercase string rather than a Boolean, so the result can be written directly into
    ''' page script.
    ''' </summary>
    Public Function GetSharingEnabled() As String
        ' The global sharing switch is checked first, and the per-mailbox "Shares" option is read
        ' only when that switch allows sharing.
        If Security.AllowSharing <> True Then
            Return "false"
        End If

        If CylaTia.Administration.Options.GetOptionValue("Shares", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 0, "WebMail", -1, Nothing) <> "1" Then
            Return "false"
        End If

        Return "true"
    End Function

    Public Function IsTouchClient() As Boolean
        Return CylaTia.Web.Utilities.IsTouchClient(Context)
    End Function

    Public Function SearchButtonEnabled() As Boolean
        Dim sPostOffice As String
        Dim sMailbox As String

        sPostOffice = Session("AUTH_ACCOUNT")
        sMailbox = Session("AUTH_USERNAME")

        ' Starts as False so that any path that does not return True, including a registry value
        ' other than 1, gives False.
        SearchButtonEnabled = False

        Try

            ' Both conditions must hold: the server-wide search option must be 1 and this mailbox
            ' must already be indexed.
            If (CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Mailbox Search Enabled", 0, "") = 1) Then
                If CylaTia.MailboxSearching.MailboxSearch.MailboxIsIndexedForSearching(sPostOffice, sMailbox) Then
                    Return True
                End If
            End If

        Catch ex As Exception
            ' Any failure in the registry read or the index check hides the search button instead
            ' of breaking the page.
            Return False
        End Try

    End Function

    Public Function GetSMSEnabled() As Boolean
        Dim sDirectory As String
        Dim iEnabled As Integer

        ' Initialize SMS to Disabled, if enabled set local variable to reflect Enabled state
        iEnabled = 0

        If CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "SMS", 0, "") = 1 Then

            ' SMS needs both the registry switch and a per-user ActiveSync directory at
            ' <config>\ActiveSync\<account>\<user>.
            sDirectory = CylaTia.Administration.modConfig.GetMailConfigDirectory("") & "\ActiveSync\" & Session("AUTH_ACCOUNT") & "\" & Session("AUTH_USERNAME")

            If System.IO.Directory.Exists(sDirectory) Then
                iEnabled = 1
            End If

        End If

        GetSMSEnabled = iEnabled = 1
    End Function

    Public Function GetNotesEnabled() As Boolean

        If CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Notes", 0, "") = 1 Then
            Return True
        End If

        Return False
    End Function

    Public Function GetToolbarWait() As Integer
        ' A value of -1 means the setting has not been read yet. The registry is read once and the
        ' value is reused while the field holds it.
        If gToolbarWait = -1 Then
            gToolbarWait = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "ToolbarWait", 0, "")
        End If

        Return gToolbarWait
    End Function
    Public Function GetHideBulk() As Integer
        ' Returns 1 when bulk criteria are allowed and 0 otherwise. It uses the same cached
        ' registry read as GetAllowBulkCriteria.
        If GetAllowBulkCriteria() Then
            Return 1
        End If

        Return 0
    End Function

    Public Function GetAllowBulkCriteria() As Boolean
        ' Uses the same -1 "not yet read" check as the toolbar wait; only a stored 1 allows bulk
        ' criteria.
        If gAllowBulkCriteria = -1 Then
            gAllowBulkCriteria = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "AllowBulkCriteria", 0, "")
        End If

        Return (gAllowBulkCriteria = 1)
    End Function

    Public Function GetFastDeleteMode() As Integer
        ' Cached with the -1 check. The raw registry number is returned, so callers decide what
        ' each mode value means.
        If gFastDeleteMode = -1 Then
            gFastDeleteMode = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "FastDeleteMode", 0, "")
        End If
        Return gFastDeleteMode
    End Function

    Public Function GetBodyFetchMode() As Integer
        If gBodyFetchMode = -1 Then
            ' Cached in the same way as the fast delete mode and returned as the raw number.
            gBodyFetchMode = CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "BodyFetchMode", 0, "")
        End If
        Return gBodyFetchMode
    End Function

    Public Function GetBrowserNotifications() As Integer
        ' Not cached, so the registry is read again on every call.
        Return CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Browser Notifications", 0, "")
    End Function

    Public Function GetConcurrency() As String
        ' Returns a script-ready "true" only for a registry value of 1.
        If CylaTia.Administration.RegistryAccess.GetRegistryLong("SOFTWARE\CylaTia\CylaTia\Services\WEBMAIL\Options", "Concurrency", 0, "") = 1 Then
            Return "true"
        End If
        Return "false"
    End Function

    Public Function GetSessionTimeOut() As Integer
        ' An option value of 0 disables the client timeout. Any other value, including the default
        ' 1, gives the session's own timeout in minutes.
        Select Case CylaTia.Administration.Options.GetOptionValue("SessionTimeOutStatus", Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME"), 1, "WebMail", -1, Nothing)
            Case 0
                Return 0
            Case 1
                Return Session.Timeout
            Case Else
                Return Session.Timeout
        End Select
    End Function

    Public Sub ListAds()
        Dim oAds As CylaTia.Clients.WebMail.Banner

        oAds = New Banner
        ' The banner is fetched for the currently selected user, which may not be the logged-in
        ' user.
        oAds.Postoffice = SelectedUser.Postoffice
        oAds.Mailbox = SelectedUser.Mailbox

        Response.Write(BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
        ' The campaign XML is inserted as is between the header and the closing tag.
        Response.Write(oAds.FetchDefaultCampaignAsXMLString)

        Response.Write("</BASEELEMENT>")
    End Sub

    Public Sub ListEvents()
        Dim acceptsJSON As Boolean = False

        ' Scans the Accept header values and switches to JSON output when any of them mentions
        ' application/json, ignoring case.
        If Me.Request.AcceptTypes IsNot Nothing Then
            For Each acceptedType In Me.Request.AcceptTypes
                If acceptedType.ToLowerInvariant().Contains("application/json") Then
                    acceptsJSON = True
                    Exit For
                End If
            Next
        End If

        Dim container As New MondoAppointmentItemList()

        ' VerifyUserAccess fills the container for the start and end range and the shared
        ' calendars listed. ShowMine defaults to "1", so the user's own calendar is included
        ' unless it is turned off.
        If Me.VerifyUserAccess(container, MyValue("start"), MyValue("end"), "Calendar", MyValue("SharedCals"), IIf(MyValue("ShowMine", "1") = "1", True, False)) = False Then
            ' On a failed access check this method writes nothing and returns at once.
            Return
        End If

        If acceptsJSON Then
            Dim serializerSettings As New Newtonsoft.Json.JsonSerializerSettings()
            ' Unspecified time zone handling writes event times without an offset or UTC
            ' conversion.
            serializerSettings.DateTimeZoneHandling = Newtonsoft.Json.DateTimeZoneHandling.Unspecified

            Dim events = Newtonsoft.Json.JsonConvert.SerializeObject(container, serializerSettings)
            Response.ContentType = "application/json"
            Response.Write(events)
            ' Ending the response stops any further page output after the JSON. A client that did
            ' not ask for JSON gets nothing from this method.
            Response.End()
        End If

    End Sub

    Public Sub ReportSpam()
        Dim iResult As Integer
        Dim sMsgID() As String


        ' A request that carries any URI is answered at once with return value 2 and nothing is
        ' reported.
        If (Not (Len(Request("URI")) = 0)) Then
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
            Response.Write("<RETURNVALUE>2</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If

        Dim oMessage As New CylaTia.Messages.MailMessage

        Dim iAction As Integer

        oMessage.Postoffice = SelectedUser.Postoffice
        oMessage.UserName = SelectedUser.Mailbox

        ' A root path stored in the session overrides the message's default. The value written
        ' back then keeps later requests on the same root.
        If (Len(Session("POSTOFFICE_ROOT_PATH"))) > 0 Then
            oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath

        ' Ensures a leading separator, so "Inbox" becomes "\Inbox", while "/Inbox" and "\Inbox"
        ' are left unchanged.
        If (Not RelativeFolderPath.StartsWith("/") And Not RelativeFolderPath.StartsWith("\")) Then
            RelativeFolderPath = "\" & RelativeFolderPath
        End If

        oMessage.RelativeFolderPath = RelativeFolderPath

        ' Process each message in turn
        Dim sID As String = MyValue("ObjectID")
        ' With no ObjectID, the request ends with return value 2 before any message is touched.
        If String.IsNullOrEmpty(sID) Then
            Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)
            Response.Write("<RETURNVALUE>2</RETURNVALUE>" & vbCrLf)
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If

        sMsgID = MyValue("ObjectID").Split(",")

        iResult = 0

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", "") & vbCrLf)

        ' The spam action is read once per request and applied the same way to every listed
        ' message.
        iAction = CylaTia.Administration.Options.GetOptionValue("MessageSpamAction", SelectedUser.Postoffice, SelectedUser.Mailbox, 0, "WebMail", -1, Nothing)

        For Each sMsg As String In sMsgID
            ' Each ID from the comma list is passed through SecurePath before use, so IDs "3,7"
            ' give two MESSAGE elements with one result each.
            oMessage.MessageID = CylaTia.Clients.Web.ItemPathDetailsBase.SecurePath(sMsg, True, True)

            iResult = oMessage.ReportAsSpam(iAction)

            ' The ID written to the response is the raw request value, escaped for XML, not the
            ' secured path.
            Response.Write("<MESSAGE ID=""" & System.Security.SecurityElement.Escape(sMsg) & """>" & vbCrLf)
            Response.Write("<RESULT>" & iResult & "</RESULT>" & vbCrLf)
            Response.Write("</MESSAGE>" & vbCrLf)
        Next

        ' The overall return value is 1 even when some messages failed; callers must read each
        ' message's RESULT.
        Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")
    End Sub

    Public Sub SetProperty()
        Dim iCount As Integer
        Dim sName As String
        Dim sValue As String
        Dim sMessageID() As String

        Dim oMessage As New CylaTia.Messages.MailMessage


        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))

        ' The header is already written, so a denied request still gets a complete envelope, with
        ' return value 2 and the property name in the error text.
        If Not oSecurity.HasAccess(MyValue("URI"), "F") Then
            Response.Write("<RETURNVALUE>2</RETURNVALUE>" & vbCrLf)
            Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FailedToSetMessageProperty]", True) & ": '" & MyValue("Prop") & "' (" & oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]", True) & ")") & "</ERROR_DESCRIPTION>")
            Response.Write("</BASEELEMENT>")
            Exit Sub
        End If

        sName = MyValue("Prop")
        ' A missing Val becomes an empty string, so the property is set to empty rather than
        ' skipped.
        sValue = MyValue("Val", "")

        oMessage.Postoffice = SelectedUser.Postoffice
        oMessage.UserName = SelectedUser.Mailbox
        oMessage.RelativeFolderPath = RelativeFolderPath
        oMessage.Password = gPassword

        ' Every ID in the comma list gets the same name and value, and each one gets its own
        ' PROPERTY element.
        sMessageID = MyValue("ID").Split(",")

        iCount = 0

        For Each sMessage In sMessageID
            ' The count is reset for each message so that a failure cannot carry over the previous
            ' message's result.
            iCount = 0
            oMessage.MessageID = CylaTia.Clients.Web.ItemPathDetailsBase.SecurePath(sMessage, True, True)

            iCount = oMessage.SetProperty(sName, sValue, 0)

            Response.Write("<PROPERTY>" & vbCrLf)
            Response.Write("<MESSAGE_ID>" & System.Security.SecurityElement.Escape(sMessage) & "</MESSAGE_ID>" & vbCrLf)
            Response.Write("<RELATIVEFOLDERPATH>" & CDATA(RelativeFolderPath) & "</RELATIVEFOLDERPATH>")
            Response.Write("<NAME>" & System.Security.SecurityElement.Escape(sName) & "</NAME>" & vbCrLf)
            Response.Write("<VALUE>" & System.Security.SecurityElement.Escape(sValue) & "</VALUE>" & vbCrLf)
            Response.Write("<RESULT>" & iCount & "</RESULT>" & vbCrLf)
            Response.Write("</PROPERTY>" & vbCrLf)
        Next

        Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>" & vbCrLf)
        Response.Write("</BASEELEMENT>")
    End Sub

    ''' <summary>
    ''' Shared envelope writer. iResult defaults to 1, and the error element and any extra XML are
    ''' written only when they are not empty.
    ''' </summary>
    Public Sub ReturnResponse(ByVal Cmd As String, Optional ByVal iResult As Integer = 1, Optional ByVal sError As String = "", Optional ByVal AdditionalElements As String = "")
        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))
        Response.Write("<RETURNVALUE>" & iResult & "</RETURNVALUE>")

        If (Not (String.IsNullOrEmpty(sError))) Then
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(sError) & "</ERROR_DESCRIPTION>")
        End If

        If Not String.IsNullOrEmpty(AdditionalElements) Then
            Response.Write(AdditionalElements)
        End If

        Response.Write("</BASEELEMENT>")
    End Sub

    Public Sub CopyMessage()
        Dim oMessage As New CylaTia.Messages.MailMessage
        Dim sSource, sTarget, sMsgID As String

        oMessage.Postoffice = SelectedUser.Postoffice
        oMessage.UserName = Me.gUserName
        oMessage.Password = Me.gPassword

        ' The arguments are validated by shape: folders as paths and the IDs as an integer
        ' collection, passed on as one string.
        sSource = MyValue("Source", "", SessionValidation.ArgumentShape.Path)
        sTarget = MyValue("Destination", "", SessionValidation.ArgumentShape.Path)
        sMsgID = MyValue("ID", "", SessionValidation.ArgumentShape.IntegerCollection)

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))

        ' The copy goes ahead if the user may change public folders or if the target is not a
        ' public folder. For example, "\Public\Sales" matches the check, but "\Publications" does
        ' not.
        If WebRequest.PublicFoldersModificationPermitted(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) Or Not System.Text.RegularExpressions.Regex.IsMatch(sTarget, "\\Public(\\.*)?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
            ' Only a result of 1 counts as success; any other value gives the generic copy-failed
            ' message.
            If oMessage.CopyMessage(sSource, sTarget, sMsgID) = 1 Then
                Response.Write("<RETURNVALUE>" & 1 & "</RETURNVALUE>")
                Response.Write("<FOLDER>" & WebRequest.CDATA(MyValue("Destination", "", SessionValidation.ArgumentShape.Path)) & "</FOLDER>")
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-MessageCopyFailed]", True)) & "</ERROR_DESCRIPTION>")
            End If
        Else
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
            Response.Write("<ERROR_DESCRIPTION>" & CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-PublicFoldersModificationNotPermitted]", True)) & "</ERROR_DESCRIPTION>")
        End If

        ' The mailbox name is written unescaped in every outcome, including the failure cases.
        Response.Write("<MAILBOX>" & oMessage.UserName & "</MAILBOX>")

        Response.Write("</BASEELEMENT>")
    End Sub

    Public Sub ArchiveFolder(ByVal sMailbox As String, ByVal sPostoffice As String, ByVal sSourceFolder As String, ByVal sCriteria As String, ByVal sType As String, ByVal sAction As String)
        Dim sAge() As String
        Dim iResult As Integer = 1
        Dim sDescription As String
        Dim Options As Mailbox.TargetActions
        Dim ProcessResults As Mailbox.ProcessResults
        Dim Criteria As Mailbox.ActionCriteriaMode
        Dim iSize As Integer
        Dim dAge As DateTime
        Dim sArchiveFolder As String
        Dim sAdditionalElements As String

        Criteria = Nothing
        Options = Nothing

        ' Compile Options
        Options = 0
        ' Maps the action word, ignoring case, to a target action. A missing or unknown word gives
        ' DoNothing, and "calc" only computes.
        If String.IsNullOrEmpty(sAction) Then
            Options = Mailbox.TargetActions.DoNothing
        Else
            Select Case LCase(sAction)
                Case "harddelete"
                    Options = Mailbox.TargetActions.HardDelete
                Case "softdelete"
                    Options = Mailbox.TargetActions.SoftDelete
                Case "calc"
                    Options = Mailbox.TargetActions.Compute
                Case Else
                    Options = Mailbox.TargetActions.DoNothing
            End Select
        End If

        ProcessResults = New Mailbox.ProcessResults
        ProcessResults.ItemCount = 0

        ' An empty source folder skips processing, but the audit entry and the response are still
        ' written with a count of 0.
        If (Not (String.IsNullOrEmpty(sSourceFolder))) Then
            dAge = Now()
            iSize = -1

            Select Case LCase(sType)
                Case "maxage"
                    ' Without criteria the age defaults to 1 year
                    If Not (String.IsNullOrEmpty(sCriteria)) Then
                        ' Criteria are expected as year-month-day separated by hyphens. The three
                        ' parts are converted to the DateTime parts in that order.
                        sAge = Split(sCriteria, "-")

                        ' Formulate the max-age
                        dAge = New DateTime(sAge(0), sAge(1), sAge(2))
                    Else
                        dAge = Now.AddYears(-1)
                    End If

                    Criteria = Mailbox.ActionCriteriaMode.Age

                Case "subject"
                    Criteria = Mailbox.ActionCriteriaMode.Subject
                Case "sender"
                    Criteria = Mailbox.ActionCriteriaMode.Sender

                Case "size"
                    ' The size criterion is converted from the text as a whole number. Text that
                    ' is not numeric raises an error here, before any processing starts.
                    iSize = CLng(sCriteria)
                    Criteria = Mailbox.ActionCriteriaMode.Size
                Case "bulk"
                    Criteria = Mailbox.ActionCriteriaMode.BulkProcessCriteria
                Case Else
                    Criteria = Mailbox.ActionCriteriaMode.DoNothing
            End Select

            ' Items are archived to the fixed "\Archive" folder. Include mode acts on the items
            ' that match the criteria.
            sArchiveFolder = "\Archive"

            ' Any False from the processing call turns the response value to 0, but the item count
            ' that was reached is still reported.
            If Mailbox.ProcessFolderItems(ProcessResults, sMailbox, sPostoffice, sSourceFolder, Options, sArchiveFolder, Mailbox.ActionCriteriaOperator.Include, Criteria, dAge, iSize, False, sCriteria) = False Then
                iResult = 0
            End If
        End If

        ' For example, action "calc" with type "size" and criteria "1000" on an empty source gives
        ' "WEBMAIL (CALC) processed 0 item(s) with criteria size[1000]."
        sDescription = "WEBMAIL (" & sAction.ToUpper & ") processed " & ProcessResults.ItemCount & _
            " item(s) with criteria " & sType & "[" & sCriteria & "]."

        ' An audit entry is written for every archive request, whether or not items were
        ' processed.
        CylaTia.Administration.AuditEntry(28, sPostoffice, sMailbox, sDescription, 5, 3)
        sAdditionalElements = "<ITEMCOUNT>" & ProcessResults.ItemCount & "</ITEMCOUNT>"
        ReturnResponse("ARCHIVE-FOLDER", iResult, "", sAdditionalElements)
    End Sub

    Public Sub MoveMessage()
        Dim sTarget As String
        Dim oMessage As CylaTia.Messages.MailMessage
        Dim sMessageID(), sCurrentFolder As String
        Dim URI As String
        Dim ItemDetails As CylaTia.Clients.Web.ItemPathDetailsBase
        Dim bPublicDetected As Boolean

        sCurrentFolder = ""    ' This should never happen, but to avoid a compiled warning
        sTarget = MyValue("TargetFolder", , SessionValidation.ArgumentShape.Path)
        oMessage = New CylaTia.Messages.MailMessage

        ' Forward slashes become backslashes so that the public-folder check and the move see the
        ' same separator.
        sTarget = Replace(sTarget, "/", "\")

        oMessage.Postoffice = SelectedUser.Postoffice
        oMessage.UserName = Me.gUserName

        URI = MyValue("URI")

        ' A URI sent in the request is used as the folder path. Otherwise a URI is built from the
        ' current relative folder so the access check has something to test.
        If Not URI Is Nothing Then
            oMessage.RelativeFolderPath = URI
        Else
            ItemDetails = New CylaTia.Clients.Web.ItemPathDetailsBase
            ItemDetails.Postoffice = oMessage.Postoffice
            ItemDetails.Mailbox = oMessage.UserName
            ItemDetails.RelativePath = RelativeFolderPath

            URI = ItemDetails.GetURI

            oMessage.RelativeFolderPath = RelativeFolderPath
        End If

        sCurrentFolder = oMessage.RelativeFolderPath
        oMessage.Password = gPassword

        Response.Write(WebRequest.BaseElement.Header("MOVE-MESSAGE", "RESULT", ""))

        ' The public-folder rule applies to both ends of the move: a public target or a public
        ' source blocks it unless modification is permitted.
        bPublicDetected = Text.RegularExpressions.Regex.IsMatch(sTarget, "\\Public(\\.*)?$", Text.RegularExpressions.RegexOptions.IgnoreCase) _
            Or Text.RegularExpressions.Regex.IsMatch(RelativeFolderPath, "\\Public(\\.*)?$", Text.RegularExpressions.RegexOptions.IgnoreCase)

        If WebRequest.PublicFoldersModificationPermitted(Session("AUTH_ACCOUNT"), Session("AUTH_USERNAME")) Or Not bPublicDetected Then
            If oSecurity.HasAccess(URI, "F") Then
                ' The whole comma-separated ID string is handed to one move call; the IDs are
                ' split afterwards only to list them in the response.
                oMessage.MessageID = MyValue("ID")

                Dim iResult As Integer

                iResult = oMessage.MoveMessage(sTarget)

                sMessageID = MyValue("ID").Split(",")

                For Each sMsg In sMessageID
                    Response.Write("<MESSAGE ID=""" & System.Security.SecurityElement.Escape(CylaTia.Clients.Web.ItemPathDetailsBase.SecurePath(sMsg, True, True)) & """>" & vbCrLf)
                    Response.Write("</MESSAGE>" & vbCrLf)
                Next

                ' A result of 53 is reported as permission denied with return value 0. Any other
                ' value is passed through along with the source and target folders.
                If iResult = 53 Then
                    Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
                    Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-FailedToMoveMessage]", True) & " (" & oLanguageTokens.GetTokenValue("[ME_TXT-PermissionDenied]", True) & ")") & "</ERROR_DESCRIPTION>")
                Else
                    Response.Write("<RETURNVALUE>" & iResult & "</RETURNVALUE>" & vbCrLf)
                    Response.Write("<SOURCEFOLDER>" & WebRequest.CDATA(sCurrentFolder) & "</SOURCEFOLDER>" & vbCrLf)
                    Response.Write("<TARGETFOLDER>" & WebRequest.CDATA(sTarget) & "</TARGETFOLDER>" & vbCrLf)
                End If
            Else
                Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>")
                Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-AccessDenied]", True)) & "</ERROR_DESCRIPTION>")
            End If
        Else
            Response.Write("<RETURNVALUE>" & 0 & "</RETURNVALUE>" & vbCrLf)
            Response.Write("<ERROR_DESCRIPTION>" & WebRequest.CDATA(oLanguageTokens.GetTokenValue("[ME_TXT-PublicFoldersModificationNotPermitted]", True)) & "</ERROR_DESCRIPTION>")
        End If

        Response.Write("<MAILBOX>" & oMessage.UserName & "</MAILBOX>")

        Response.Write("</BASEELEMENT>")
    End Sub

    Public Sub RefreshFolder()
        Dim iCount As Integer
        Dim Folder As CylaTia.Clients.Web.MailFolders

        Folder = New CylaTia.Clients.Web.MailFolders

        Folder.Postoffice = SelectedUser.Postoffice
        Folder.UserName = SelectedUser.Mailbox
        Folder.RelativeFolderPath = RelativeFolderPath

        ' The unread count is read for the request's current folder, which is also echoed back as
        ' escaped XML.
        iCount = Folder.GetUnreadCount(RelativeFolderPath)

        Response.Write(WebRequest.BaseElement.Header(Cmd, "RESULT", ""))

        Response.Write("<FOLDER>" & System.Security.SecurityElement.Escape(RelativeFolderPath) & "</FOLDER>" & vbCrLf)
        Response.Write("<UNREAD_COUNT>" & iCount & "</UNREAD_COUNT>" & vbCrLf)
        Response.Write("<MAILBOX>" & Folder.UserName & "</MAILBOX>")

        Response.Write("</BASEELEMENT>")
    End Sub
End Class
End Namespace
